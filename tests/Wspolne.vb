' What every test shares: a SQL Server stand-in on a fresh data file made from the seed script, the
' program's settings pointing at it, and one UI thread on which the program's windows live. A timer
' on that thread answers the dialogs as a person would.
Public Module Wspolne
    Public XL As String
    Public Plik As String                  ' the file dialog is answered with this path; Nothing cancels it
    Public Ustawienia As Action(Of Form2)  ' what the test does in the settings dialog
    Public Komunikaty As New List(Of String)
    Private _Host As Control

    Public ReadOnly Property Korzen As String
        Get
            Dim d As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(d, "ImportVATXL.slnx"))
                d = Path.GetDirectoryName(d)
            Loop
            Return d
        End Get
    End Property

    ' Runs the action on the UI thread; its exception fails the test.
    Public Sub Na_Ekranie(ByVal akcja As Action)
        If _Host Is Nothing Then
            Dim gotowe As New Threading.ManualResetEvent(False)
            Dim w As New Threading.Thread(Sub()
                                              _Host = New Control
                                              _Host.CreateControl()
                                              Dim t As New Timer With {.Interval = 100}
                                              AddHandler t.Tick, AddressOf Odpowiedz
                                              t.Start()
                                              gotowe.Set()
                                              Application.Run()
                                          End Sub)
            w.SetApartmentState(Threading.ApartmentState.STA)
            w.IsBackground = True
            w.Start()
            gotowe.WaitOne()
        End If
        Dim blad As Exception = Nothing
        _Host.Invoke(Sub()
                         Try
                             akcja()
                         Catch ex As Exception
                             blad = ex
                         End Try
                     End Sub)
        If blad IsNot Nothing Then Throw New Exception(blad.ToString, blad)
    End Sub

    Private Sub Odpowiedz(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "MessageBoxForm" Then
                Komunikaty.Add(f.Text)
                f.Close()
            ElseIf f.Text = "Open" And f.Visible Then
                For Each k As Control In Wszystkie(f)
                    If TypeOf k Is ComboBox AndAlso k.Text = "*.xml" AndAlso Plik IsNot Nothing Then k.Text = Plik
                Next
                For Each k As Control In Wszystkie(f)
                    If TypeOf k Is Button AndAlso k.Text = IIf(Plik Is Nothing, "Cancel", "Open") Then CType(k, Button).PerformClick()
                Next
            ElseIf TypeOf f Is Form2 And f.Visible Then
                Ustawienia(f)
            End If
        Next
    End Sub

    Private Iterator Function Wszystkie(ByVal c As Control) As IEnumerable(Of Control)
        For Each k As Control In c.Controls
            Yield k
            For Each kk As Control In Wszystkie(k)
                Yield kk
            Next
        Next
    End Function

    ' The program as it starts: settings written where it reads them (name/value pairs after the
    ' connection), then its main window, the default instance Form1.
    Public Function Start(ByVal ParamArray ustawienia As String()) As Form1
        XL = Path.Combine(Path.GetTempPath(), "ImportVATXL_Testy", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(XL)
        Dim dane As String = Path.Combine(XL, "XL.sqlite")
        SqlServerStandin.Serwer_TDS.Utworz_Baze(dane, Path.Combine(Korzen, "stubs", "seed.sql"))
        Dim port As Integer = SqlServerStandin.Serwer_TDS.Uruchom(dane, 0)
        Wyczysc_Ustawienia()
        Dim pary As New List(Of String) From {"Serwer", "127.0.0.1," & port, "Serwer_Baza", "ERPXL_GarlaTo", "Serwer_User", "sa",
                                              "Serwer_Haslo", "x", "Ścieżka do XL-a", XL}
        pary.AddRange(ustawienia)
        For i As Integer = 0 To pary.Count - 1 Step 2
            JK_Rejestry.Rejestr_Zapisz(pary(i), pary(i + 1), False)
        Next
        Komunikaty.Clear()
        Plik = Nothing
        Dim f As Form1 = Nothing
        Na_Ekranie(Sub()
                       Global.JK_ImportVAT_JPK_VAT_XL.My.MyProject.Forms.Form1 = Nothing
                       If Module_Form_Status._Form_Status IsNot Nothing Then Module_Form_Status._Form_Status.Dispose()
                       f = Global.JK_ImportVAT_JPK_VAT_XL.My.MyProject.Forms.Form1
                       f.Show()
                   End Sub)
        Return f
    End Function

    ' Without an entry assembly (a test run), Application.ProductName in the library is the library's own name.
    Public Sub Wyczysc_Ustawienia()
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\JK\" & GetType(JK_Rejestry).Assembly.GetName.Name)
            For Each n As String In k.GetValueNames
                k.DeleteValue(n)
            Next
        End Using
    End Sub

    ' Reads a file through the open button, the dialog answered with its path.
    Public Sub Wczytaj(ByVal f As Form1, ByVal sciezka As String)
        Plik = sciezka
        Na_Ekranie(Sub() f.Button_Wczytaj.PerformClick())
    End Sub

    ' Writes a JPK_VAT file of the given rows (the inside of each SprzedazWiersz) and reads it.
    Public Sub Wczytaj_Wiersze(ByVal f As Form1, ByVal prefiks As String, ByVal ParamArray wiersze As String())
        Dim tekst As String = "<?xml version=""1.0"" encoding=""UTF-8""?><" & prefiks & "JPK>"
        For Each w As String In wiersze
            tekst &= "<" & prefiks & "SprzedazWiersz typ=""G"">" & w & "</" & prefiks & "SprzedazWiersz>" & vbLf
        Next
        Dim p As String = Path.Combine(XL, "plik" & Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(p, tekst & "</" & prefiks & "JPK>")
        Wczytaj(f, p)
    End Sub

    Public Sub Importuj(ByVal f As Form1)
        Na_Ekranie(Sub() f.Button_Zapisz.PerformClick())
    End Sub

    ' A query through the program's own Tabela_Select.
    Public Function Zapytaj(ByVal pola As String, ByVal tabela As String, Optional ByVal warunek As String = "") As DataTable
        Dim dt As DataTable = Nothing
        Na_Ekranie(Sub() dt = Module_JK_Tabele.Tabela_Select(pola, tabela, warunek, "rowid", False, 0))
        Return dt
    End Function

    Public Function Status() As String
        Return Module_Form_Status._Form_Status.RTB_Opis.Text
    End Function
End Module
