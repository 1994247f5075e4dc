' Reads sales rows from an XML file into an in-memory invoice list and lets the user start their
' import into the VAT register of a chosen company database. The constructor registers default
' parameters, opens the connection and looks up the configured company, after which Form1_Load
' fills the target-database list according to the licence number. Choosing a database reopens
' Connection_Baza, Wczytaj_PLIK parses the file into tbl_Faktury, and Button_Zapisz then calls
' JK_XLDodajDoRejestruVAT. Button_Zapisz is enabled only at the end of a fully parsed file and is
' disabled again on every change of target database, so a file must be re-read after switching
' company.
Imports System.Data
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.JK_Form_Status
Imports System.Data.SqlClient
Imports cdn_api

Public Class Form1


    Public GenerujDokumenty_BLAD As Boolean = False
    Public Form_Status As JK_Bibliotekax_4.JK_Form_Status = Nothing
    ''' <summary>
    ''' One progress window shared by Form1_Load, while the database list is built, and by
    ''' Wczytaj_PLIK, while rows are read; each of them shows it and hides it again.
    ''' </summary>
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    ''' <summary>
    ''' Starts as True and is replaced in Form1_Load by the library's demo-version flag.
    ''' </summary>
    Public demo As Boolean = True
    ''' <summary>
    ''' Stays True until Form1_Load has finished building the company list, then is set to False.
    ''' </summary>
    Public _load As Boolean = True

    ''' <summary>
    ''' Registers the default parameter pairs, sets error reporting, connects, and then reads the
    ''' configured company's NIP and identifiers from CDN.Firma; the query runs only if the
    ''' connection step left Tag other than False.
    ''' </summary>
    Sub New()
        ' To wywołanie jest wymagane dla projektanta.
        InitializeComponent()
        ' Dodaj wszelkie dodatkowe inicjowanie po wywołaniu funkcji InitializeComponent().
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe = New ArrayList
        ' Each entry is a name/value pair, and the names match the keys later read with
        ' Rejestr_Odczytaj, such as "Nazwa firmy", "Typ kodowania adresu" and the customer-limit
        ' switch.
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Operator", "Admin"})
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Hasło", ""})
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Ścieżka do XL-a", "C:\Program Files (x86)\Comarch ERP XL 2017.0\"})
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Nazwa firmy", "GarlaTo"})
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Podaj NIP dla którego należy użyć kontrahenta !NIEOKREŚLONY!", "9999999991"})
        ' The listed value -1 matches the branch in Wczytaj_PLIK that puts the whole address text
        ' into the street slot and leaves postcode and city empty.
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Typ kodowania adresu", "-1"})
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Rejestr VAT", "SPR"})
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Czy ustawiać limit kontrahenta <Tak/Nie>", "Tak"})
        JK_Bibliotekax_4.JK_Module1.DGV_Par_Dodatkowe.Add(New String() {"Forma płatności <20 - przelew / 10 - gotówka>", "10"})
        JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me) 'Kolorowanie pod myszką
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = False
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Subiekt = False
        JK_Bibliotekax_4.JK_Module1._Bledy_Do_Logu = True
        JK_Bibliotekax_4.JK_Module1._Bledy_Do_Komunikatu = True
        JK_Bibliotekax_4.JK_Module1._Bledy_Do_Statusu = True
        ' Ustal_Connection receives the form itself; if the form's Tag is False afterwards, End
        ' terminates the whole process before any query runs.
        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, True)
        If Tag = False Then End

        ' Looks the company up by the registry name, with single quotes doubled so the name can
        ' sit inside the SQL literal; ordering by Frm_GidNumer DESC with top(1) keeps the row with
        ' the highest number when several share the name.
        Dim DT As DataTable = Module_JK_Tabele.Tabela_Select(" top(1) Frm_GidFirma, Frm_GidNumer, Frm_NIP", "CDN.Firma", "(Frm_Nazwa1 = '" & Rejestr_Odczytaj("Nazwa firmy", False).Replace("'", "''") & "')", " Frm_GidNumer DESC", False, 0)
        If DT.Rows.Count > 0 Then
            ' The NIP is stored with dashes and spaces removed, so "123-456-78-90" is saved as
            ' "1234567890"; if no row matches, the NIP and both identifiers are left untouched.
            Rejestr_Zapisz("NIP", Replace(Replace(DT.Rows(0).Item("Frm_NIP"), "-", ""), " ", ""), False)
            GidNumer_XL = DT.Rows(0).Item("Frm_GidNumer")
            GidFirma_XL = DT.Rows(0).Item("Frm_GidFirma")
        End If

    End Sub

    ''' <summary>
    ''' Sets up the status strips and title from licence data, builds the target-database list
    ''' according to _Licencja_WersjaNr, and reads the customer-limit switch at the end.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SS_Dolny.Visible = True
        SS_Gorny.Visible = True
        TSL_Status.TextAlign = Drawing.ContentAlignment.MiddleLeft
        demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo

        ' Stores under "Parametry2" a value built from the current time and 12345 passed twice
        ' through JK_Kr, so it differs on every start.
        Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString & 12345, True, ""), True, ""), False)
        Me.Text = "Import VAT XL [" & _Licencja_Wersja & " ver." & My.Application.Info.Version.ToString & "]"
        ' The target-database choice, its label and the configuration button only exist for
        ' licence numbers above 1; with 1 or less the form works on the connection opened in the
        ' constructor.
        ComboBox_Importuj_Do_Firmy.Enabled = _Licencja_WersjaNr > 1
        ComboBox_Importuj_Do_Firmy.Visible = ComboBox_Importuj_Do_Firmy.Enabled : Label2.Visible = ComboBox_Importuj_Do_Firmy.Enabled
        If _Licencja_WersjaNr > 1 Then SS_Dolny.Items.Add("", My.Resources.KONFIGURACJA_16x16, AddressOf Konfiguracja_Call)
        ' For licence numbers 2 to 998 the number also caps how many databases are offered,
        ' counting only those kept by the licence check below.
        If (_Licencja_WersjaNr > 1 And _Licencja_WersjaNr < 999) Then
            ''wczytuję listę firm i ustawiam na pierwszej pozycji
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            Dim dt As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa", True, 0)
            My.Application.DoEvents()
            Dim i As Integer = 0
            For Each dr As DataRow In dt.Rows
                My.Application.DoEvents()
                ' A database is listed only when Sprawdz_Licencje_Bazy returns False for its
                ' database name; inactive databases were already excluded by the query.
                If JK_Bibliotekax_4.Module_JK_Licencja.Sprawdz_Licencje_Bazy(dr.Item("Baz_NazwaBazy"), True) = False Then
                    My.Application.DoEvents()
                    i += 1
                    ComboBox_Importuj_Do_Firmy.Items.Add(dr.Item("Baz_Nazwa") & ";" & dr.Item("Baz_NazwaBazy"))
                    ' With _Licencja_WersjaNr = 3 the loop stops right after the third accepted
                    ' database, even if more active ones follow.
                    If i >= _Licencja_WersjaNr Then Exit For
                End If
            Next
            My.Application.DoEvents()
            ' Runs the same check on the current server database; its result is not used here.
            JK_Bibliotekax_4.Module_JK_Licencja.Sprawdz_Licencje_Bazy(JK_Bibliotekax_4.Module_JK_Tabele._Serwer_Baza, True)
            My.Application.DoEvents()
            ' Setting SelectedIndex raises ComboBox_Bazy_SelectedIndexChanged, so the first listed
            ' database is connected to during load.
            If ComboBox_Importuj_Do_Firmy.Items.Count > 0 Then ComboBox_Importuj_Do_Firmy.SelectedIndex = 0
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
        End If
        ' Licence number 999 lists every active database without the per-database licence check
        ' and without a cap.
        If _Licencja_WersjaNr = 999 Then
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
            My.Application.DoEvents()
            Dim dt As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("Baz_Nazwa, Baz_NazwaBazy", "CDN.Bazy", "(Baz_Nieaktywna = 0)", "Baz_Nazwa", True, 0)
            For Each dr As DataRow In dt.Rows
                My.Application.DoEvents()
                ComboBox_Importuj_Do_Firmy.Items.Add(dr.Item("Baz_Nazwa") & ";" & dr.Item("Baz_NazwaBazy"))
                My.Application.DoEvents()
            Next
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
        End If
        My.Application.DoEvents()
        _load = False
        TSL_Status.Visible = True
        TSL_Status.Text = ""

        ' True only when the trimmed value equals "TAK" ignoring case, so "tak " enables it and
        ' anything else, empty included, disables it.
        UstawiajLimit = Rejestr_Odczytaj("Czy ustawiać limit kontrahenta <Tak/Nie>", False).Trim.ToUpper = "TAK"
    End Sub


    ''' <summary>
    ''' Opens the configuration form modally with this form as owner; it is added to the bottom
    ''' strip only for licence numbers above 1.
    ''' </summary>
    Sub Konfiguracja_Call()
        Dim f As New Form2
        f.ShowDialog(Me)
    End Sub


    Private Sub Button_Wczytaj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_PLIK()
    End Sub


    ''' <summary>
    ''' The import is reachable only after Wczytaj_PLIK has enabled this button, that is after a
    ''' file was parsed without a decoding error.
    ''' </summary>
    Private Sub Button_Zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_Zapisz.Click
        JK_XLDodajDoRejestruVAT()
    End Sub


    Private Sub Zapisz_XLS()
    End Sub


    ''' <summary>
    ''' Replaces Connection_Baza and its shared command with ones pointing at the selected database,
    ''' using the server and credentials already held, then calls Tabela_STAT.
    ''' </summary>
    Private Sub ComboBox_Bazy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox_Importuj_Do_Firmy.SelectedIndexChanged
        If _Licencja_WersjaNr > 1 Then
            ' Items are stored as "display name;database name", so a(1) is the database; a display
            ' name containing ";" would shift the parts.
            Dim a() As String = ComboBox_Importuj_Do_Firmy.Text.Split(";")
            Dim Bazy_Connection As String = "Data Source=" & _Serwer & ";Initial Catalog=" & a(1) & ";" _
                                        & IIf(_Serwer_Integrated_Security, "Integrated Security=True", "user id=" & _Serwer_User & ";password=" & _Serwer_Haslo).ToString
            ' Closing errors are swallowed so that a connection that was never opened does not
            ' stop the switch.
            Try
                Connection_Baza.Close()
            Catch ex As Exception
            End Try
            Connection_Baza = New SqlConnection(Bazy_Connection)
            Connection_Baza.Open()
            Tabela_WykonajPolecenie_Baza_Command = New SqlCommand
            Tabela_WykonajPolecenie_Baza_Command.Connection = Connection_Baza
            ' Commands sent through the shared command object for the selected database fail after
            ' 15 seconds.
            Tabela_WykonajPolecenie_Baza_Command.CommandTimeout = 15
            Tabela_WykonajPolecenie_Baza_Command.CommandType = CommandType.Text
            Tabela_STAT()
        End If
        ' Runs even with one licence, so any invoices read earlier must be reloaded before the
        ' import can start again.
        Button_Zapisz.Enabled = False
    End Sub


    Private Sub Wczytaj_XLS()
    End Sub


    ''' <summary>
    ''' Parses sales rows from the chosen XML file with string searches rather than an XML parser,
    ''' building one ArrayList per row in tbl_Faktury and enabling the import button only when the
    ''' whole file was parsed.
    ''' </summary>
    Private Sub Wczytaj_PLIK()
        liczba_faktur = 0

        Button_Zapisz.Text = "Rozpocznij import"
        ' The invoice list and count are cleared before the cancel check, so cancelling the dialog
        ' also drops a previously loaded file.
        _DataTable = New DataTable
        Button_Zapisz.Enabled = False
        OpenFileDialog1.Filter = "Plik XML|*.xml"
        OpenFileDialog1.FileName = "*.xml"
        OpenFileDialog1.ShowDialog()

        Me.Refresh()
        tbl_Faktury = New ArrayList
        Dim blad As Boolean = False

        ' The dialog keeps the preset "*.xml" name when it is cancelled, which is taken as cancel.
        If OpenFileDialog1.FileName = "*.xml" Then Exit Sub

        FileName = OpenFileDialog1.FileName

        JK_Bibliotekax_4.module_jk_progres.JK_Progres_Pokaz_Center_Form(Me, JK_Progres)
        Try
            Dim e As System.Text.Encoding = System.Text.Encoding.GetEncoding("Windows-1250")
            ' A file that declares the Windows-1250 code page in its first line is read with it, any other as UTF-8.
            Dim sr As IO.StreamReader = New IO.StreamReader(OpenFileDialog1.FileName, If(InStr(IO.File.ReadLines(OpenFileDialog1.FileName).FirstOrDefault, "windows-1250", CompareMethod.Text) > 0, e, System.Text.Encoding.UTF8))
            Try

                Dim tekst As String = sr.ReadToEnd
                Dim tekst_wiersza As String
                Dim koniec_wiersza As Integer
                ' Selects the address-splitting branch below: "0", "1" or "-1"; any other value
                ' leaves the three address slots as Nothing.
                Dim analiza As String = Rejestr_Odczytaj("Typ kodowania adresu", False).Trim
                ' One "<tns:" anywhere in the file switches every tag search to the prefixed form,
                ' so prefixed and unprefixed tags in one file are not both handled.
                Dim czyZawierastns As Boolean = InStr(tekst, "<tns:") > 0
                Dim nr_wiersza As Integer = 0
                Do While True
                    ' Slots 0 to 7 hold contractor number, name, postcode, city, street or rest of
                    ' address, document number, issue date and sale date; amounts from K_15 to
                    ' K_21 are appended after them as {value, tag} pairs.
                    Dim FakturyWiersz As New ArrayList
                    For i As Integer = 0 To 7
                        FakturyWiersz.Add(Nothing)
                    Next

                    Dim TblTekst As New ArrayList
                    nr_wiersza += 1
                    JK_Progres.Label.Text = "Wczytywanie faktur: " & nr_wiersza

                    ' When no further opening row tag is found, InStr returns 0 and the text is
                    ' only cut at the tag length, so the loop then ends on the missing closing tag
                    ' check below rather than on empty text.
                    tekst = Mid(tekst, InStr(tekst, IIf(czyZawierastns, "<tns:", "<") & "SprzedazWiersz typ=""G"">") + Len(IIf(czyZawierastns, "<tns:", "<") & "SprzedazWiersz typ=""G"">")).Trim
                    If tekst <> "" Then
                        Try
                            My.Application.DoEvents()
                            koniec_wiersza = InStr(tekst, IIf(czyZawierastns, "</tns:", "</") & "SprzedazWiersz>") - 1
                            ' No closing row tag left gives koniec_wiersza = -1, which ends
                            ' reading; a row without its closing tag is dropped.
                            If koniec_wiersza <= 0 Then Exit Do
                            tekst_wiersza = Mid(tekst, 1, koniec_wiersza).Trim
                            ' The remaining text restarts just after the closing row tag, ready
                            ' for the next opening-tag search.
                            tekst = Mid(tekst, koniec_wiersza + Len(IIf(czyZawierastns, "</tns:", "</") & "SprzedazWiersz>")).Trim
                            Do While True
                                ' Each pass takes the next opening tag in the row; the row text is
                                ' never cut past the value, so without the prefix the closing tags
                                ' are read as fields named "/Name" and fall into Case Else.
                                Dim poczatek_pola As Integer = InStr(tekst_wiersza, IIf(czyZawierastns, "<tns:", "<"))

                                If poczatek_pola > 0 Then
                                    tekst_wiersza = Mid(tekst_wiersza, poczatek_pola + Len(IIf(czyZawierastns, "<tns:", "<")))
                                    Dim koniec_nazwy As Integer = InStr(tekst_wiersza, ">")
                                    ' The name runs up to ">", so attributes stay part of it and
                                    ' K_15 with an avista attribute is matched only in the exact
                                    ' spelling listed below.
                                    Dim pole As String = Mid(tekst_wiersza, 1, koniec_nazwy - 1).Trim
                                    Dim wartosc As String = Mid(tekst_wiersza, koniec_nazwy + 1).Trim
                                    Dim koniec_wartosci As Integer = InStr(wartosc, IIf(czyZawierastns, "</tns:", "</"))
                                    ' A position of 1 means an empty element and 0 means no
                                    ' closing tag; in both cases the field is skipped and its slot
                                    ' keeps its previous value.
                                    If koniec_wartosci > 1 Then
                                        wartosc = Mid(wartosc, 1, InStr(wartosc, IIf(czyZawierastns, "</tns:", "</")) - 1).Trim
                                        'czasem dane są w postaci <![CDATA[wartość]]>
                                        If InStr(wartosc, "<![CDATA[") > 0 Then
                                            wartosc = wartosc.Replace("<![CDATA[", "").Replace("]]>", "")
                                            wartosc = wartosc.Trim
                                        End If
                                        Select Case pole
                                            Case "NrKontrahenta"
                                                FakturyWiersz(0) = wartosc
                                            Case "NazwaKontrahenta"
                                                FakturyWiersz(1) = wartosc
                                            Case "AdresKontrahenta"
                                                ' Nested P_3B tags inside the address are removed so
                                                ' that their text joins the address.
                                                Dim wartosc1 As String = wartosc.Replace(IIf(czyZawierastns, "<tns:", "<") & "P_3B>", "").Replace(IIf(czyZawierastns, "</tns:", "</") & "P_3B>", "").Trim
                                                ' An address of "brak" in any letter case is not
                                                ' split: postcode and city become "BRAK" and the
                                                ' text goes to slot 4.
                                                If wartosc1.ToUpper <> "BRAK" Then
                                                    Dim i As Integer = 0
                                                    ' Without a comma the first six characters are the
                                                    ' postcode, the next word the city and the rest
                                                    ' follows it; for "11-111 CITY STREET 5" that gives
                                                    ' "11-111", "CITY" and "STREET 5".
                                                    If analiza = "0" Then 'pojedyncza linia
                                                        If InStr(wartosc1, ",") = 0 Then
                                                            Dim MIASTO_KOD_POCZTOWY As String = ""
                                                            Try
                                                                MIASTO_KOD_POCZTOWY = Mid(wartosc1, 1, 6).Trim 'kod pocztowy
                                                                FakturyWiersz(2) = MIASTO_KOD_POCZTOWY 'kod pocztowy
                                                                i += 1
                                                                MIASTO_KOD_POCZTOWY = Mid(wartosc1.Trim, 7).Trim 'miasto
                                                                MIASTO_KOD_POCZTOWY = Mid(MIASTO_KOD_POCZTOWY, 1, InStr(MIASTO_KOD_POCZTOWY.Trim & " ", " ")).Trim
                                                                FakturyWiersz(3) = MIASTO_KOD_POCZTOWY 'miasto
                                                                i += 1
                                                                Dim miasto As String = MIASTO_KOD_POCZTOWY
                                                                ' For a text of six characters or fewer the city is
                                                                ' empty, InStr with an empty search string returns
                                                                ' 1, and the whole address lands in slot 4 as well
                                                                ' as in the postcode slot.
                                                                MIASTO_KOD_POCZTOWY = Mid(wartosc1, InStr(wartosc1, miasto) + miasto.Length).Trim 'reszta numer domu mieszkania etc...
                                                                FakturyWiersz(4) = MIASTO_KOD_POCZTOWY 'rezta
                                                            Catch
                                                                If i = 0 Then
                                                                    FakturyWiersz(2) = ""
                                                                    FakturyWiersz(3) = ""
                                                                    FakturyWiersz(4) = MIASTO_KOD_POCZTOWY
                                                                ElseIf i = 1 Then
                                                                    FakturyWiersz(2) = ""
                                                                    FakturyWiersz(3) = MIASTO_KOD_POCZTOWY
                                                                Else
                                                                    FakturyWiersz(4) = MIASTO_KOD_POCZTOWY
                                                                End If
                                                            End Try
                                                        Else 'linia kodowana jako , oddzielone 
                                                            Dim MIASTO_KOD_POCZTOWY_KRAJ_ULICA As String = ""
                                                            Try
                                                                ' With a comma the part before it is the street and
                                                                ' the part after it "postcode city", so "STREET 5,
                                                                ' 11-111 CITY" gives street "STREET 5", postcode
                                                                ' "11-111" and city "CITY".
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, InStr(wartosc1, ",") + 1).Trim ' kod i miasto
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(MIASTO_KOD_POCZTOWY_KRAJ_ULICA, 1, InStr(MIASTO_KOD_POCZTOWY_KRAJ_ULICA, " ")).Trim ' kod
                                                                FakturyWiersz(2) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA 'kod
                                                                i += 1
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, InStr(wartosc1, ",") + 1).Trim ' kod i miasto
                                                                ' For "STREET 5, CITY" there is no space after the
                                                                ' comma part, so the postcode is empty and Mid with
                                                                ' start 0 throws; the catch with i = 1 then puts
                                                                ' "CITY" into the city slot.
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(MIASTO_KOD_POCZTOWY_KRAJ_ULICA, InStr(MIASTO_KOD_POCZTOWY_KRAJ_ULICA, " ")).Trim ' miasto
                                                                FakturyWiersz(3) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA 'miasto
                                                                i += 1
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, 1, InStr(wartosc1, ",") - 1).Trim() 'Ulica
                                                                FakturyWiersz(4) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA 'ulica
                                                            Catch
                                                                If i = 0 Then
                                                                    FakturyWiersz(2) = ""
                                                                    FakturyWiersz(3) = ""
                                                                    FakturyWiersz(4) = ""
                                                                ElseIf i = 1 Then
                                                                    FakturyWiersz(2) = ""
                                                                    FakturyWiersz(3) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                Else
                                                                    FakturyWiersz(2) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                End If
                                                            End Try
                                                        End If

                                                    ElseIf analiza = "1" Then 'dwukontrolnie
                                                        ' Mode "1" expects "street^postcode^city"; without a
                                                        ' caret it falls back to the comma or fixed-width
                                                        ' rules.
                                                        If InStr(wartosc1, "^") = 0 Then
                                                            If InStr(wartosc1, ",") = 0 Then
                                                                Dim MIASTO_KOD_POCZTOWY As String = ""
                                                                Try
                                                                    MIASTO_KOD_POCZTOWY = Mid(wartosc1, 1, 6).Trim 'kod pocztowy
                                                                    FakturyWiersz(2) = MIASTO_KOD_POCZTOWY 'kod pocztowy
                                                                    i += 1
                                                                    MIASTO_KOD_POCZTOWY = Mid(wartosc1.Trim, 7).Trim 'miasto
                                                                    MIASTO_KOD_POCZTOWY = Mid(MIASTO_KOD_POCZTOWY, 1, InStr(MIASTO_KOD_POCZTOWY.Trim & " ", " ")).Trim
                                                                    FakturyWiersz(3) = MIASTO_KOD_POCZTOWY 'miasto
                                                                    i += 1
                                                                    Dim miasto As String = MIASTO_KOD_POCZTOWY
                                                                    MIASTO_KOD_POCZTOWY = Mid(wartosc1, InStr(wartosc1, miasto) + miasto.Length).Trim 'reszta numer domu mieszkania etc...
                                                                    FakturyWiersz(4) = MIASTO_KOD_POCZTOWY
                                                                Catch
                                                                    If i = 0 Then
                                                                        FakturyWiersz(2) = ""
                                                                        FakturyWiersz(3) = ""
                                                                        FakturyWiersz(4) = MIASTO_KOD_POCZTOWY
                                                                    ElseIf i = 1 Then
                                                                        FakturyWiersz(2) = ""
                                                                        FakturyWiersz(3) = MIASTO_KOD_POCZTOWY
                                                                    Else
                                                                        FakturyWiersz(2) = MIASTO_KOD_POCZTOWY
                                                                    End If
                                                                End Try
                                                            Else 'linia kodowana jako , oddzielone 
                                                                Dim MIASTO_KOD_POCZTOWY_KRAJ_ULICA As String = ""
                                                                Try
                                                                    ' In this mode the comma order is reversed compared
                                                                    ' with mode "0": "CITY, STREET 5" gives an empty
                                                                    ' postcode, city "CITY" and rest "STREET 5".
                                                                    FakturyWiersz(2) = ""
                                                                    i += 1
                                                                    MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, 1, InStr(wartosc1, ",") - 1).Trim 'Ulica
                                                                    FakturyWiersz(3) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                    i += 1
                                                                    MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, InStr(wartosc1, ",") + 1).Trim ' reszta
                                                                    FakturyWiersz(4) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                Catch
                                                                    If i = 0 Then
                                                                        FakturyWiersz(2) = ""
                                                                        FakturyWiersz(3) = ""
                                                                        FakturyWiersz(4) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                    ElseIf i = 1 Then
                                                                        FakturyWiersz(2) = ""
                                                                        FakturyWiersz(3) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                    Else
                                                                        FakturyWiersz(2) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                    End If
                                                                End Try
                                                            End If
                                                        Else
                                                            Dim MIASTO_KOD_POCZTOWY_KRAJ_ULICA As String = ""
                                                            Try
                                                                ' The postcode is taken between the first and second
                                                                ' caret, the city after the last caret and the
                                                                ' street before the first, so "STREET 5^11-111^CITY"
                                                                ' fills all three.
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, InStr(wartosc1.Trim, "^") + 1).Trim ' kod i miasto
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(MIASTO_KOD_POCZTOWY_KRAJ_ULICA, 1, InStr(MIASTO_KOD_POCZTOWY_KRAJ_ULICA.Trim, "^") - 1).Trim ' kod
                                                                FakturyWiersz(2) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA 'kod
                                                                i += 1
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, InStrRev(wartosc1, "^") + 1).Trim ' miasto
                                                                FakturyWiersz(3) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA 'miasto
                                                                i += 1
                                                                'ulica
                                                                MIASTO_KOD_POCZTOWY_KRAJ_ULICA = Mid(wartosc1, 1, InStr(wartosc1, "^") - 1).Trim() 'Ulica
                                                                FakturyWiersz(4) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                            Catch
                                                                If i = 0 Then
                                                                    FakturyWiersz(2) = ""
                                                                    FakturyWiersz(3) = ""
                                                                    FakturyWiersz(4) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                ElseIf i = 1 Then
                                                                    FakturyWiersz(2) = ""
                                                                    FakturyWiersz(3) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                Else
                                                                    FakturyWiersz(2) = MIASTO_KOD_POCZTOWY_KRAJ_ULICA
                                                                End If
                                                            End Try
                                                        End If
                                                    ElseIf analiza = "-1" Then 'na jednej linii
                                                        ' Mode "-1" keeps the address whole in slot 4 and
                                                        ' blanks postcode and city.
                                                        FakturyWiersz(2) = ""
                                                        FakturyWiersz(3) = ""
                                                        FakturyWiersz(4) = wartosc1
                                                    End If

                                                Else

                                                    FakturyWiersz(2) = "BRAK" 'kod
                                                    FakturyWiersz(3) = "BRAK" 'miasto
                                                    FakturyWiersz(4) = wartosc1

                                                End If
                                            Case "DowodSprzedazy"
                                                'dowód
                                                FakturyWiersz(5) = wartosc
                                            Case "DataWystawienia"
                                                'data wystawienia
                                                FakturyWiersz(6) = IIf(InStr(wartosc, "-") > 0, wartosc, Mid(wartosc, 1, 4) & "-" & Mid(wartosc, 5, 2) & "-" & Mid(wartosc, 7, 2))
                                            Case "DataSprzedazy"
                                                'data sprzedaży
                                                FakturyWiersz(7) = IIf(InStr(wartosc, "-") > 0, wartosc, Mid(wartosc, 1, 4) & "-" & Mid(wartosc, 5, 2) & "-" & Mid(wartosc, 7, 2))
                                            ' Amount entries are appended in file order, so their
                                            ' positions after slot 7 depend on which K_ fields the
                                            ' row contains; the second element is empty or the
                                            ' avista value.
                                            Case "K_15"
                                                FakturyWiersz.Add({wartosc, ""})
                                            Case "K_15 avista=""ASORT_WLASNY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_WLASNY"})
                                            Case "K_15 avista=""ASORT_HANDLOWY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_HANDLOWY"})
                                            Case "K_16"
                                                FakturyWiersz.Add({wartosc, ""})
                                            Case "K_16 avista=""ASORT_WLASNY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_WLASNY"})
                                            Case "K_16 avista=""ASORT_HANDLOWY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_HANDLOWY"})
                                            Case "K_17"
                                                FakturyWiersz.Add({wartosc, ""})
                                            Case "K_17 avista=""ASORT_WLASNY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_WLASNY"})
                                            Case "K_17 avista=""ASORT_HANDLOWY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_HANDLOWY"})
                                            Case "K_18"
                                                FakturyWiersz.Add({wartosc, ""})
                                            Case "K_18 avista=""ASORT_WLASNY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_WLASNY"})
                                            Case "K_18 avista=""ASORT_HANDLOWY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_HANDLOWY"})
                                            Case "K_19"
                                                FakturyWiersz.Add({wartosc, ""})
                                            Case "K_19 avista=""ASORT_WLASNY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_WLASNY"})
                                            Case "K_19 avista=""ASORT_HANDLOWY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_HANDLOWY"})
                                            Case "K_20"
                                                FakturyWiersz.Add({wartosc, ""})
                                            Case "K_20 avista=""ASORT_WLASNY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_WLASNY"})
                                            Case "K_20 avista=""ASORT_HANDLOWY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_HANDLOWY"})
                                            Case "K_21"
                                                FakturyWiersz.Add({wartosc, ""})
                                                ' K_21 adds two entries, its value and a following
                                                ' entry with amount 0 carrying the same tag.
                                                FakturyWiersz.Add({0, ""})
                                            Case "K_21 avista=""ASORT_WLASNY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_WLASNY"})
                                                FakturyWiersz.Add({0, "ASORT_WLASNY"})
                                            Case "K_21 avista=""ASORT_HANDLOWY"""
                                                FakturyWiersz.Add({wartosc, "ASORT_HANDLOWY"})
                                                FakturyWiersz.Add({0, "ASORT_HANDLOWY"})
                                            ' Any other field name, closing tags read as fields
                                            ' included, is ignored.
                                            Case Else
                                        End Select
                                    End If
                                Else
                                    Exit Do
                                End If
                            Loop
                        Catch ex As Exception
                            ' A parse error in any row hides the progress window, shows the
                            ' exception message and stops all reading; the rows already added stay
                            ' in tbl_Faktury but the import button stays disabled.
                            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                            JK_Bibliotekax_4.Form_Komunikat_Module.JK_Komunikat(, , "Błąd dekodowania danych w pliku!", "|" & ex.Message, "", , "", , True, -1, DialogResult.OK, -1)
                            Button_Zapisz.Text = "Rozpocznij import"
                            blad = True
                        End Try
                        If blad = True Then Exit Do
                        ' A row is added even when some fields were missing, leaving Nothing in
                        ' those slots.
                        tbl_Faktury.Add(FakturyWiersz)
                        liczba_faktur += 1
                    Else
                        Exit Do
                    End If
                Loop
                ' The progress window is hidden and the reader closed before leaving, because the
                ' shared cleanup at the end of the method is skipped.
                If blad = True Then JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres) : sr.Close() : Exit Sub

                ' Only this path enables the import, with the number of rows shown on the button.
                Button_Zapisz.Text = "Rozpocznij import, liczba faktur: " & liczba_faktur
                Button_Zapisz.Refresh()
                Button_Zapisz.Enabled = True
                My.Application.DoEvents()
            Catch ex As Exception
                JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
                JK_Bibliotekax_4.Form_Komunikat_Module.JK_Komunikat(, , "Błąd dekodowania danych w pliku!", ex.Message, "", , "", , True, -1, DialogResult.OK, -1)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try
            sr.Close()
        Catch ex As Exception
            JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
            JK_Bibliotekax_4.Form_Komunikat_Module.JK_Komunikat(, , "Błąd odczytu pliku!", ex.Message, "", , "", , True, -1, DialogResult.OK, -1)
            Button_Zapisz.Text = "Rozpocznij import"
        End Try

        ' Hides the progress window on every path that passed the cancel check, except the early
        ' return after a parse error, which hides it itself.
        JK_Bibliotekax_4.module_jk_progres.JK_Progres_Ukryj(JK_Progres)
    End Sub

    ''' <summary>
    ''' Passes the message unchanged to the status form and shows it on the status label without a
    ''' leading "#C" or "#P" marker.
    ''' </summary>
    Sub dodajopis(ByVal opis As String)
        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(opis, False)
        ' The marker is checked on the first two characters only, so "#Ptext" is shown as "text"
        ' while "#X..." is shown whole.
        If Mid(opis, 1, 2) = "#C" Or Mid(opis, 1, 2) = "#P" Then opis = Mid(opis, 3)
        TSL_Status.Text = opis

    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Button_Zapisz.Enabled = False
    End Sub

    Private Sub CheckBox_PomijajBezNIPu_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox_PomijajBezNIPu.CheckedChanged
    End Sub

End Class
