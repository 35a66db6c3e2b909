Imports JK_Bibliotekax_4.Module_JK_Funkcje
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4

''' <summary>
''' A Windows Forms window that periodically runs GenerujDokumenty.Generuj_Dokumenty on Timer3 ticks
''' and counts down to the next run in a label driven by Timer4. The constructor registers extra
''' parameters and sets up the connection, and the Load handler reads the interval and HTTP settings
''' from the registry through JK_Rejestry. The _load flag stops NumericUpDown1 from saving values
''' while the form is still initialising. The TSB_C toggle switches both timers and the import
''' buttons on or off. Minimising the window hides it, and double-clicking the tray icon brings it
''' back.
''' </summary>
Public Class Form1


    Private Sub Form_Fiskal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo

        TSMI_AutoStart.Visible = True
        TSL_Status.Visible = True
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr((Now.ToString & 12345), True, ""), True, ""), False)
        Me.Text = "Import HA z xml [ver." & My.Application.Info.Version.ToString & "]" & IIf(demo, "  wersja demo", "")

        ' The interval defaults to 120 seconds when no registry entry exists yet.
        If Not JK_Bibliotekax_4.JK_Rejestry.Rejestr_Czy_jest("Interwal", False) Then _
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Interwal", "120", False)
        ' _load is still True here, so ValueChanged skips the registry write and keeps the value
        ' it just read.
        NumericUpDown1.Value = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Interwal", False)
        ' The registry holds seconds but the timer uses milliseconds, so 120 becomes 120000 here
        ' and __czas goes back to 120.
        Timer3.Interval = (NumericUpDown1.Value * 1000)
        __czas = (Timer3.Interval / 1000)

        Adres_serwera_HTTP = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Adres serwera HTTP", False).ToString.Trim
        ApiKey = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("ApiKey", False).ToString.Trim
        ' Anything other than "TAK" after trimming and upper-casing, including an empty entry,
        ' leaves analytic descriptions off.
        Uzywam_Opisow_Analitycznych = (JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Używam Opisow Analitycznych", False).ToString.Trim.ToUpper = "TAK")

        _load = False
        ' Timer3 starts here whatever the TSB_C state, and the status text below reflects TSB_C
        ' separately.
        Timer3.Enabled = True

        TSL_Status.Text = "Status " & IIf(TSB_C.Checked, " - czuwanie ", " - czuwanie wstrzymane")
    End Sub

    Private Sub TSB_C_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSB_C.Click
        Timer3.Enabled = TSB_C.Checked
        Timer4.Enabled = TSB_C.Checked

        ' Pausing unchecks and disables the PA, FS and FZ import toggles. Resuming re-enables them
        ' and restarts the countdown from the full interval.
        If TSB_C.Checked = False Then
            TSB_I_PA.Checked = False
            TSB_I_PA.Enabled = False

            TSB_I_FS.Checked = False
            TSB_I_FS.Enabled = False

            TSB_I_FZ.Checked = False
            TSB_I_FZ.Enabled = False

        Else
            __czas = (Timer3.Interval / 1000)
            TSB_I_PA.Enabled = True

            TSB_I_FS.Enabled = True

            TSB_I_FZ.Enabled = True
        End If
        TSL_Status.Text = "Status " & IIf(TSB_C.Checked, " - czuwanie ", " - czuwanie wstrzymane")
    End Sub

    Public __czas As Long
    Public _load As Boolean
    Public demo As Boolean

    Public Sub New()
        ' _load is set before InitializeComponent so that ValueChanged events raised during
        ' designer setup do not overwrite the stored interval.
        _load = True
        ' To wywołanie jest wymagane przez Projektanta.
        InitializeComponent()
        ' Dodaj dowolny inny kod inicjowania po wywołaniu metody InitializeComponent().

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Czy dokumenty zapisywać do bufora <Tak/Nie>", "Tak", _
                                                               "", New String() {"Tak", "Nie"}, Nothing)

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Ścieżka do folderu plików XML", "c:\xml", "", Nothing, Nothing)
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Ścieżka do folderu plików XML wczytanych", "c:\xml\xml_wczytane", "", Nothing, Nothing)
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Ścieżka do folderu plików XML błędnych", "c:\xml\xml_bledne", "", Nothing, Nothing)
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Domyślny Kontrahent", "!NIEOKREŚLONY!", "", Nothing, Nothing)

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Używam Opisow Analitycznych", "Tak", _
                                       "", New String() {"Tak", "Nie"}, Nothing)

        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("Adres serwera HTTP", "https://firma.example/api/api/OpenApi/", _
                                                               "Ustawienia serwera HTTP", Nothing, Nothing)
        JK_Bibliotekax_4.JK_Module1.MyApp_Par_Dodatkowe.AddNew("ApiKey", "YOUR_API_KEY", _
                                                               "Ustawienia serwera HTTP", Nothing, Nothing)

        ' These library flags are set before Ustal_Connection, which runs after them.
        JK_Bibliotekax_4.Module_JK_Tabele._Wspolpraca_Z_Optima = True
        JK_Bibliotekax_4.Module_JK_Tabele._Sprawdzac_Wersje = False

        JK_Bibliotekax_4.JK_Module1._Bledy_Do_Komunikatu = False
        JK_Bibliotekax_4.JK_Module1._Bledy_Do_Statusu = True
        JK_Bibliotekax_4.JK_Module1._Bledy_Do_Logu = True

        JK_Bibliotekax_4.Module_JK_Tabele.Ustal_Connection(Me, "KB;KP", True)
        ' If Tag is False once Ustal_Connection returns, the process ends before the form is ever
        ' shown.
        If Me.Tag = False Then
            End
        End If

        ' The import toggles are hidden at startup, even though TSB_C_Click still enables and
        ' disables them.
        TSB_I_FZ.Visible = False
        TSB_I_PA.Visible = False
        TSB_I_FS.Visible = False
        ToolStripSeparator8.Visible = False
        ToolStripSeparator1.Visible = False
        TSSL_Maximize.Visible = False

    End Sub

    Private Sub timer3_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer3.Tick

        ' The status text is saved first and restored after the run, so any text written to it
        ' during generation is replaced.
        Dim Stary_Status As String = TSL_Status.Text


        Me.Refresh()

        ' Disabling the timer for the duration of the run and then enabling it again restarts the
        ' interval, so the next run comes a full interval after this one finishes.
        Timer3.Enabled = False
        Label_kolejne.Visible = False

        JK_Kr(JK_Kr(JK_Rejestry.Rejestr_Odczytaj("Parametry2", False), False, ""), False, "")
        GenerujDokumenty.Generuj_Dokumenty()


        ' When TSB_C is unchecked, as after a manual run while paused, the timer stays off and the
        ' countdown label stays hidden.
        Timer3.Enabled = TSB_C.Checked
        If TSB_C.Checked Then
            Label_kolejne.Visible = True
            __czas = (Timer3.Interval / 1000)
        End If
        TSL_Status.Text = Stary_Status

    End Sub


    Private Sub NumericUpDown1_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NumericUpDown1.ValueChanged
        If _load Then

        Else

            ' The new value takes effect immediately and is saved, so it is also used after a
            ' restart.
            Timer3.Interval = (NumericUpDown1.Value * 1000)
            __czas = (Timer3.Interval / 1000)

            JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Interwal", NumericUpDown1.Value.ToString, False)
        End If
    End Sub

    Private Sub TSB_F_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TSL_Status.Text = "Status " & IIf(TSB_C.Checked, " - czuwanie ", " - czuwanie wstrzymane")
    End Sub

    Private Sub ToolStripButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call timer3_Tick(sender, e)

    End Sub
    Private Sub timer4_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer4.Tick
        ' The label shows __czas before it is decremented, so with a 120 s interval it reads 120,
        ' 119 and so on, once per Timer4 tick.
        Label_kolejne.Text = "Kojejne działanie za " & __czas & " sekund."
        __czas -= 1
        Label_kolejne.Refresh()
    End Sub

    Private Sub ToolStripButton1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSB_Wykonaj.Click
        ' A manual run reuses the tick handler, so it gets the same disable, restore and countdown
        ' reset.
        Call timer3_Tick(sender, e)

    End Sub

#Region "Zdarzenia,Przyciski"


    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ' Show comes before restoring the state, because the window was hidden when it was
        ' minimised.
        Me.Show()
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub Form1_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        If (Me.WindowState = FormWindowState.Minimized) Then
            ' Hiding on minimise leaves the tray icon as the only way to reach the window.
            Me.Hide()
        End If

    End Sub

#End Region

End Class
