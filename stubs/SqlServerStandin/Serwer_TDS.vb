' SQL Server stand-in: speaks the part of TDS that .NET's SqlClient uses (PRELOGIN, LOGIN7, SQL batch)
' and hands the SQL to SQLite (Mono.Data.Sqlite), with the data file attached under the schema name CDN.
' Any login is accepted and every catalog is served from the one data file.
Public Module Serwer_TDS

    ' Replies go out in packets of at most this many bytes (header included).
    Private Const Maks_Pakiet As Integer = 4096

    ' SQLite lacks T-SQL's "top(n)" / "top n" right after SELECT: it becomes "LIMIT n" at the end.
    Private ReadOnly Wzor_Top As New Regex("^(\s*SELECT\s+)TOP\s*(?:\(\s*(\d+)\s*\)|(\d+)\b)\s*", RegexOptions.IgnoreCase)

    ' SqlServerStandin.exe <data file> <port, 0 = free> [seed script]
    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: SqlServerStandin.exe <data file> <port, 0 = free> [seed script]")
            Environment.Exit(2)
        End If
        If args.Length >= 3 Then Utworz_Baze(args(0), args(2))
        Dim port As Integer = Uruchom(args(0), Integer.Parse(args(1), CultureInfo.InvariantCulture))
        Console.WriteLine("Port " & port.ToString(CultureInfo.InvariantCulture))
        Console.Out.Flush()
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Makes the data file anew from a seed script (SQL text with CDN. table names).
    Public Sub Utworz_Baze(ByVal plik As String, ByVal skrypt As String)
        If File.Exists(plik) Then File.Delete(plik)
        Using pol As SqliteConnection = Otworz_Polaczenie(plik)
            Using cmd As New SqliteCommand(File.ReadAllText(skrypt), pol)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Starts listening on 127.0.0.1 (port 0 = a free one) and returns the port bound.
    Public Function Uruchom(ByVal plik As String, ByVal port As Integer) As Integer
        Dim sluchacz As New TcpListener(IPAddress.Loopback, port)
        sluchacz.Start()
        Dim watek As New Thread(Sub() Przyjmuj(sluchacz, plik))
        watek.IsBackground = True
        watek.Start()
        Return CType(sluchacz.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Przyjmuj(ByVal sluchacz As TcpListener, ByVal plik As String)
        Do
            Dim klient As TcpClient = sluchacz.AcceptTcpClient()
            Dim watek As New Thread(Sub() Obsluz(klient, plik))
            watek.IsBackground = True
            watek.Start()
        Loop
    End Sub

    ' An in-memory main database with the data file attached as CDN; waits when another process holds a lock.
    Private Function Otworz_Polaczenie(ByVal plik As String) As SqliteConnection
        Dim pol As New SqliteConnection("Data Source=:memory:;Version=3")
        pol.Open()
        Using cmd As New SqliteCommand("PRAGMA busy_timeout = 10000", pol)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New SqliteCommand("ATTACH DATABASE @plik AS CDN", pol)
            cmd.Parameters.AddWithValue("@plik", Path.GetFullPath(plik))
            cmd.ExecuteNonQuery()
        End Using
        Return pol
    End Function

    ' One client connection: PRELOGIN, LOGIN7, then SQL batches until the client closes.
    Private Sub Obsluz(ByVal klient As TcpClient, ByVal plik As String)
        Try
            Using klient
                klient.NoDelay = True
                Dim strumien As NetworkStream = klient.GetStream()
                Dim rozmiar As Integer = Maks_Pakiet
                Using pol As SqliteConnection = Otworz_Polaczenie(plik)
                    Do
                        Dim typ As Byte
                        Dim dane As Byte() = Czytaj_Wiadomosc(strumien, typ)
                        If dane Is Nothing Then Exit Do
                        Select Case typ
                            Case &H12 ' PRELOGIN
                                Wyslij(strumien, Odpowiedz_Prelogin(), rozmiar)
                            Case &H10 ' LOGIN7: packet size the client asks for is at byte 8
                                If dane.Length >= 12 Then rozmiar = Math.Max(512, Math.Min(Maks_Pakiet, BitConverter.ToInt32(dane, 8)))
                                Wyslij(strumien, Odpowiedz_Login(), rozmiar)
                            Case &H1 ' SQL batch
                                Wyslij(strumien, Wykonaj(pol, dane), rozmiar)
                            Case &H6 ' attention: acknowledge it
                                Dim ms As New MemoryStream()
                                Pisz_Done(New BinaryWriter(ms), &H20, 0, 0)
                                Wyslij(strumien, ms.ToArray(), rozmiar)
                            Case Else
                                Wyslij(strumien, Odpowiedz_Blad("Only SQL batches are served by this stand-in."), rozmiar)
                        End Select
                    Loop
                End Using
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine("SqlServerStandin: " & ex.ToString())
        End Try
    End Sub

    ' Reads one message (packets until status bit 0x01); Nothing when the client has closed.
    Private Function Czytaj_Wiadomosc(ByVal strumien As Stream, ByRef typ As Byte) As Byte()
        Dim wynik As New MemoryStream()
        Dim naglowek(7) As Byte
        Do
            If Not Czytaj_Pelne(strumien, naglowek, 8) Then Return Nothing
            typ = naglowek(0)
            Dim dlugosc As Integer = (CInt(naglowek(2)) << 8) Or naglowek(3)
            If dlugosc < 8 Then Return Nothing
            Dim tresc(dlugosc - 9) As Byte
            If Not Czytaj_Pelne(strumien, tresc, dlugosc - 8) Then Return Nothing
            wynik.Write(tresc, 0, tresc.Length)
            If (naglowek(1) And 1) <> 0 Then Return wynik.ToArray()
        Loop
    End Function

    Private Function Czytaj_Pelne(ByVal strumien As Stream, ByVal bufor As Byte(), ByVal ile As Integer) As Boolean
        Dim jest As Integer = 0
        While jest < ile
            Dim n As Integer = strumien.Read(bufor, jest, ile - jest)
            If n <= 0 Then Return False
            jest += n
        End While
        Return True
    End Function

    ' Sends a reply as packets of type 0x04 of at most "rozmiar" bytes; status 0x01 on the last one.
    Private Sub Wyslij(ByVal strumien As Stream, ByVal dane As Byte(), ByVal rozmiar As Integer)
        Dim naPakiet As Integer = rozmiar - 8
        Dim poz As Integer = 0
        Dim numer As Integer = 1
        Do
            Dim ile As Integer = Math.Min(naPakiet, dane.Length - poz)
            Dim ostatni As Boolean = (poz + ile >= dane.Length)
            Dim pakiet(ile + 7) As Byte
            pakiet(0) = 4
            pakiet(1) = If(ostatni, CByte(1), CByte(0))
            pakiet(2) = CByte((ile + 8) >> 8)
            pakiet(3) = CByte((ile + 8) And &HFF)
            pakiet(6) = CByte(numer And &HFF)
            Array.Copy(dane, poz, pakiet, 8, ile)
            strumien.Write(pakiet, 0, pakiet.Length)
            poz += ile
            numer += 1
            If ostatni Then Exit Do
        Loop
        strumien.Flush()
    End Sub

    ' PRELOGIN reply: VERSION, ENCRYPTION (0x02: not supported), INSTOPT, THREADID, MARS.
    Private Function Odpowiedz_Prelogin() As Byte()
        Return New Byte() {
            &H0, 0, 26, 0, 6,
            &H1, 0, 32, 0, 1,
            &H2, 0, 33, 0, 1,
            &H3, 0, 34, 0, 0,
            &H4, 0, 34, 0, 1,
            &HFF,
            &HF, &H0, &H7, &HD0, 0, 0,
            &H2,
            &H0,
            &H0}
    End Function

    ' LOGINACK (interface 1, TDS 7.4, program name, version) and DONE.
    Private Function Odpowiedz_Login() As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        Dim nazwa As String = "SqlServerStandin"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + nazwa.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, &H4})
        Pisz_BVarchar(w, nazwa)
        w.Write(New Byte() {15, 0, 7, &HD0})
        Pisz_Done(w, 0, 0, 0)
        Return ms.ToArray()
    End Function

    ' ERROR token (class 16) followed by DONE with the error bit.
    Private Function Odpowiedz_Blad(ByVal komunikat As String) As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        Dim serwer As String = "SqlServerStandin"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + komunikat.Length * 2 + 1 + serwer.Length * 2 + 1 + 4))
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(komunikat.Length))
        w.Write(Encoding.Unicode.GetBytes(komunikat))
        Pisz_BVarchar(w, serwer)
        Pisz_BVarchar(w, "")
        w.Write(1)
        Pisz_Done(w, &H2, 0, 0)
        Return ms.ToArray()
    End Function

    Private Sub Pisz_BVarchar(ByVal w As BinaryWriter, ByVal tekst As String)
        w.Write(CByte(tekst.Length))
        w.Write(Encoding.Unicode.GetBytes(tekst))
    End Sub

    Private Sub Pisz_Done(ByVal w As BinaryWriter, ByVal status As Integer, ByVal polecenie As Integer, ByVal wiersze As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(polecenie))
        w.Write(wiersze)
    End Sub

    ' Runs one SQL batch (ALL_HEADERS, then UTF-16LE text) and returns the reply tokens.
    Private Function Wykonaj(ByVal pol As SqliteConnection, ByVal dane As Byte()) As Byte()
        Dim naglowki As Integer = BitConverter.ToInt32(dane, 0)
        Dim sql As String = Encoding.Unicode.GetString(dane, naglowki, dane.Length - naglowki)
        ' Each result set: column names, column is-integer flags, rows.
        Dim nazwy As New List(Of String())
        Dim calkowite As New List(Of Boolean())
        Dim wiersze As New List(Of List(Of Object()))
        Dim zmienione As Integer
        Try
            Using cmd As New SqliteCommand(Przerob_Top(sql), pol)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then
                            Dim n As Integer = r.FieldCount
                            Dim kol(n - 1) As String
                            Dim lista As New List(Of Object())
                            For i As Integer = 0 To n - 1
                                kol(i) = r.GetName(i)
                            Next
                            While r.Read()
                                Dim w(n - 1) As Object
                                r.GetValues(w)
                                lista.Add(w)
                            End While
                            ' A column is INTN when all its non-null values are integers (no values: its declared type).
                            Dim typy(n - 1) As Boolean
                            For i As Integer = 0 To n - 1
                                Dim jestWartosc As Boolean = False
                                typy(i) = True
                                For Each w As Object() In lista
                                    If w(i) Is Nothing OrElse TypeOf w(i) Is DBNull Then Continue For
                                    jestWartosc = True
                                    If Not (TypeOf w(i) Is Long OrElse TypeOf w(i) Is Integer) Then typy(i) = False
                                Next
                                If Not jestWartosc Then
                                    Dim t As Type = r.GetFieldType(i)
                                    typy(i) = (t Is GetType(Long) OrElse t Is GetType(Integer))
                                End If
                            Next
                            nazwy.Add(kol)
                            calkowite.Add(typy)
                            wiersze.Add(lista)
                        End If
                    Loop While r.NextResult()
                    r.Close()
                    zmienione = r.RecordsAffected
                End Using
            End Using
        Catch ex As Exception
            Return Odpowiedz_Blad(ex.Message)
        End Try

        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        If nazwy.Count = 0 Then
            If zmienione >= 0 Then Pisz_Done(bw, &H10, 0, zmienione) Else Pisz_Done(bw, 0, 0, 0)
            Return ms.ToArray()
        End If
        For z As Integer = 0 To nazwy.Count - 1
            Dim kol As String() = nazwy(z)
            Dim typy As Boolean() = calkowite(z)
            bw.Write(CByte(&H81))
            bw.Write(CUShort(kol.Length))
            For i As Integer = 0 To kol.Length - 1
                bw.Write(0)                 ' user type
                bw.Write(CUShort(1))        ' flags: nullable
                If typy(i) Then
                    bw.Write(New Byte() {&H26, 8})
                Else
                    bw.Write(CByte(&HE7))
                    bw.Write(CUShort(8000))
                    bw.Write(New Byte() {&H9, &H4, &HD0, &H0, &H34})
                End If
                Pisz_BVarchar(bw, kol(i))
            Next
            For Each w As Object() In wiersze(z)
                bw.Write(CByte(&HD1))
                For i As Integer = 0 To kol.Length - 1
                    Dim pusta As Boolean = w(i) Is Nothing OrElse TypeOf w(i) Is DBNull
                    If typy(i) Then
                        If pusta Then
                            bw.Write(CByte(0))
                        Else
                            bw.Write(CByte(8))
                            bw.Write(Convert.ToInt64(w(i)))
                        End If
                    ElseIf pusta Then
                        bw.Write(CUShort(&HFFFF))
                    Else
                        Dim bajty As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(w(i), CultureInfo.InvariantCulture))
                        bw.Write(CUShort(bajty.Length))
                        bw.Write(bajty)
                    End If
                Next
            Next
            Pisz_Done(bw, If(z < nazwy.Count - 1, &H11, &H10), &HC1, wiersze(z).Count)
        Next
        Return ms.ToArray()
    End Function

    ' "SELECT top(n) ..." / "SELECT top n ..." -> "SELECT ... LIMIT n"; everything else is left as given.
    Private Function Przerob_Top(ByVal sql As String) As String
        Dim m As Match = Wzor_Top.Match(sql)
        If Not m.Success Then Return sql
        Dim reszta As String = sql.Substring(m.Length).TrimEnd()
        If reszta.EndsWith(";") Then reszta = reszta.Substring(0, reszta.Length - 1).TrimEnd()
        Return m.Groups(1).Value & reszta & " LIMIT " & m.Groups(2).Value & m.Groups(3).Value
    End Function

End Module
