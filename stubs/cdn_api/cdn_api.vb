' Stand-in of the XL ERP's API (cdn_api) that does the work on the SQLite data file of the SQL Server
' stand-in: XL.sqlite in the folder that is the current directory when XLLogin is called, attached
' as schema CDN (CDN.Bazy, CDN.KntKarty, and this stand-in's CDN.XLDokumenty and CDN.XLDokElem).
'
' Results: 0 success; -1 wrong Wersja at login or no open session; 1 wrong or missing value in the
' info (operator, akronim, field name, value, Tryb); 2 not found (data file, company, card);
' 3 no such document; 4 document not in the buffer; 5 akronim already taken; 6 card not open;
' 114 document without lines; 100 error of the data file (e.g. still busy after the timeout).

Public Class cdn_api

    Private Const PlikDanych As String = "XL.sqlite"
    Private Const BladPliku As Integer = 100

    Private Shared ReadOnly Sesje As New Dictionary(Of Integer, SqliteConnection)
    Private Shared ReadOnly OtwarteKarty As New HashSet(Of String) ' "sesja:GIDNumer"
    Private Shared ReadOnly SesjeDokumentow As New Dictionary(Of Integer, Integer) ' Dok_Id -> sesja
    Private Shared OstatniaSesja As Integer = 0 ' the last number given out

    ''' <summary>
    ''' Only Wersja, a non-blank OpeIdent and a Baza listed in CDN.Bazy are checked here. OpeHaslo,
    ''' ProgramID and TrybWsadowy are never read, so any password logs in and the operator need not
    ''' exist. The real API authenticates the operator instead.
    ''' </summary>
    Public Shared Function XLLogin(ByVal Info As XLLoginInfo_20202, ByRef Sesja As Integer) As Integer
        If Info Is Nothing OrElse Info.Wersja <> 20202 Then Return -1
        If String.IsNullOrWhiteSpace(Info.OpeIdent) Then Return 1
        Dim plik As String = Path.Combine(Environment.CurrentDirectory, PlikDanych)
        If Not File.Exists(plik) Then Return 2
        Dim pol As New SqliteConnection("Data Source=:memory:")
        Try
            pol.Open()
            Wykonaj(pol, "PRAGMA busy_timeout = 10000")
            Wykonaj(pol, "ATTACH DATABASE @plik AS CDN", "@plik", plik)
            If CInt(Skalar(pol, "SELECT COUNT(*) FROM CDN.Bazy WHERE Baz_Nazwa = @baza", "@baza", Info.Baza)) = 0 Then
                pol.Dispose()
                Return 2
            End If
        Catch ex As SqliteException
            pol.Dispose()
            Return BladPliku
        End Try
        OstatniaSesja += 1
        Sesje.Add(OstatniaSesja, pol)
        Sesja = OstatniaSesja
        Return 0
    End Function

    Public Shared Function XLLogout(ByVal Sesja As Integer) As Integer
        Dim pol As SqliteConnection = Nothing
        If Not Sesje.TryGetValue(Sesja, pol) Then Return -1
        Sesje.Remove(Sesja)
        OtwarteKarty.RemoveWhere(Function(k) k.StartsWith(Sesja & ":"))
        pol.Dispose()
        Return 0
    End Function

    Public Shared Function XLNowyKontrahent(ByVal Sesja As Integer, ByRef GIDNumer As Integer, ByVal Info As XLKontrahentInfo_20202) As Integer
        Dim pol As SqliteConnection = Nothing
        If Not Sesje.TryGetValue(Sesja, pol) Then Return -1
        If Info Is Nothing OrElse String.IsNullOrWhiteSpace(Info.Akronim) Then Return 1
        Try
            If CInt(Skalar(pol, "SELECT COUNT(*) FROM CDN.KntKarty WHERE Knt_Akronim = @a", "@a", Info.Akronim)) > 0 Then Return 5
            Wykonaj(pol, "INSERT INTO CDN.KntKarty (Knt_GIDFirma, Knt_Akronim, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3, Knt_Nip, " &
                    "Knt_KodP, Knt_Miasto, Knt_Ulica, Knt_LimitTerminowy, Knt_MaxLimitWart, Knt_MaxDniPoTerminie) " &
                    "VALUES (@firma, @akronim, @n1, @n2, @n3, @nip, @kodp, @miasto, @ulica, @limit, @maxwart, @maxdni)",
                    "@firma", Info.GIDFirma, "@akronim", Info.Akronim, "@n1", Info.Nazwa1, "@n2", Info.Nazwa2,
                    "@n3", Info.Nazwa3, "@nip", Info.NipE, "@kodp", Info.KodP, "@miasto", Info.Miasto,
                    "@ulica", Info.Ulica, "@limit", Info.LimitTerminowy, "@maxwart", Info.MaxLimitWart,
                    "@maxdni", Info.MaxDniPoTerminie)
            GIDNumer = CInt(Skalar(pol, "SELECT last_insert_rowid()"))
        Catch ex As SqliteException
            Return BladPliku
        End Try
        Return 0
    End Function

    Public Shared Function XLOtworzKontrahentaSQL(ByVal Sesja As Integer, ByVal Info As XLModyfikacjaKntSQLInfo_20202) As Integer
        Dim pol As SqliteConnection = Nothing
        If Not Sesje.TryGetValue(Sesja, pol) Then Return -1
        If Info Is Nothing Then Return 1
        Try
            If CInt(Skalar(pol, "SELECT COUNT(*) FROM CDN.KntKarty WHERE Knt_GIDNumer = @g", "@g", Info.GIDNumer)) = 0 Then Return 2
        Catch ex As SqliteException
            Return BladPliku
        End Try
        OtwarteKarty.Add(Sesja & ":" & Info.GIDNumer)
        Return 0
    End Function

    Public Shared Function XLZmienPoleKntSQL(ByVal Sesja As Integer, ByVal Info As XLModyfikacjaKntSQLInfo_20202) As Integer
        Dim pol As SqliteConnection = Nothing
        If Not Sesje.TryGetValue(Sesja, pol) Then Return -1
        If Info Is Nothing Then Return 1
        If Not OtwarteKarty.Contains(Sesja & ":" & Info.GIDNumer) Then Return 6
        ' Only these fields may be changed; the column name comes from this list, never from the info.
        Dim kolumna As String
        Dim wartosc As Object = Info.Wartosc
        Select Case Info.NazwaPola
            Case "LimitTerminowy" : kolumna = "Knt_LimitTerminowy"
            Case "MaxLimitWart" : kolumna = "Knt_MaxLimitWart"
            Case "MaxDniPoTerminie" : kolumna = "Knt_MaxDniPoTerminie"
            Case Else : Return 1
        End Select
        If kolumna <> "Knt_MaxLimitWart" Then
            Dim liczba As Integer
            If Not Integer.TryParse(Info.Wartosc, NumberStyles.Integer, CultureInfo.InvariantCulture, liczba) Then Return 1
            wartosc = liczba
        End If
        Try
            Wykonaj(pol, "UPDATE CDN.KntKarty SET " & kolumna & " = @w WHERE Knt_GIDNumer = @g", "@w", wartosc, "@g", Info.GIDNumer)
        Catch ex As SqliteException
            Return BladPliku
        End Try
        Return 0
    End Function

    Public Shared Function XLZamknijKontrahentaSQL(ByVal Sesja As Integer, ByVal Info As XLModyfikacjaKntSQLInfo_20202) As Integer
        If Not Sesje.ContainsKey(Sesja) Then Return -1
        If Info Is Nothing Then Return 1
        If Not OtwarteKarty.Remove(Sesja & ":" & Info.GIDNumer) Then Return 6
        Return 0
    End Function

    Public Shared Function XLNowyDokument(ByVal Sesja As Integer, ByRef IDDokumentu As Integer, ByVal Info As XLDokumentNagInfo_20202) As Integer
        Dim pol As SqliteConnection = Nothing
        If Not Sesje.TryGetValue(Sesja, pol) Then Return -1
        If Info Is Nothing OrElse String.IsNullOrWhiteSpace(Info.Akronim) Then Return 1
        Dim id As Integer
        Try
            If CInt(Skalar(pol, "SELECT COUNT(*) FROM CDN.KntKarty WHERE Knt_Akronim = @a", "@a", Info.Akronim)) = 0 Then Return 2
            Wykonaj(pol, "INSERT INTO CDN.XLDokumenty (Dok_Typ, Dok_ZwrTyp, Dok_Korekta, Dok_Rejestr, Dok_Akronim, Dok_Data, " &
                    "Dok_DataSpr, Dok_DataVat, Dok_RokVAT, Dok_MiesiacVAT, Dok_DokumentObcy, Dok_Forma, Dok_Opis, Dok_Stan) " &
                    "VALUES (@typ, @zwrtyp, @korekta, @rejestr, @akronim, @data, @dataspr, @datavat, @rok, @miesiac, @obcy, @forma, @opis, 0)",
                    "@typ", Info.Typ, "@zwrtyp", Info.ZwrTyp, "@korekta", Info.Korekta, "@rejestr", Info.Rejestr,
                    "@akronim", Info.Akronim, "@data", Info.Data, "@dataspr", Info.DataSpr, "@datavat", Info.DataVat,
                    "@rok", Info.RokVAT, "@miesiac", Info.MiesiacVAT, "@obcy", Info.DokumentObcy, "@forma", Info.Forma,
                    "@opis", Info.Opis)
            id = CInt(Skalar(pol, "SELECT last_insert_rowid()"))
        Catch ex As SqliteException
            Return BladPliku
        End Try
        SesjeDokumentow(id) = Sesja
        IDDokumentu = id
        Info.GIDNumer = id
        Return 0
    End Function

    Public Shared Function XLDodajVAT(ByVal IDDokumentu As Integer, ByVal Info As XLVatInfo_20202) As Integer
        Dim pol As SqliteConnection = PolaczenieDokumentu(IDDokumentu)
        If pol Is Nothing Then Return -1
        If Info Is Nothing Then Return 1
        Try
            Dim stan As Integer = StanDokumentu(pol, IDDokumentu)
            If stan <> 0 Then Return stan
            Wykonaj(pol, "INSERT INTO CDN.XLDokElem (Elem_DokId, Elem_Rodzaj, Elem_Wartosc, Elem_WartoscVat, Elem_StawkaPod, " &
                    "Elem_DeklRok, Elem_DeklMiesiac) VALUES (@dok, 'VAT', @wartosc, @vat, @stawka, @rok, @miesiac)",
                    "@dok", IDDokumentu, "@wartosc", Info.Wartosc, "@vat", Info.WartoscVat, "@stawka", Info.StawkaPod,
                    "@rok", Info.DeklRok, "@miesiac", Info.DeklMiesiac)
        Catch ex As SqliteException
            Return BladPliku
        End Try
        Return 0
    End Function

    Public Shared Function XLDodajPozycje(ByVal IDDokumentu As Integer, ByVal Info As XLDokumentElemInfo_20202) As Integer
        Dim pol As SqliteConnection = PolaczenieDokumentu(IDDokumentu)
        If pol Is Nothing Then Return -1
        If Info Is Nothing Then Return 1
        Dim wartosc As Double = Info.Ilosc * Info.Cena
        Dim vat As Double = CDbl(Math.Round(CDec(wartosc) * Info.StawkaPod / 10000D, 2, MidpointRounding.AwayFromZero))
        Try
            Dim stan As Integer = StanDokumentu(pol, IDDokumentu)
            If stan <> 0 Then Return stan
            Wykonaj(pol, "INSERT INTO CDN.XLDokElem (Elem_DokId, Elem_Rodzaj, Elem_TowarNazwa, Elem_Ilosc, Elem_Cena, Elem_Wartosc, " &
                    "Elem_WartoscVat, Elem_StawkaPod, Elem_TypKorekty) " &
                    "VALUES (@dok, 'TOWAR', @nazwa, @ilosc, @cena, @wartosc, @vat, @stawka, @typkor)",
                    "@dok", IDDokumentu, "@nazwa", Info.TowarNazwa, "@ilosc", Info.Ilosc, "@cena", Info.Cena,
                    "@wartosc", wartosc, "@vat", vat, "@stawka", Info.StawkaPod, "@typkor", Info.TypKorekty)
        Catch ex As SqliteException
            Return BladPliku
        End Try
        Return 0
    End Function

    Public Shared Function XLZamknijDokument(ByVal IDDokumentu As Integer, ByVal Info As XLZamkniecieDokumentuInfo_20202) As Integer
        Dim pol As SqliteConnection = PolaczenieDokumentu(IDDokumentu)
        If pol Is Nothing Then Return -1
        If Info Is Nothing OrElse (Info.Tryb <> 1 AndAlso Info.Tryb <> -1) Then Return 1
        Try
            Dim stan As Integer = StanDokumentu(pol, IDDokumentu)
            If stan <> 0 Then Return stan
            If Info.Tryb = 1 Then
                If CInt(Skalar(pol, "SELECT COUNT(*) FROM CDN.XLDokElem WHERE Elem_DokId = @dok", "@dok", IDDokumentu)) = 0 Then Return 114
                Wykonaj(pol, "UPDATE CDN.XLDokumenty SET Dok_Stan = 1 WHERE Dok_Id = @dok", "@dok", IDDokumentu)
            Else
                Using tr As SqliteTransaction = pol.BeginTransaction()
                    Wykonaj(pol, "DELETE FROM CDN.XLDokElem WHERE Elem_DokId = @dok", "@dok", IDDokumentu)
                    Wykonaj(pol, "DELETE FROM CDN.XLDokumenty WHERE Dok_Id = @dok", "@dok", IDDokumentu)
                    tr.Commit()
                End Using
                SesjeDokumentow.Remove(IDDokumentu)
            End If
        Catch ex As SqliteException
            Return BladPliku
        End Try
        Return 0
    End Function

    ' The session that made the document, or else the last one that logged in, if still open.
    Private Shared Function PolaczenieDokumentu(ByVal IDDokumentu As Integer) As SqliteConnection
        Dim sesja As Integer
        Dim pol As SqliteConnection = Nothing
        If SesjeDokumentow.TryGetValue(IDDokumentu, sesja) AndAlso Sesje.TryGetValue(sesja, pol) Then Return pol
        Sesje.TryGetValue(OstatniaSesja, pol)
        Return pol
    End Function

    ' 0 in the buffer, 3 no such document, 4 not in the buffer.
    Private Shared Function StanDokumentu(ByVal pol As SqliteConnection, ByVal IDDokumentu As Integer) As Integer
        Dim stan As Object = Skalar(pol, "SELECT Dok_Stan FROM CDN.XLDokumenty WHERE Dok_Id = @dok", "@dok", IDDokumentu)
        If stan Is Nothing Then Return 3
        If IsDBNull(stan) OrElse CInt(stan) <> 0 Then Return 4
        Return 0
    End Function

    ' Parameters come in name, value pairs; Nothing goes in as NULL.
    Private Shared Function Polecenie(ByVal pol As SqliteConnection, ByVal sql As String, ByVal parametry() As Object) As SqliteCommand
        Dim cmd As SqliteCommand = pol.CreateCommand()
        cmd.CommandText = sql
        For i As Integer = 0 To parametry.Length - 2 Step 2
            cmd.Parameters.AddWithValue(CStr(parametry(i)), If(parametry(i + 1), DBNull.Value))
        Next
        Return cmd
    End Function

    Private Shared Sub Wykonaj(ByVal pol As SqliteConnection, ByVal sql As String, ByVal ParamArray parametry() As Object)
        Using cmd As SqliteCommand = Polecenie(pol, sql, parametry)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Skalar(ByVal pol As SqliteConnection, ByVal sql As String, ByVal ParamArray parametry() As Object) As Object
        Using cmd As SqliteCommand = Polecenie(pol, sql, parametry)
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Class
