' Replaces the maker's shared library JK_Bibliotekax_4 (not to be had): the base window of its programs.
Imports Microsoft.Win32

''' <summary>
''' A menu at the top (options window, AutoStart) and a status strip at the bottom.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    Private Const Klucz_Autostartu As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Public MenuStrip_Pusta As New MenuStrip
    Public WithEvents TSMI_Opcje As New ToolStripMenuItem("Opcje")
    Public WithEvents TSMI_AutoStart As New ToolStripMenuItem("AutoStart") With {.CheckOnClick = True, .Visible = False}
    Public StatusStrip_Pusta As New StatusStrip
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft}
    Public WithEvents TSSL_Maximize As New ToolStripStatusLabel("Maksymalizuj")
    Public _Form_Opcje As New Form_Opcje

    Public Sub New()
        MenuStrip_Pusta.Items.AddRange({TSMI_Opcje, TSMI_AutoStart})
        StatusStrip_Pusta.Items.AddRange({TSL_Status, TSSL_Maximize})
        Controls.Add(StatusStrip_Pusta)
        Controls.Add(MenuStrip_Pusta)
        MainMenuStrip = MenuStrip_Pusta
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        Using klucz As RegistryKey = Registry.CurrentUser.OpenSubKey(Klucz_Autostartu)
            TSMI_AutoStart.Checked = klucz IsNot Nothing AndAlso klucz.GetValue(Nazwa_Programu) IsNot Nothing
        End Using
        MyBase.OnLoad(e)
    End Sub

    Private Sub TSMI_Opcje_Click(sender As Object, e As EventArgs) Handles TSMI_Opcje.Click
        _Form_Opcje.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Checked enters the program in the current user's Run key, unchecked takes it out.
    ''' </summary>
    Private Sub TSMI_AutoStart_Click(sender As Object, e As EventArgs) Handles TSMI_AutoStart.Click
        Using klucz As RegistryKey = Registry.CurrentUser.CreateSubKey(Klucz_Autostartu)
            If TSMI_AutoStart.Checked Then
                klucz.SetValue(Nazwa_Programu, """" & Application.ExecutablePath & """")
            Else
                klucz.DeleteValue(Nazwa_Programu, False)
            End If
        End Using
    End Sub

    Private Sub TSSL_Maximize_Click(sender As Object, e As EventArgs) Handles TSSL_Maximize.Click
        WindowState = FormWindowState.Maximized
    End Sub
End Class

''' <summary>
''' The options window: every parameter registered with MyApp_Par_Dodatkowe.AddNew, by group, with its
''' registry value; OK writes them all, or none when one is outside its allowed values.
''' </summary>
Public Class Form_Opcje
    Inherits Form

    Private ReadOnly Panel_Parametry As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2}
    Private WithEvents Button_OK As New Button With {.Text = "OK"}
    Private ReadOnly Button_Anuluj As New Button With {.Text = "Anuluj", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Opcje"
        Size = New Size(600, 420)
        StartPosition = FormStartPosition.Manual
        Dim przyciski As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
        przyciski.Controls.AddRange({Button_Anuluj, Button_OK})
        Controls.Add(Panel_Parametry)
        Controls.Add(przyciski)
        AcceptButton = Button_OK
        CancelButton = Button_Anuluj
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        If Visible Then Pokaz_Parametry()
        MyBase.OnVisibleChanged(e)
    End Sub

    Private Sub Pokaz_Parametry()
        Panel_Parametry.Controls.Clear()
        For Each grupa In JK_Module1.MyApp_Par_Dodatkowe.Lista.GroupBy(Function(p) p.Grupa)
            Dim naglowek As New Label With {.Text = If(grupa.Key = "", "Ogólne", grupa.Key), .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)}
            Panel_Parametry.Controls.Add(naglowek)
            Panel_Parametry.SetColumnSpan(naglowek, 2)
            For Each parametr As JK_Module1.Parametr_Dodatkowy In grupa
                Dim pole As Control
                If parametr.Dozwolone Is Nothing Then
                    pole = New TextBox
                Else
                    pole = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown}
                    CType(pole, ComboBox).Items.AddRange(parametr.Dozwolone)
                End If
                pole.Name = parametr.Nazwa
                pole.Text = JK_Rejestry.Rejestr_Odczytaj(parametr.Nazwa, False).ToString
                pole.Width = 300
                Panel_Parametry.Controls.Add(New Label With {.Text = parametr.Nazwa, .AutoSize = True})
                Panel_Parametry.Controls.Add(pole)
            Next
        Next
    End Sub

    ''' <summary>
    ''' "" after writing every value, or why a value is refused (then nothing is written).
    ''' </summary>
    Public Function Zapisz_Parametry() As String
        Dim parametry As List(Of JK_Module1.Parametr_Dodatkowy) = JK_Module1.MyApp_Par_Dodatkowe.Lista
        For Each parametr As JK_Module1.Parametr_Dodatkowy In parametry
            Dim wartosc As String = Panel_Parametry.Controls(parametr.Nazwa).Text
            If parametr.Dozwolone IsNot Nothing AndAlso Not parametr.Dozwolone.Contains(wartosc, StringComparer.OrdinalIgnoreCase) Then
                Return "Niedozwolona wartość """ & wartosc & """ parametru """ & parametr.Nazwa & """. Dozwolone: " & String.Join(", ", parametr.Dozwolone)
            End If
        Next
        For Each parametr As JK_Module1.Parametr_Dodatkowy In parametry
            JK_Rejestry.Rejestr_Zapisz(parametr.Nazwa, Panel_Parametry.Controls(parametr.Nazwa).Text, False)
        Next
        Return ""
    End Function

    Private Sub Button_OK_Click(sender As Object, e As EventArgs) Handles Button_OK.Click
        Dim blad As String = Zapisz_Parametry()
        If blad = "" Then
            DialogResult = DialogResult.OK
        Else
            MessageBox.Show(Me, blad, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
End Class
