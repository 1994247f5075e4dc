' Imports invoice rows from tbl_Faktury into the ERP VAT register through cdn_api session calls.
' JK_XLDodajDoRejestruVAT logs in and then handles each row in turn. It finds or creates the
' counterparty by NIP, creates a document header and adds one line per net/VAT pair. It then
' closes the document, or deletes it when a step fails, and logs out at the end. The steps pass
' data through module state (Sesja_XL, Wynik_XL, IDDokumentu, Kontrahent_Akronim, _Czy_Korekta),
' so each row must go through counterparty, header and lines in that order.
Imports cdn_api
Imports cdn_api.cdn_api
Imports JK_Bibliotekax_4

Module JK_CDNXL
    ''' <summary>
    ''' Session handle, cleared just before XLLogin and filled by it. It is passed to the document,
    ''' counterparty and logout calls.
    ''' </summary>
    Public Sesja_XL As Long
    ''' <summary>
    ''' Last API return code, where 0 means success. Each call overwrites it. The main loop reads it
    ''' after the header step instead of using that function's return value.
    ''' </summary>
    Public Wynik_XL As Long
    ''' <summary>
    ''' Handle of the document created by XLNowyDokument. The line, close and delete steps for the
    ''' same row use it, so it belongs to the current row until the next header is created.
    ''' </summary>
    Public IDDokumentu As Long
    Public GidNumer_XL As Integer = 0
    Public GidFirma_XL As Integer = 0
    ''' <summary>
    ''' Matches the _20202 info structures used throughout. Each of them gets this value in .Wersja.
    ''' </summary>
    Public Wersja_API_XL As Integer = 20202
    Public ElemInfo As New XLDokumentElemInfo_20202
    Public _DataTable As New DataTable
    Public FileName As String = ""
    ''' <summary>
    ''' Set by JK_XLOddajKontrahenta or JK_XLDodajKontrahenta and read by the header builder, so the
    ''' counterparty must be resolved before the header of the same row.
    ''' </summary>
    Dim Kontrahent_Akronim As String = ""
    Dim Kontrahent_Nazwa1 As String = ""
    ''' <summary>
    ''' One ArrayList per invoice. Entry 0 is the NIP, 1 the name, 4 the address, 5 the external
    ''' document number, 6 the document date and 7 the sale and VAT date. From entry 8 on come
    ''' alternating net and VAT entries whose (0) is the amount and, for net entries, (1) the goods
    ''' name.
    ''' </summary>
    Public tbl_Faktury As New ArrayList
    Public liczba_faktur As Integer = 0

    ''' <summary>
    ''' When True, counterparties found by NIP get their credit limits rewritten in
    ''' JK_XLOddajKontrahenta.
    ''' </summary>
    Public UstawiajLimit As Boolean = False
    ''' <summary>
    ''' Set per row by JK_XLDodajDokumentRejestruVAT and read by dodaj_Poz to fill the correction
    ''' fields of items.
    ''' </summary>
    Public _Czy_Korekta As Boolean = False

    ''' <summary>
    ''' Returns 0 whenever it returns, so the result of each row shows only in the status messages.
    ''' When login fails, no row is processed and no logout is attempted.
    ''' </summary>
    Public Function JK_XLDodajDoRejestruVAT() As Integer
        If LogowanieAutomatyczne_XL() Then
            Try
                For Each TraNag_row As ArrayList In tbl_Faktury
                    Dim _Nie_Dodawaj As Boolean = False
                    ' With the skip option on, a row is left out when its NIP is empty or BRAK
                    ' after spaces and hyphens are removed. For example ' - ' and 'brak' are both
                    ' skipped, since the comparison uppercases the text.
                    If Form1.CheckBox_PomijajBezNIPu.Checked = True And (TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim = "" Or TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim.ToUpper = "BRAK") Then
                        _Nie_Dodawaj = True
                    End If
                    If _Nie_Dodawaj = False Then
                        Form_Status_Dodaj_Opis("#NRozpoczynam dodawanie nowego dokumentu (" + (TraNag_row(5) & "") + ")...", False)
                        Dim _GIDNumer As Integer = JK_XLOddajKontrahenta(TraNag_row)
                        ' -1 comes from a counterparty that could not be created. Every other value is
                        ' treated as a usable GIDNumer.
                        If Not _GIDNumer = -1 Then 'brak kontrahenta lub błąd zakładania
                            Form_Status_Dodaj_Opis("Wybrany kontrahent: " + Kontrahent_Akronim, False)
                            ' Wynik2 only feeds the error message. The branch is chosen by
                            ' Wynik_XL, which the header call leaves at the raw API code.
                            Dim Wynik2 As Integer = JK_XLDodajDokumentRejestruVAT(TraNag_row)
                            If Wynik_XL = 0 Then
                                ' A document whose VAT line or item fails is deleted, not closed.
                                If JK_XLDodajPozycjeDokumentRejestruVAT(IDDokumentu, TraNag_row) Then
                                    If Not JK_XLZamknijDokumentRejestruVAT() Then
                                        JK_XLKasujDokumentRejestruVAT(IDDokumentu)
                                    End If
                                Else
                                    JK_XLKasujDokumentRejestruVAT(IDDokumentu)
                                End If
                            Else
                                ' Wynik2 holds the negated API code, so multiplying by -1 prints
                                ' the original code again. An API code of 5 gives Wynik2 = -5 and
                                ' the message shows 5.
                                Form_Status_Dodaj_Opis("#CBłąd: " & (Wynik2 * -1), False)
                                JK_XLKasujDokumentRejestruVAT(IDDokumentu)
                            End If
                        End If
                    End If
                Next
            Finally
                ' Logout runs only when login succeeded, after all rows, also when a row throws.
                Wyloguj_XL()
            End Try
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Builds and creates the document header in the register named by the registry setting, using
    ''' the counterparty acronym resolved earlier. Returns the new GIDNumer on success.
    ''' </summary>
    Public Function JK_XLDodajDokumentRejestruVAT(ByVal pom_tab_TraNag_row As ArrayList) As Integer
        Form_Status_Dodaj_Opis("...dodaję dokument do rejestru VAT...", False)
        Dim _XLNowyDokumentInfo As New XLDokumentNagInfo_20202
        With _XLNowyDokumentInfo
            .Wersja = Wersja_API_XL
            .Tryb = 2 ' Generowanie intuicyjne
            .GIDFirma = GidFirma_XL
            .Rejestr = Rejestr_Odczytaj("Rejestr VAT", False).Trim.ToUpper
            Dim _JestPlusemDokument As Boolean = True

            ' Reset for each row, then set True if any amount from entry 8 to the last entry is
            ' negative. The separate checks and the loop together cover every index from 8 up to
            ' Count-1. Before CDbl, '.' is turned into ',', so parsing expects a comma decimal
            ' separator.
            _Czy_Korekta = False
            If pom_tab_TraNag_row.Count >= 9 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(8)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 10 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(9)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 11 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(10)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 12 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(11)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 13 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(12)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 14 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(13)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 15 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(14)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 16 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(15)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 17 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(16)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            If pom_tab_TraNag_row.Count >= 18 Then
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(17)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            End If
            For i As Integer = 18 To pom_tab_TraNag_row.Count - 1
                _Czy_Korekta = IIf(CDbl(pom_tab_TraNag_row(i)(0).ToString.Replace(".", ",")) < 0, True, _Czy_Korekta)
            Next

            ' _JestPlusemDokument stays True, so this gives 2033 for a normal row and 2041 for a
            ' correction. 1521 and 1529 are not reached.
            .Typ = IIf(_Czy_Korekta = False, IIf(_JestPlusemDokument = True, 2033, 1521), IIf(_JestPlusemDokument = True, 2041, 1529)) 'ZF=2041; ZS=2033; 

            ' For a correction the returned-document type equals the header type 2041 and Korekta
            ' is 1. Otherwise both are 0.
            .ZwrTyp = IIf(_Czy_Korekta = True, IIf(_JestPlusemDokument = True, 2041, 1529), 0) 'ZF=2041; XZS=160544 'FS=XZW; 
            .Korekta = IIf(_Czy_Korekta = True, 1, 0)

            .Avista = 1 'JAK TO USTAWISZ, TO W FK DODAJE SIĘ OD RAZU ROZRACHUNEK ZAPŁACONY

            .Akronim = Kontrahent_Akronim
            ' Dates are turned into the API day number by JK_Data2XL. Entry 7 feeds both the sale
            ' and VAT dates, and its year and month choose the VAT period.
            .Data = JK_Data2XL(pom_tab_TraNag_row(6))
            .DataSpr = JK_Data2XL(pom_tab_TraNag_row(7))
            .DataVat = JK_Data2XL(pom_tab_TraNag_row(7))

            .RokVAT = Year(pom_tab_TraNag_row(7))
            .MiesiacVAT = Month(pom_tab_TraNag_row(7))

            .Rozliczac = 1

            .Struktura = 0
            .NB = "N"
            ' Appending an empty string turns Nothing into empty text before it is stored.
            .DokumentObcy = pom_tab_TraNag_row(5) & ""
            .Forma = Rejestr_Odczytaj("Forma płatności <20 - przelew / 10 - gotówka>", False)
            .Opis = "Dokument pochodzący z pliku: " + FileName

        End With
        ' IDDokumentu is passed here and is the handle that the later line, close and delete calls
        ' use.
        Wynik_XL = XLNowyDokument(Sesja_XL, IDDokumentu, _XLNowyDokumentInfo)
        If Not Wynik_XL = 0 Then
            Form_Status_Dodaj_Opis("#C...błąd dodawania dokumentu do rejestru VAT!", False)
            ' The API code is returned negated. The caller tells success by Wynik_XL = 0.
            Return Wynik_XL * -1
        End If
        Form_Status_Dodaj_Opis("...dodano dokument do rejestru VAT.", False)
        Return _XLNowyDokumentInfo.GIDNumer
    End Function
    ''' <summary>
    ''' Confirms the document IDDokumentu with Tryb 1. Known error codes get a readable message. Any
    ''' other nonzero code returns False without a message, and the caller then deletes the
    ''' document.
    ''' </summary>
    Public Function JK_XLZamknijDokumentRejestruVAT() As Boolean
        Form_Status_Dodaj_Opis("...zamykanie dokument VAT...", False)
        Dim XLZamkniecieDokumentuInfo As New XLZamkniecieDokumentuInfo_20202
        With XLZamkniecieDokumentuInfo
            .Wersja = Wersja_API_XL
            .Tryb = 1
            .GidFirma = GidFirma_XL
        End With
        Wynik_XL = XLZamknijDokument(IDDokumentu, XLZamkniecieDokumentuInfo)
        If Not Wynik_XL = 0 Then
            Select Case Wynik_XL
                Case -1 : Form_Status_Dodaj_Opis("#CBłąd: API nie zostało aktywowane bądź błąd wersji", False)
                Case 3 : Form_Status_Dodaj_Opis("#CBłąd: Nie znaleziono nagłówka dokumentu", False)
                Case 4 : Form_Status_Dodaj_Opis("#CBłąd: Dokument nie jest w buforze", False)
                Case 7 : Form_Status_Dodaj_Opis("#CBłąd: Nie udało się zmodyfikować płatności", False)
                Case 16 : Form_Status_Dodaj_Opis("#CBłąd: Dokument nie posiada kontrahenta", False)
                Case 106 : Form_Status_Dodaj_Opis("#CBłąd: Wystąpił DeadLock (błąd DeadLock zgłaszany jest przez serwer bazy danych, gdy nie może zrealizować zleconego zadania, obsługa tego typu błędu polega najczęściej na ponownym wywołaniu procedury)", False)
                Case 114 : Form_Status_Dodaj_Opis("#CBłąd: Nie można zatwierdzić dokumentu bez elementów", False)
                Case 115 : Form_Status_Dodaj_Opis("#CBłąd: Niepełne dane kontrahenta", False)
                Case 116 : Form_Status_Dodaj_Opis("#CBłąd: Przekroczono limit kredytu dla kontrahenta", False)
                Case 167 : Form_Status_Dodaj_Opis("#CBłąd: Brak praw do zatwierdzania dokumentu", False)
                Case 3000 : Form_Status_Dodaj_Opis("#CBłąd: Anulowanie dokumentu z podanymi datami jest niemożliwe, gdyż należą one do  zamkniętego okresu operacji handlowych.", False)

            End Select
            Return False
        End If
        Form_Status_Dodaj_Opis("#ZZapisano dokument.", False)
        Return True
    End Function
    ''' <summary>
    ''' Deletes the document by closing it with Tryb -1. GIDNumer is passed both as the handle and
    ''' inside the info. Failures are only reported, so the loop goes on with the next row.
    ''' </summary>
    Public Sub JK_XLKasujDokumentRejestruVAT(ByVal GIDNumer As Integer)
        Form_Status_Dodaj_Opis("...kasowanie dokumentu VAT...", False)
        Dim XLZamkniecieDokumentuInfo As New XLZamkniecieDokumentuInfo_20202
        With XLZamkniecieDokumentuInfo
            .Wersja = Wersja_API_XL
            .Tryb = -1
            .GidFirma = GidFirma_XL
            .GidNumer = GIDNumer
        End With
        Wynik_XL = XLZamknijDokument(GIDNumer, XLZamkniecieDokumentuInfo)
        If Not Wynik_XL = 0 Then
            Form_Status_Dodaj_Opis("#C...błąd kasowania dokumenty VAT: " & Wynik_XL, False)
        Else
            Form_Status_Dodaj_Opis("Skasowano błędny dokument.", False)
        End If
    End Sub
    ''' <summary>
    ''' Closes with Tryb 1 and GidNumer set in the info. The result goes only to the status window;
    ''' nothing is returned.
    ''' </summary>
    Public Sub JK_XLZamknijDokumentRejestruVAT(ByVal GIDNumer As Integer)
        Form_Status_Dodaj_Opis("...zamykam dokument VAT...", False)
        Dim XLZamkniecieDokumentuInfo As New XLZamkniecieDokumentuInfo_20202
        With XLZamkniecieDokumentuInfo
            .Wersja = Wersja_API_XL
            .Tryb = 1
            .GidFirma = GidFirma_XL
            .GidNumer = GIDNumer
        End With
        Wynik_XL = XLZamknijDokument(Sesja_XL, XLZamkniecieDokumentuInfo)
        If Not Wynik_XL = 0 Then
            Form_Status_Dodaj_Opis("#C...błąd zamykania dokumenty VAT: " & Wynik_XL, False)
        Else
            Form_Status_Dodaj_Opis("Skasowano błędny dokument VAT.", False)
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when every attempted line succeeded. And, unlike AndAlso, still calls
    ''' dodaj_Poz after a failure, so the remaining pairs are sent before the caller deletes the
    ''' document. Pairs start at 8, 10 and so on up to 20, so at most seven lines are added and
    ''' entries past 21 are not used here.
    ''' </summary>
    Public Function JK_XLDodajPozycjeDokumentRejestruVAT(ByVal GIDNumer As Integer, ByVal pom_tab_TraNag_row As ArrayList) As Boolean
        Form_Status_Dodaj_Opis("...dodaję pozycję dokumentu VAT...", False)
        Dim Wynik As Boolean = True

        ' Entries 8 and 9 are always read, so each row needs at least 10 entries. Each later
        ' net/VAT pair is read only when the row is long enough to hold its net entry. A line
        ' that fails makes the result False, and the caller then deletes the document.
        If Not pom_tab_TraNag_row(8)(0).ToString.Replace(".", ",") = 0 Then
            ' Only the first pair is tested here for a zero net amount; comparing the text with 0
            ' converts it to a number. Later pairs rely on dodaj_Poz skipping zero amounts. The
            ' text amounts become Double through the parameter types.
            Wynik = Wynik And dodaj_Poz(GIDNumer, pom_tab_TraNag_row(8)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(9)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(8)(1).ToString, pom_tab_TraNag_row(7))
        End If
        If pom_tab_TraNag_row.Count > 10 Then
            Wynik = Wynik And dodaj_Poz(GIDNumer, pom_tab_TraNag_row(10)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(11)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(10)(1).ToString, pom_tab_TraNag_row(7))
        End If
        If pom_tab_TraNag_row.Count > 12 Then
            Wynik = Wynik And dodaj_Poz(GIDNumer, pom_tab_TraNag_row(12)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(13)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(12)(1).ToString, pom_tab_TraNag_row(7))
        End If

        If pom_tab_TraNag_row.Count > 14 Then
            Wynik = Wynik And dodaj_Poz(GIDNumer, pom_tab_TraNag_row(14)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(15)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(14)(1).ToString, pom_tab_TraNag_row(7))
        End If

        If pom_tab_TraNag_row.Count > 16 Then
            Wynik = Wynik And dodaj_Poz(GIDNumer, pom_tab_TraNag_row(16)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(17)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(16)(1).ToString, pom_tab_TraNag_row(7))
        End If
        If pom_tab_TraNag_row.Count > 18 Then
            Wynik = Wynik And dodaj_Poz(GIDNumer, pom_tab_TraNag_row(18)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(19)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(18)(1).ToString, pom_tab_TraNag_row(7))
        End If
        If pom_tab_TraNag_row.Count > 20 Then
            Wynik = Wynik And dodaj_Poz(GIDNumer, pom_tab_TraNag_row(20)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(21)(0).ToString.Replace(".", ","), pom_tab_TraNag_row(20)(1).ToString, pom_tab_TraNag_row(7))
        End If

        Return Wynik
    End Function
    ''' <summary>
    ''' Adds one net/VAT pair. A zero net adds nothing and counts as success. An empty goods name
    ''' adds a VAT register line; otherwise a one-piece document item is added, priced at the
    ''' absolute net. _Czy_Korekta must already be set for this row by the header step.
    ''' </summary>
    Private Function dodaj_Poz(ByVal GIDNumer As Integer, ByVal _Netto As Double, ByVal _Vat As Double, _Towar As String, _Data As Date) As Boolean
        If Not _Netto = 0 Then
            If _Towar.Trim = "" Then
                    Dim XLVatInfo As New XLVatInfo_20202
                    With XLVatInfo
                        .Wersja = Wersja_API_XL
                        If Not _Vat = 0 Then
                            ' The rate is VAT as a percent of net, rounded to a whole number and
                            ' then multiplied by 100. Net 100 and VAT 23 give 2300. Net 200 and
                            ' VAT 11 give 5.5, rounded away from zero to 6, so 600. Signs cancel,
                            ' so -100 and -23 also give 2300.
                            .StawkaPod = 100 * System.Math.Round((_Vat * 100 / _Netto), 0, System.MidpointRounding.AwayFromZero)
                            .FlagaVat = 1
                        Else
                            .StawkaPod = 0
                            .FlagaVat = 1
                        End If
                        .Rozliczac = 1
                        ' The declaration period comes from the date passed in, which is entry 7
                        ' of the row. Net and VAT are stored with their signs, unlike the item
                        ' branch below.
                        .DeklMiesiac = Month(_Data)
                        .DeklRok = Year(_Data)
                        .FlagaNB = "N"
                        .Wartosc = _Netto
                        .WartoscVat = _Vat
                    End With
                    Wynik_XL = XLDodajVAT(GIDNumer, XLVatInfo)
                    If Not Wynik_XL = 0 Then
                        Form_Status_Dodaj_Opis("#C...błąd dodawania pozycji VAT : " & Wynik_XL, False)
                        Return False
                    End If
            Else
                    Dim XLDokumentElemInfo As New XLDokumentElemInfo_20202
                    With XLDokumentElemInfo
                        .Wersja = Wersja_API_XL
                        .TowarNazwa = _Towar
                        ' For a correction the item gets TypKorekty 1, quantity before 0 and the
                        ' same absolute price before. Ilosc and Cena below are set as for a normal
                        ' item, so the negative sign of the net goes into no price field.
                        If _Czy_Korekta Then
                            .TypKorekty = 1
                            .IloscPrzed = 0
                            .CenaPrzed = Math.Abs(_Netto)
                        End If
                        .Ilosc = 1
                        .Cena = Math.Abs(_Netto)
                        If Not _Vat = 0 Then
                            .StawkaPod = 100 * System.Math.Round((_Vat * 100 / _Netto), 0, System.MidpointRounding.AwayFromZero)
                            .FlagaVAT = 1
                        Else
                            .StawkaPod = 0
                            .FlagaVAT = 1
                        End If
                        ' Unit 'szt.' with a 1:1 conversion, matching the fixed quantity of 1.
                        .JmZ = "szt."
                        .TypJm = 1
                        .PrzeliczL = 1
                        .PrzeliczM = 1
                    End With
                    Wynik_XL = XLDodajPozycje(GIDNumer, XLDokumentElemInfo)
                    If Not Wynik_XL = 0 Then
                        Form_Status_Dodaj_Opis("#C...błąd dodawania pozycji VAT : " & Wynik_XL, False)
                        Return False
                    End If
                End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads the connection settings from the registry and opens a batch-mode session into
    ''' Sesja_XL. Returns False on an API error or any exception; the exception message also shows
    ''' Wynik_XL.
    ''' </summary>
    Public Function LogowanieAutomatyczne_XL() As Boolean
        LogowanieAutomatyczne_XL = False
        Form_Status_Dodaj_Opis("Rozpoczynam logowanie...", False)
        Try
            Dim _Uzytkownik As String = Rejestr_Odczytaj("Nakladka_Operator", False)
            Dim _Haslo As String = JK_Kr(Rejestr_Odczytaj("Nakladka_Haslo", False), False, "")
            ' IIf evaluates both branches, so the combo split and the registry read both run. With
            ' a license number above 0 the database is the text before the first ';' in the
            ' company combo. Otherwise it is the registry value with 'ERPXL_' removed.
            Dim _Serwer_Baza As String = IIf(_Licencja_WersjaNr > 0, Form1.ComboBox_Importuj_Do_Firmy.Text.Split(";")(0), Replace(Rejestr_Odczytaj("Serwer_Baza", False), "ERPXL_", ""))


           ' Before login, both the process working directory and My.Computer's current directory
           ' are set to the configured program path.
           System.Environment.CurrentDirectory = Rejestr_Odczytaj("Ścieżka do XL-a", False).Trim
            My.Computer.FileSystem.CurrentDirectory = Rejestr_Odczytaj("Ścieżka do XL-a", False).Trim
            ' Cleared before each login, so a value seen afterwards can only come from this
            ' attempt.
            Sesja_XL = 0
            Wynik_XL = 0
            Dim XLLoginInfo As New XLLoginInfo_20202
            With XLLoginInfo
                .Wersja = Wersja_API_XL
                .ProgramID = My.Application.Info.AssemblyName
                .Baza = _Serwer_Baza
                .OpeIdent = Rejestr_Odczytaj("Operator", False)
                .OpeHaslo = Rejestr_Odczytaj("Hasło", False)
                .TrybWsadowy = 1
            End With
            Wynik_XL = XLLogin(XLLoginInfo, Sesja_XL)
            If Not Wynik_XL = 0 Then
                Form_Status_Dodaj_Opis("#CBłąd logowania: " & Wynik_XL, False)
                Return False
            End If
            Form_Status_Dodaj_Opis("Logowanie do poprawne.", False)
            Return True
        Catch ex2 As Exception
            Form_Status_Dodaj_Opis("#CBłąd logowania! " & vbCrLf & Wynik_XL & vbCrLf & ex2.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ends the session in Sesja_XL and returns the API code, 0 on success. The import loop calls
    ''' it from its Finally block.
    ''' </summary>
    Public Function Wyloguj_XL() As Integer
        Wynik_XL = XLLogout(Sesja_XL)
        If (Not Wynik_XL = 0) Then
            Form_Status_Dodaj_Opis("#CBłąd wylogowywania: " & Wynik_XL, False)
        Else
            Form_Status_Dodaj_Opis("Wylogowywano poprawnie.", False)
        End If
        Return Wynik_XL
    End Function
    ''' <summary>
    ''' Counts days from 1800-12-28. It rebuilds the first of the month by adding years and months
    ''' to 2000-01-01, takes the day difference, then adds the day minus 1. For 1801-01-01 the
    ''' rebuilt date is 1801-01-01, 4 days after the base, plus 1 - 1, giving 4; 1800-12-28 gives 0.
    ''' Any time part is dropped.
    ''' </summary>
    Public Function JK_Data2XL(ByVal _Data As Date) As Integer
        Return DateDiff(DateInterval.Day, CDate("1800-12-28"), DateAdd(DateInterval.Month, Month(_Data) - 1, DateAdd(DateInterval.Year, Year(_Data) - 2000, CDate("2000-01-01")))) + _Data.Day - 1
    End Function
    ''' <summary>
    ''' Finds the counterparty card by NIP in CDN.KntKarty, or creates one when none is found.
    ''' Returns the card's GIDNumer or the result of JK_XLDodajKontrahenta. Also sets
    ''' Kontrahent_Akronim and Kontrahent_Nazwa1 for the header step.
    ''' </summary>
    Public Function JK_XLOddajKontrahenta(ByVal pom_tab_TraNag_row As ArrayList) As Integer
        Form_Status_Dodaj_Opis("...odszukuję kontrahenta (" + pom_tab_TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim() + ")...", False)
        Dim _Kontrahent_NIP As String = pom_tab_TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim()
        ' If the first two characters of the NIP are not numeric, they are dropped. For example
        ' 'AB1234567890' becomes '1234567890'. BRAK, in any case, is kept as it is, and an empty
        ' NIP stays empty.
        If Not IsNumeric(Mid(_Kontrahent_NIP, 1, 2)) And Not _Kontrahent_NIP.ToUpper.Trim = "BRAK" Then
            _Kontrahent_NIP = Mid(_Kontrahent_NIP, 3)
        End If
        If IsNothing(_Kontrahent_NIP) Then _Kontrahent_NIP = ""
        ' An empty or BRAK NIP selects the card with acronym '!INCYDENTALNY', with no company
        ' filter. Otherwise both the company and the exact NIP must match, with single quotes
        ' doubled. When several cards match, only the first row is used.
        Dim tbl As DataTable = Tabela_Select("Knt_Akronim, Knt_Nazwa1, Knt_GIDNumer, Knt_GIDTyp, Knt_LimitTerminowy, Knt_MaxLimitWart, Knt_MaxDniPoTerminie", "CDN.KntKarty", IIf(_Kontrahent_NIP.ToUpper.Trim = "BRAK" Or _Kontrahent_NIP.ToUpper.Trim = "", " rtrim(Knt_Akronim) = '!INCYDENTALNY'", "Knt_GIDFirma = " & GidFirma_XL & " and Knt_Nip='" + _Kontrahent_NIP.Replace("'", "''") + "'"), "", False, 0)
        If tbl.Rows.Count > 0 Then
            Form_Status_Dodaj_Opis("...kontrahent znaleziony.", False)
            Kontrahent_Akronim = tbl.Rows(0)("Knt_Akronim")
            Kontrahent_Nazwa1 = tbl.Rows(0)("Knt_Nazwa1")
            Form_Status_Dodaj_Opis("Kontrahent: [" + Kontrahent_Akronim + "] " + Kontrahent_Nazwa1, False)
            If Not Kontrahent_Akronim = "!INCYDENTALNY" Then
                Dim XLModyfikacjaKntSQLInfo As New XLModyfikacjaKntSQLInfo_20202
                XLModyfikacjaKntSQLInfo.Wersja = Wersja_API_XL
                XLModyfikacjaKntSQLInfo.GIDFirma = GidFirma_XL
                XLModyfikacjaKntSQLInfo.GIDNumer = tbl.Rows(0)("Knt_GIDNumer")
                XLModyfikacjaKntSQLInfo.GIDTyp = tbl.Rows(0)("Knt_GIDTyp")
                ' When enabled, an existing card gets the same three limit values that new cards
                ' get in JK_XLDodajKontrahenta, unless the card already holds all three. Each field
                ' is set only if the previous change succeeded.
                If UstawiajLimit Then
                    ' Rewrites the limits only when at least one value differs from 0, 999999999
                    ' or 999. Null values count as 0.
                    If Not CDbl(JK_Null(tbl.Rows(0)("Knt_LimitTerminowy"), 0)) = 0 Or Not CDbl(JK_Null(tbl.Rows(0)("Knt_MaxLimitWart"), 0)) = 999999999 Or Not CDbl(JK_Null(tbl.Rows(0)("Knt_MaxDniPoTerminie"), 0)) = 999 Then
                        Form_Status_Dodaj_Opis("...otwieram kontrahenta...", False)
                        Dim _Wynik_Otwarcia As Integer = XLOtworzKontrahentaSQL(Sesja_XL, XLModyfikacjaKntSQLInfo)
                        If _Wynik_Otwarcia = 0 Then
                            Form_Status_Dodaj_Opis("...ustawiam LimitTerminowy...", False)
                            XLModyfikacjaKntSQLInfo.NazwaPola = "LimitTerminowy"
                            XLModyfikacjaKntSQLInfo.Wartosc = 0
                            Dim _Wynik_Zmiany As Integer = XLZmienPoleKntSQL(Sesja_XL, XLModyfikacjaKntSQLInfo)
                            If _Wynik_Zmiany = 0 Then
                                Form_Status_Dodaj_Opis("...ustawiam MaxLimitWart...", False)
                                XLModyfikacjaKntSQLInfo.NazwaPola = "MaxLimitWart"
                                XLModyfikacjaKntSQLInfo.Wartosc = "999999999"
                                _Wynik_Zmiany = XLZmienPoleKntSQL(Sesja_XL, XLModyfikacjaKntSQLInfo)
                                If _Wynik_Zmiany = 0 Then
                                    Form_Status_Dodaj_Opis("...ustawiam MaxDniPoTerminie...", False)
                                    XLModyfikacjaKntSQLInfo.NazwaPola = "MaxDniPoTerminie"
                                    XLModyfikacjaKntSQLInfo.Wartosc = 999
                                    _Wynik_Zmiany = XLZmienPoleKntSQL(Sesja_XL, XLModyfikacjaKntSQLInfo)
                                    If _Wynik_Zmiany = 0 Then
                                        oo()
                                    Else
                                        oo()
                                        Form_Status_Dodaj_Opis("#C...błąd ustawienia limitu terminowego(3)", False)
                                    End If
                                Else
                                    oo()
                                    Form_Status_Dodaj_Opis("#C...błąd ustawienia limitu terminowego(2)", False)
                                End If
                            Else
                                oo()
                                Form_Status_Dodaj_Opis("#C...błąd ustawienia limitu terminowego(1)", False)
                            End If
                            ' The card opened above is closed after the field changes whether they
                            ' succeeded or not. The result of the close is not checked.
                            Form_Status_Dodaj_Opis("...zamykam kontrahenta...", False)
                            _Wynik_Zmiany = XLZamknijKontrahentaSQL(Sesja_XL, XLModyfikacjaKntSQLInfo)
                            oo()
                        Else
                            Form_Status_Dodaj_Opis("#C...błąd otwarcia kontrahenta do edycji: " & _Wynik_Otwarcia, False)
                        End If
                    End If
                End If
            End If
            Return tbl.Rows(0)("Knt_GIDNumer")
        Else
            Return JK_XLDodajKontrahenta(pom_tab_TraNag_row)
        End If
    End Function
    ''' <summary>
    ''' Creates a card in Tryb 3 from the row's NIP, name and address. It gets the same three limit
    ''' values that JK_XLOddajKontrahenta writes to found cards.
    ''' </summary>
    Public Function JK_XLDodajKontrahenta(ByVal pom_tab_TraNag_row As ArrayList) As Integer
        Form_Status_Dodaj_Opis("...zakładam nowego kontrahenta...", False)
        Try
            Dim _ID_Kontrahenta As Integer = 0
            Dim XLKontrahentInfo As New XLKontrahentInfo_20202
            With XLKontrahentInfo
                .Wersja = Wersja_API_XL
                .Tryb = 3
                .GIDFirma = GidFirma_XL
                Dim _Kontrahent_NIP As String = pom_tab_TraNag_row(0).ToString.Replace(" ", "").Replace("-", "").Trim()
                If Not IsNumeric(Mid(_Kontrahent_NIP, 1, 2)) And Not _Kontrahent_NIP.ToUpper.Trim = "BRAK" Then
                    _Kontrahent_NIP = Mid(_Kontrahent_NIP, 3)
                End If
                ' BRAK creates an incidental card with an empty NIP. Otherwise the cleaned NIP
                ' also becomes the acronym.
                If _Kontrahent_NIP.ToUpper.Trim = "BRAK" Then
                    .NipE = ""
                    .Akronim = "!INCYDENTALNY"
                Else
                    .NipE = _Kontrahent_NIP.Trim
                    .Akronim = .NipE
                End If
                ' Set before the API call, so the header step sees this acronym once the card
                ' exists.
                Kontrahent_Akronim = .Akronim
                .LimitTerminowy = 0
                .MaxLimitWart = "999999999"
                .MaxDniPoTerminie = 999
                ' The name is cut into three 50-character parts: characters 1-50, 51-100 and
                ' 101-150. Anything beyond 150 characters is dropped.
                .Nazwa1 = Mid(pom_tab_TraNag_row(1) & "", 1, 50)
                Kontrahent_Nazwa1 = .Nazwa1
                .Nazwa2 = Mid(pom_tab_TraNag_row(1) & "", 51, 50)
                .Nazwa3 = Mid(pom_tab_TraNag_row(1) & "", 101, 50)
                If Not JK_Null(pom_tab_TraNag_row(4), "").ToString.Trim = "" Then
                    Try
                        ' The address is parsed as 'postcode city, street'. The first six
                        ' characters before the first comma become the postcode, the rest of that
                        ' part the city, and the part after the comma the street. '12-345 Town,
                        ' Main 1' gives '12-345', 'Town' and 'Main 1'.
                        .KodP = Mid(JK_Null(pom_tab_TraNag_row(4), "").ToString.Split(",")(0).Trim, 1, 6).Trim
                        .Miasto = JK_Null(pom_tab_TraNag_row(4), "").ToString.Split(",")(0).Trim.Replace(.KodP, "").Trim
                        If InStr(JK_Null(pom_tab_TraNag_row(4), "").ToString, ",") > 0 Then
                            .Ulica = JK_Null(pom_tab_TraNag_row(4), "").ToString.Split(",")(1).Trim
                        Else
                            .Ulica = ""
                        End If
                    Catch ex2 As Exception
                        ' If nothing comes before the comma, as in ', Main 1', the postcode is
                        ' empty and String.Replace throws on an empty search text. The whole
                        ' address then goes into the street field.
                        .Ulica = JK_Null(pom_tab_TraNag_row(4), "").ToString.Trim
                        Form_Status_Dodaj_Opis("#C    Błąd: Błędny adres: " & JK_Null(pom_tab_TraNag_row(4), ""), False)
                    End Try
                End If
            End With

            Dim Wynik As Integer = XLNowyKontrahent(Sesja_XL, _ID_Kontrahenta, XLKontrahentInfo)
            If Not Wynik = 0 Then Form_Status_Dodaj_Opis("#C...błąd zakładania kontrahenta! " & Wynik, False) : Return -1
            Form_Status_Dodaj_Opis("#PDodano kontrahenta: [" & XLKontrahentInfo.Akronim & "] " & XLKontrahentInfo.Nazwa1, False)
            ' _ID_Kontrahenta is filled by XLNowyKontrahent. -1 is returned when the API refuses the
            ' card or an exception is thrown.
            Return _ID_Kontrahenta
        Catch ex As Exception
            Form_Status_Dodaj_Opis("#C...błąd zakładania kontrahenta! " + ex.Message, False)
            Return -1
        End Try
    End Function
End Module
