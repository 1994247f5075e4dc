''' <summary>
''' Keeps one shared SQL Server connection and one reusable command, built from the server,
''' database, user and password settings. Ustal_Connection must run first: it opens Connection_Baza,
''' prepares the command, records the main form and shows the connection in the form's top strip.
''' Tabela_Select then reuses that command for each query. Both report failures through JK_Blad
''' against the recorded form.
''' </summary>
Public Module Module_JK_Tabele
    Public _Wspolpraca_Z_Optima As Boolean = False
    Public _Wspolpraca_Z_Subiekt As Boolean = False
    Public _Serwer As String = ""
    Public _Serwer_Baza As String = ""
    Public _Serwer_User As String = ""
    Public _Serwer_Haslo As String = ""
    Public _Serwer_Integrated_Security As Boolean = False
    Public Connection_Baza As SqlConnection
    Public Tabela_WykonajPolecenie_Baza_Command As SqlCommand
    Private _Forma_Glowna As Form

    ' Opens the connection to the server and database of the settings; Tag tells the form whether it worked.
    Public Sub Ustal_Connection(ByVal _Forma As Form, ByVal _Pokaz_Status As Boolean)
        _Forma_Glowna = _Forma
        _Serwer = Rejestr_Odczytaj("Serwer", False)
        _Serwer_Baza = Rejestr_Odczytaj("Serwer_Baza", False)
        _Serwer_User = Rejestr_Odczytaj("Serwer_User", False)
        _Serwer_Haslo = Rejestr_Odczytaj("Serwer_Haslo", False)
        ' An empty user name means Windows authentication; otherwise the user id and password go
        ' into the connection string.
        _Serwer_Integrated_Security = _Serwer_User = ""
        Try
            Connection_Baza = New SqlConnection("Data Source=" & _Serwer & ";Initial Catalog=" & _Serwer_Baza & ";" _
                                                & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString)
            Connection_Baza.Open()
            Tabela_WykonajPolecenie_Baza_Command = New SqlCommand
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            ' Each query may run for 15 seconds before SqlClient stops it with an error.
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
            ' Tag is set to True only after Open has succeeded, so the caller can test it to learn
            ' whether the connection opened.
            _Forma.Tag = True
            Tabela_STAT()
        Catch ex As Exception
            JK_Blad("Brak połączenia z bazą danych " & _Serwer_Baza & " na serwerze " & _Serwer & ": " & ex.Message, _Forma)
            _Forma.Tag = False
        End Try
    End Sub

    ' SELECT _Pola FROM _Tabela [WHERE _Warunek] [ORDER BY _Sortowanie], as given; empty on error.
    Public Function Tabela_Select(ByVal _Pola As String, ByVal _Tabela As String, ByVal _Warunek As String, ByVal _Sortowanie As String, ByVal _Pokaz_Blad As Boolean, ByVal _Limit As Integer) As DataTable
        Dim dt As New DataTable
        Try
            ' The parts are joined as text, so the caller must give them as valid SQL. For
            ' example, ("*", "T", "", "Id") gives SELECT * FROM T ORDER BY Id.
            Tabela_WykonajPolecenie_Baza_Command.CommandText = "SELECT " & _Pola & " FROM " & _Tabela _
                & IIf(_Warunek.Trim = "", "", " WHERE " & _Warunek) & IIf(_Sortowanie.Trim = "", "", " ORDER BY " & _Sortowanie)
            Using da As New SqlDataAdapter(Tabela_WykonajPolecenie_Baza_Command)
                da.Fill(dt)
            End Using
        Catch ex As Exception
            JK_Blad("Błąd odczytu z tabeli " & _Tabela & ": " & ex.Message, _Forma_Glowna)
            ' A failure gives a new empty table, never Nothing, so callers can count its rows
            ' without a check. This also happens when Ustal_Connection never ran and the command
            ' is Nothing.
            Return New DataTable
        End Try
        Return dt
    End Function

    ' Shows the current server and database in the top strip.
    Public Sub Tabela_STAT()
        If TypeOf _Forma_Glowna Is Form_Pusta Then CType(_Forma_Glowna, Form_Pusta).TSL_Baza.Text = "Serwer: " & Connection_Baza.DataSource & "   Baza: " & Connection_Baza.Database
    End Sub
End Module
