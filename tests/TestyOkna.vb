''' <summary>
''' Tests the main window. Each test starts the program, then reads or drives its controls on the
''' window thread through `W_Oknie`. Effects are checked on timers and status text, registry values,
''' moved files and written records.
''' </summary>
Public Class TestyOkna

    Public Sub New()
        Nowe_Srodowisko()
    End Sub

    <Fact>
    Public Sub Start_pokazuje_wersje_demo_interwal_i_odliczanie()
        Uruchom()
        W_Oknie(Sub()
                    ' The title shows the version and the demo mark.
                    Assert.Equal("Import HA z xml [ver.1.0.0.0]  wersja demo", Okno.Text)
                    Assert.Equal(120D, Okno.NumericUpDown1.Value)
                    Assert.True(Okno.Timer3.Enabled)
                    ' The default of 120 seconds becomes a timer interval of 120000 ms.
                    Assert.Equal(120000, Okno.Timer3.Interval)
                    Assert.Equal("Status  - czuwanie ", Okno.TSL_Status.Text)
                    ' The countdown label must reach three digits starting with 1 within the wait,
                    ' with the spelling exactly as the form writes it.
                    Assert.True(Czekaj(Function() Okno.Label_kolejne.Text Like "Kojejne działanie za 1## sekund.", 5))
                End Sub)
    End Sub

    <Fact>
    Public Sub Opcje_pokazuja_parametry_a_zapisany_folder_czyta_nastepne_dzialanie()
        Uruchom()
        Dim nowy_folder As String = Path.Combine(Folder, "inny")
        Directory.CreateDirectory(nowy_folder)
        File.WriteAllText(Path.Combine(nowy_folder, "a.xml"), Dokumenty(Dokument(1)))
        W_Oknie(Sub()
                    Dim opcje As Form_Opcje = Okno._Form_Opcje
                    opcje.Show()
                    Assert.Equal("ADMIN", opcje.Controls.Find("Operator Optima", True).Single.Text)
                    Assert.Equal("Tak", opcje.Controls.Find("Używam Opisow Analitycznych", True).Single.Text)
                    ' An empty string from `Zapisz_Parametry` means the save succeeded. The next
                    ' action reads from the new folder but still moves the file into `Folder`'s
                    ' wczytane.
                    opcje.Controls.Find("Ścieżka do folderu plików XML", True).Single.Text = nowy_folder
                    Assert.Equal("", opcje.Zapisz_Parametry())
                    opcje.Hide()
                End Sub)
        Wykonaj_Teraz()
        Assert.True(File.Exists(Path.Combine(Folder, "wczytane", "a.xml")))
        Assert.Single(Wiersze("VaN_Dokument", "CDN.VatNag"))
    End Sub

    <Fact>
    Public Sub Opcje_odrzucaja_wartosc_spoza_listy_i_nic_nie_zapisuja()
        Uruchom()
        W_Oknie(Sub()
                    Dim opcje As Form_Opcje = Okno._Form_Opcje
                    opcje.Show()
                    opcje.Controls.Find("ApiKey", True).Single.Text = "nowy"
                    ' A value outside the allowed list makes `Zapisz_Parametry` return a message
                    ' naming it. The registry check below shows that the valid ApiKey change is
                    ' not saved either.
                    opcje.Controls.Find("Używam Opisow Analitycznych", True).Single.Text = "Może"
                    Assert.Contains("Może", opcje.Zapisz_Parametry())
                    opcje.Hide()
                End Sub)
        Assert.Equal("Tak", JK_Rejestry.Rejestr_Odczytaj("Używam Opisow Analitycznych", False))
        Assert.Equal("YOUR_API_KEY", JK_Rejestry.Rejestr_Odczytaj("ApiKey", False))
    End Sub

    <Fact>
    Public Sub Zmiana_interwalu_zapisuje_go_i_ustawia_zegar()
        Uruchom()
        W_Oknie(Sub()
                    ' Setting 30 seconds must set the timer to 30000 ms, `__czas` to 30 and the
                    ' registry value to "30".
                    Okno.NumericUpDown1.Value = 30
                    Assert.Equal(30000, Okno.Timer3.Interval)
                    Assert.Equal(30L, Okno.__czas)
                End Sub)
        Assert.Equal("30", JK_Rejestry.Rejestr_Odczytaj("Interwal", False))
    End Sub

    <Fact>
    Public Sub Czuwaj_wstrzymuje_i_wznawia()
        Uruchom()
        W_Oknie(Sub()
                    ' One click stops both timers and changes the status; a second click restores
                    ' both.
                    Okno.TSB_C.PerformClick()
                    Assert.False(Okno.Timer3.Enabled)
                    Assert.False(Okno.Timer4.Enabled)
                    Assert.Equal("Status  - czuwanie wstrzymane", Okno.TSL_Status.Text)
                    Okno.TSB_C.PerformClick()
                    Assert.True(Okno.Timer3.Enabled)
                    Assert.True(Okno.Timer4.Enabled)
                    Assert.Equal("Status  - czuwanie ", Okno.TSL_Status.Text)
                End Sub)
    End Sub

    <Fact>
    Public Sub Zegar_uruchamia_dzialanie_co_interwal()
        ' An interval of 1 lets the timer start the action without `Wykonaj_Teraz`. The wait
        ' checks for the file moved to wczytane.
        Ustaw("Interwal", "1")
        Plik_Xml("a.xml", Dokumenty(Dokument(1)))
        Uruchom()
        W_Oknie(Sub() Assert.True(Czekaj(Function() File.Exists(Path.Combine(Folder, "wczytane", "a.xml")), 10)))
        Assert.Contains("Zalogowano do Optimy", Log())
    End Sub

    <Fact>
    Public Sub Minimalizacja_chowa_okno()
        Uruchom()
        ' Minimizing is only observable with a window manager running, so openbox is started,
        ' given time to come up, and killed in Finally.
        Dim menedzer_okien As Process = Process.Start("openbox")
        Try
            Threading.Thread.Sleep(2000)
            W_Oknie(Sub()
                        Okno.WindowState = FormWindowState.Minimized
                        Assert.True(Czekaj(Function() Not Okno.Visible, 5))
                    End Sub)
        Finally
            menedzer_okien.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub AutoStart_wpisuje_i_wypisuje_program_z_autostartu()
        Uruchom()
        ' The Run entry's value name is derived from the log file's name.
        Dim nazwa As String = Path.GetFileNameWithoutExtension(Module_Form_Status.Plik_Logu)
        Dim wpis = Function() Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Run").GetValue(nazwa)
        W_Oknie(Sub()
                    Assert.True(Okno.TSMI_AutoStart.Visible)
                    Okno.TSMI_AutoStart.PerformClick()
                End Sub)
        Assert.NotNull(wpis())
        ' Clearing the default form instance makes the next `Uruchom` build a new window, which
        ' must show the existing Run entry as Checked.
        W_Oknie(Sub() JK_OPT_Import_z_JALLAREN.My.MyProject.Forms.Form1 = Nothing)
        Uruchom()
        W_Oknie(Sub()
                    Assert.True(Okno.TSMI_AutoStart.Checked)
                    Okno.TSMI_AutoStart.PerformClick()
                End Sub)
        Assert.Null(wpis())
    End Sub
End Class
