' The program's jobs, driven through its own windows, then the rules the jobs rest on.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test calls Start, which builds a fresh data file from the seed script, rewrites the
''' settings and reopens Form1. Module-level state such as the licence number, Plik and Komunikaty
''' is shared, which is why the assembly attribute turns off parallel runs.
''' </summary>
Public Class Testy_Programu
    Private ReadOnly Przyklad As String = Path.Combine(Korzen, "examples", "JPK_VAT_przyklad.xml")

    <Fact>
    Public Sub Start_znajduje_firme_i_zapisuje_jej_NIP_cyframi()
        Dim f As Form1 = Start()
        Assert.StartsWith("Import VAT XL [DEMO ver.", f.Text)
        ' The company's NIP is read back from the settings holding digits only, so Form1 has
        ' written it there on start.
        Assert.Equal("1234563218", JK_Rejestry.Rejestr_Odczytaj("NIP", False))
        Assert.Equal(449892, JK_CDNXL.GidFirma_XL)
        Assert.Equal(1, JK_CDNXL.GidNumer_XL)
        ' TSL_Baza names the database taken from the Serwer_Baza setting that Start writes.
        Assert.Contains("ERPXL_GarlaTo", f.TSL_Baza.Text)
        ' Without a licence the company list and the settings button stay closed.
        Assert.False(f.ComboBox_Importuj_Do_Firmy.Visible)
        ' The status strip holds one item here; with a licence number above zero, the test of
        ' Form2 clicks a second item.
        Assert.Equal(1, f.SS_Dolny.Items.Count)
        ' The buttons change colour under the mouse.
        Dim kolor As Drawing.Color = f.Button_Wczytaj.BackColor
        ' OnMouseEnter is protected on Control, so it is reached by reflection, and it runs
        ' through Na_Ekranie because the button lives on the UI thread.
        Na_Ekranie(Sub() GetType(Control).GetMethod("OnMouseEnter", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.Button_Wczytaj, {EventArgs.Empty}))
        Assert.NotEqual(kolor, f.Button_Wczytaj.BackColor)
        Na_Ekranie(Sub() GetType(Control).GetMethod("OnMouseLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.Button_Wczytaj, {EventArgs.Empty}))
        Assert.Equal(kolor, f.Button_Wczytaj.BackColor)

        ' The GID is reset by hand so the second start can show that an unknown company name
        ' leaves it at zero instead of keeping the old value.
        JK_CDNXL.GidFirma_XL = 0
        ' Extra name/value pairs are written after the connection settings, so this run looks up a
        ' company named "Nieznana".
        Start("Nazwa firmy", "Nieznana")
        Assert.Equal("", JK_Rejestry.Rejestr_Odczytaj("NIP", False))
        Assert.Equal(0, JK_CDNXL.GidFirma_XL)
    End Sub

    <Fact>
    Public Sub Wczytanie_pliku_JPK_VAT()
        Dim f As Form1 = Start()
        Wczytaj(f, Przyklad)
        Assert.Equal("Rozpocznij import, liczba faktur: 3", f.Button_Zapisz.Text)
        Assert.True(f.Button_Zapisz.Enabled)
        Assert.StartsWith("Wczytywanie faktur: ", f.JK_Progres.Label.Text)
        Dim w As ArrayList = JK_CDNXL.tbl_Faktury(0)
        ' A loaded row keeps its fields by position: 0 the NIP without its country prefix, 1 the
        ' name, 2 to 4 the postal code, city and rest of the address (empty here), 5 the document
        ' number, 6 and 7 the two dates.
        Assert.Equal(New Object() {"PL7251801126", "Nowak & Syn Sp. z o.o.", "", "", "90-001 Łódź, ul. Piotrkowska 10", "FV/1/11/2026", "2026-11-03", "2026-11-02"}, w.GetRange(0, 8).ToArray)
        ' Positions 8 and 9 each hold a two-element array, an amount as text and a tag, which
        ' stays empty when the file gives none.
        Assert.Equal(New Object() {"1000.00", ""}, w(8))
        Assert.Equal(New Object() {"230.00", ""}, w(9))
        w = JK_CDNXL.tbl_Faktury(1)
        Assert.Equal("2026-11-10", w(6))
        Assert.Equal(New Object() {"200.00", "ASORT_WLASNY"}, w(8))
        ' A file that declares the Windows-1250 code page keeps its Polish letters.
        Dim p As String = Path.Combine(XL, "cp1250.xml")
        File.WriteAllText(p, "<?xml version=""1.0"" encoding=""windows-1250""?><JPK><SprzedazWiersz typ=""G""><NrKontrahenta>1</NrKontrahenta>" &
                          "<NazwaKontrahenta>Zakład Łódź</NazwaKontrahenta></SprzedazWiersz></JPK>", Text.Encoding.GetEncoding(1250))
        Wczytaj(f, p)
        Assert.Equal("Zakład Łódź", JK_CDNXL.tbl_Faktury(0)(1))
    End Sub

    <Fact>
    Public Sub Wczytanie_pliku_z_bledem_lub_anulowane_nie_wlacza_importu()
        Dim f As Form1 = Start()
        ' The row ends in an unclosed element, so the XML cannot be parsed; the timer in Wspolne
        ' closes the message box and records its caption.
        Wczytaj_Wiersze(f, "", "<NrKontrahenta>5260001246</NrKontrahenta><Uwagi")
        Assert.Equal({"Błąd dekodowania danych w pliku!"}, Komunikaty)
        Assert.False(f.Button_Zapisz.Enabled)

        Wczytaj(f, Przyklad)
        ' Nothing makes the timer press Cancel in the open dialog, and cancelling drops the rows
        ' loaded from the example file.
        Wczytaj(f, Nothing)
        Assert.Empty(JK_CDNXL.tbl_Faktury)
        Assert.False(f.Button_Zapisz.Enabled)
        Assert.Equal("Rozpocznij import", f.Button_Zapisz.Text)
    End Sub

    <Fact>
    Public Sub Import_wpisuje_dokumenty_do_rejestru_VAT()
        Dim f As Form1 = Start()
        Wczytaj(f, Przyklad)
        Importuj(f)
        ' Zapytaj orders by rowid, so row indexes follow the order in which the import inserted
        ' the documents.
        Dim dok As DataTable = Zapytaj("Dok_Id, Dok_Typ, Dok_Akronim, Dok_DokumentObcy, Dok_Rejestr, Dok_Stan", "CDN.XLDokumenty")
        Assert.Equal(New Object() {1L, 2033L, "7251801126", "FV/1/11/2026", "SPR", 1L}, dok.Rows(0).ItemArray)
        Assert.Equal(New Object() {2L, 2033L, "7251801126", "FV/2/11/2026", "SPR", 1L}, dok.Rows(1).ItemArray)
        Assert.Equal(New Object() {3L, 2041L, "!INCYDENTALNY", "KOR/1/11/2026", "SPR", 1L}, dok.Rows(2).ItemArray)
        ' One card for the NIP written with a country prefix and with dashes, its address split.
        Dim knt As DataTable = Zapytaj("Knt_Nazwa1, Knt_KodP, Knt_Miasto, Knt_Ulica", "CDN.KntKarty", "Knt_Nip = '7251801126'")
        Assert.Equal(New Object() {"Nowak & Syn Sp. z o.o.", "90-001", "Łódź", "ul. Piotrkowska 10"}, knt.Rows.Cast(Of DataRow).Single.ItemArray)
        Dim el As DataTable = Zapytaj("Elem_DokId, Elem_Rodzaj, Elem_TowarNazwa, Elem_Wartosc, Elem_StawkaPod", "CDN.XLDokElem")
        Assert.Equal(New Object() {1L, "VAT", DBNull.Value, "1000", 2300L}, el.Rows(0).ItemArray)
        Assert.Equal(New Object() {2L, "TOWAR", "ASORT_WLASNY", "200", 800L}, el.Rows(1).ItemArray)
        Assert.Equal(New Object() {3L, "VAT", DBNull.Value, "-50", 2300L}, el.Rows(2).ItemArray)
        ' The status log shows that each document is saved before the next one is started.
        Assert.Contains("Zapisano dokument." & vbLf & "Rozpoczynam dodawanie nowego dokumentu (FV/2/11/2026)", Status)
        Assert.DoesNotContain("#", Status)
        ' The import ends with a logout message.
        Assert.EndsWith("Wylogowywano poprawnie." & vbLf, Status)
    End Sub

    <Fact>
    Public Sub Pomijanie_pozycji_bez_NIP_u()
        Dim f As Form1 = Start()
        ' The check box is set on the UI thread before the file is read, because rows are skipped
        ' while loading.
        Na_Ekranie(Sub() f.CheckBox_PomijajBezNIPu.Checked = True)
        Wczytaj_Wiersze(f, "", "<NrKontrahenta>-</NrKontrahenta><DowodSprzedazy>1</DowodSprzedazy><K_19>10</K_19><K_20>2.30</K_20>",
                        "<NrKontrahenta>5260001246</NrKontrahenta><DowodSprzedazy>2</DowodSprzedazy><K_19>10</K_19><K_20>2.30</K_20>",
                        "<NrKontrahenta>brak</NrKontrahenta><DowodSprzedazy>3</DowodSprzedazy><K_19>10</K_19><K_20>2.30</K_20>")
        Importuj(f)
        ' Both "-" and "brak" count as a missing NIP, so only the middle row becomes a document.
        Assert.Equal(New Object() {"2"}, Zapytaj("Dok_DokumentObcy", "CDN.XLDokumenty").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub Wybor_firmy_docelowej_przelacza_polaczenie()
        ' A licence number above zero shows the company list. The Finally block resets it because
        ' the field is module-level and later tests expect it to be zero.
        Module_JK_Licencja._Licencja_WersjaNr = 999
        Try
            Dim f As Form1 = Start()
            Assert.True(f.ComboBox_Importuj_Do_Firmy.Visible)
            ' Each item reads "company;database", and that database is what gets selected.
            Assert.Equal({"Druga;ERPXL_Druga", "GarlaTo;ERPXL_GarlaTo"}, f.ComboBox_Importuj_Do_Firmy.Items.Cast(Of String))
            Wczytaj(f, Przyklad)
            ' Choosing a company switches the connection and disables import, so the file must be
            ' read again before importing.
            Na_Ekranie(Sub() f.ComboBox_Importuj_Do_Firmy.SelectedIndex = 0)
            Assert.Equal("ERPXL_Druga", Module_JK_Tabele.Connection_Baza.Database)
            Assert.Contains("Baza: ERPXL_Druga", f.TSL_Baza.Text)
            Assert.False(f.Button_Zapisz.Enabled)
            Wczytaj(f, Przyklad)
            Importuj(f)
        Finally
            Module_JK_Licencja._Licencja_WersjaNr = 0
        End Try
        ' The login message is written with an empty slot.
        Assert.Contains("Logowanie do poprawne.", Status)
        Assert.Equal(3, Zapytaj("Dok_Id", "CDN.XLDokumenty").Rows.Count)
    End Sub

    <Fact>
    Public Sub Ustawienia_zapisane_w_Form2_czyta_nastepny_import()
        Dim wiersze As New List(Of String)
        ' The timer calls this action when Form2 is visible. It records every parameter row as
        ' "name=value", changes the VAT register and saves.
        Ustawienia = Sub(okno)
                         For Each r As DataGridViewRow In okno.DGV_Parametry.Rows
                             wiersze.Add(r.Cells(0).Value & "=" & r.Cells(1).Value)
                             If r.Cells(0).Value = "Rejestr VAT" Then r.Cells(1).Value = "SPRZ2"
                         Next
                         okno.Button_Zapisz.PerformClick()
                     End Sub
        ' With licence number 2 the settings item is present, and it is reached as the second
        ' status-strip item.
        Module_JK_Licencja._Licencja_WersjaNr = 2
        Dim f As Form1
        Try
            f = Start()
            Na_Ekranie(Sub() f.SS_Dolny.Items(1).PerformClick())
        Finally
            Module_JK_Licencja._Licencja_WersjaNr = 0
        End Try
        ' The dialog lists exactly the rows of DGV_Par_Dodatkowe, and "SPR" is the default value
        ' of the VAT register.
        Assert.Equal(JK_Module1.DGV_Par_Dodatkowe.Count, wiersze.Count)
        Assert.Contains("Rejestr VAT=SPR", wiersze)
        Wczytaj(f, Przyklad)
        Importuj(f)
        ' The value saved in Form2 is read back by the next import, not only when the program
        ' starts.
        Assert.Equal("SPRZ2", Zapytaj("Dok_Rejestr", "CDN.XLDokumenty").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' With type -1 the address stays whole; with 0 a "00-000 City" part is found before or after
    ''' the rest; with 1 the parts are split on "^" or a comma. An address that cannot be parsed
    ''' ("brak") puts BRAK in the code and the city.
    ''' </summary>
    <Theory>
    <InlineData("-1", "ul. Prosta 1, 00-950 Warszawa", "", "", "ul. Prosta 1, 00-950 Warszawa")>
    <InlineData("0", "00-950 Warszawa ul. Prosta 1", "00-950", "Warszawa", "ul. Prosta 1")>
    <InlineData("0", "ul. Prosta 1, 00-950 Warszawa", "00-950", "Warszawa", "ul. Prosta 1")>
    <InlineData("1", "ul. Prosta 1^00-950^Warszawa", "00-950", "Warszawa", "ul. Prosta 1")>
    <InlineData("1", "ul. Prosta 1^Warszawa", "", "", "Warszawa")>
    <InlineData("1", "Warszawa, ul. Prosta 1", "", "Warszawa", "ul. Prosta 1")>
    <InlineData("0", "brak", "BRAK", "BRAK", "brak")>
    Public Sub Adres_wedlug_typu_kodowania(ByVal typ As String, ByVal adres As String, ByVal kod As String, ByVal miasto As String, ByVal reszta As String)
        Dim f As Form1 = Start("Typ kodowania adresu", typ)
        Wczytaj_Wiersze(f, "", "<NrKontrahenta>5260001246</NrKontrahenta><AdresKontrahenta>" & adres & "</AdresKontrahenta>")
        Assert.Equal(New Object() {kod, miasto, reszta}, JK_CDNXL.tbl_Faktury(0).GetRange(2, 3).ToArray)
    End Sub

    <Fact>
    Public Sub Plik_bez_prefiksu_z_K_21_i_znacznikiem_avista()
        Dim f As Form1 = Start()
        ' The address arrives inside a nested element, and both dates are written as yyyyMMdd.
        Wczytaj_Wiersze(f, "", "<NrKontrahenta>5260001246</NrKontrahenta><AdresKontrahenta><P_3B>00-950 Warszawa</P_3B></AdresKontrahenta>" &
                        "<DataWystawienia>20261105</DataWystawienia><DataSprzedazy>20261105</DataSprzedazy>" &
                        "<K_21 avista=""ASORT_HANDLOWY"">300.50</K_21><K_19>10.00</K_19><K_20>2.30</K_20>")
        Dim w As ArrayList = JK_CDNXL.tbl_Faktury(0)
        Assert.Equal("00-950 Warszawa", w(4))
        ' The avista attribute of K_21 becomes the tag of position 8. Position 9 then carries 0
        ' with the same tag, so the VAT pair keeps it.
        Assert.Equal(New Object() {"300.50", "ASORT_HANDLOWY"}, w(8))
        Assert.Equal(New Object() {0, "ASORT_HANDLOWY"}, w(9))
        Importuj(f)
        Dim el As DataTable = Zapytaj("Elem_Rodzaj, Elem_TowarNazwa, Elem_Cena, Elem_StawkaPod", "CDN.XLDokElem")
        ' K_21 gives a goods element priced 300.5 with rate 0, followed by a separate VAT element.
        Assert.Equal(New Object() {"TOWAR", "ASORT_HANDLOWY", "300.5", 0L}, el.Rows(0).ItemArray)
        Assert.Equal(New Object() {"VAT", DBNull.Value, DBNull.Value, 2300L}, el.Rows(1).ItemArray)
        ' The seed already holds a card with this NIP, so the document uses that card's acronym.
        Assert.Equal("KOWALSKI", Zapytaj("Dok_Akronim", "CDN.XLDokumenty").Rows(0)(0))
        ' The found card gets the limits of a new card.
        Assert.Equal(New Object() {0L, "999999999", 999L}, Zapytaj("Knt_LimitTerminowy, Knt_MaxLimitWart, Knt_MaxDniPoTerminie", "CDN.KntKarty", "Knt_Akronim = 'KOWALSKI'").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub Karta_kontrahenta_z_wiersza()
        Dim f As Form1 = Start()
        ' The 120-character name is spread over three name fields of 50, 50 and 20 characters.
        Dim nazwa As String = New String("A"c, 50) & New String("B"c, 50) & New String("C"c, 20)
        ' The first two rows give the same NIP written differently, so they share one card. The
        ' "-" row is imported without a card, and the XXKOWALSKI row is refused by the API.
        Wczytaj_Wiersze(f, "", "<NrKontrahenta>PL 111-222-33-44</NrKontrahenta><NazwaKontrahenta>" & nazwa & "</NazwaKontrahenta><K_19>10</K_19><K_20>2.30</K_20>",
                        "<NrKontrahenta>1112223344</NrKontrahenta><NazwaKontrahenta>Inna</NazwaKontrahenta><K_19>10</K_19><K_20>2.30</K_20>",
                        "<NrKontrahenta>-</NrKontrahenta><K_19>10</K_19><K_20>2.30</K_20>",
                        "<NrKontrahenta>XXKOWALSKI</NrKontrahenta><K_19>10</K_19><K_20>2.30</K_20>")
        Importuj(f)
        ' A card that the API refuses (its acronym is taken) gets no document.
        Assert.Contains("...błąd zakładania kontrahenta! 5", Status)
        Dim knt As DataTable = Zapytaj("Knt_Akronim, Knt_Nazwa1, Knt_Nazwa2, Knt_Nazwa3", "CDN.KntKarty", "Knt_Nip = '1112223344'")
        Assert.Equal(New Object() {"1112223344", New String("A"c, 50), New String("B"c, 50), New String("C"c, 20)}, knt.Rows.Cast(Of DataRow).Single.ItemArray)
        ' Documents follow the file order minus the refused row: two for the shared card, then one
        ' with the stand-alone acronym.
        Assert.Equal(New Object() {"1112223344", "1112223344", "!INCYDENTALNY"}, Zapytaj("Dok_Akronim", "CDN.XLDokumenty").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub Dokument_ktorego_zamkniecie_odrzucono_jest_kasowany()
        Dim f As Form1 = Start()
        ' With zero amounts the document has no elements, so closing it fails and the import
        ' deletes it.
        Wczytaj_Wiersze(f, "", "<NrKontrahenta>5260001246</NrKontrahenta><K_19>0</K_19><K_20>0</K_20>")
        Importuj(f)
        Assert.Empty(Zapytaj("Dok_Id", "CDN.XLDokumenty").Rows)
        Assert.Contains("Błąd: Nie można zatwierdzić dokumentu bez elementów" & vbLf & "...kasowanie dokumentu VAT..." & vbLf & "Skasowano błędny dokument.", Status)
        ' A VAT line that the API refuses fails the document, which the import then deletes.
        Dim w As New ArrayList From {"1", "", "", "", "", "1", "2026-11-02", "2026-11-02", New Object() {"100", ""}, New Object() {"23", ""}}
        Na_Ekranie(Sub() Assert.False(JK_CDNXL.JK_XLDodajPozycjeDokumentRejestruVAT(0, w)))
    End Sub

    <Fact>
    Public Sub Nieudane_logowanie_nic_nie_importuje()
        ' An empty operator makes the login fail before any document or card is written.
        Dim f As Form1 = Start("Operator", "")
        Wczytaj(f, Przyklad)
        Importuj(f)
        Assert.Contains("Błąd logowania: ", Status)
        Assert.Empty(Zapytaj("Dok_Id", "CDN.XLDokumenty").Rows)
        ' The seed holds two cards, so the count proves that no card was added.
        Assert.Equal(2, Zapytaj("Knt_GIDNumer", "CDN.KntKarty").Rows.Count)
    End Sub

    <Fact>
    Public Sub Data_XL_to_dni_od_28_grudnia_1800()
        Assert.Equal(0, JK_CDNXL.JK_Data2XL(#12/28/1800#))
        ' Only whole days count: 3:45 PM gives the same number as midnight of that day.
        Assert.Equal(CInt((#11/2/2026# - #12/28/1800#).TotalDays), JK_CDNXL.JK_Data2XL(#11/2/2026 3:45:00 PM#))
    End Sub

    <Fact>
    Public Sub Ustawienia_i_szyfrowanie_biblioteki()
        ' DGV_Par_Dodatkowe supplies defaults: after the settings are cleared, a listed name reads
        ' its default and an unlisted one reads "".
        JK_Module1.DGV_Par_Dodatkowe = New ArrayList From {New String() {"Rejestr VAT", "SPR"}}
        Wyczysc_Ustawienia()
        Assert.Equal("SPR", JK_Rejestry.Rejestr_Odczytaj("Rejestr VAT", False))
        Assert.Equal("", JK_Rejestry.Rejestr_Odczytaj("Nakladka_Operator", False))
        JK_Rejestry.Rejestr_Zapisz("Rejestr VAT", "ZAK", False)
        Assert.Equal("ZAK", JK_Rejestry.Rejestr_Odczytaj("Rejestr VAT", False))
        ' JK_Kr encrypts with True and decrypts with False, so a round trip gives back the Polish
        ' text unchanged.
        Dim szyfr As String = Module_JK_Funkcje.JK_Kr("Hasło 1", True, "")
        Assert.NotEqual("Hasło 1", szyfr)
        Assert.Equal("Hasło 1", Module_JK_Funkcje.JK_Kr(szyfr, False, ""))
        Assert.Equal("", Module_JK_Funkcje.JK_Kr("", False, ""))
    End Sub

    <Fact>
    Public Sub Blad_zapytania_daje_pusta_tabele_i_komunikat()
        Dim f As Form1 = Start()
        ' A bad column makes Tabela_Select return a table with no columns instead of throwing. The
        ' error is shown in a message box captioned "Błąd!" and the query text appears in the
        ' status bar.
        Dim dt As DataTable = Zapytaj("Brak_Kolumny", "CDN.Firma")
        Assert.Equal(0, dt.Columns.Count)
        Assert.Equal({"Błąd!"}, Komunikaty)
        Assert.Contains("Brak_Kolumny", f.TSL_Status.Text)
    End Sub
End Class
