' Replaces the maker's shared library JK_Bibliotekax_4 (not to be had): parameters, registry, status
' log, licence and small helpers.
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Text

Public Module JK_Module1

    Public Class Parametr_Dodatkowy
        Public Nazwa As String
        Public Domyslna As String
        Public Grupa As String
        Public Dozwolone() As String
    End Class

    Public Class Parametry_Dodatkowe
        Public ReadOnly Lista As New List(Of Parametr_Dodatkowy)

        ''' <summary>
        ''' Registers a parameter of the options window (again under the same name replaces it) and
        ''' writes its default to the registry when it has no value there yet.
        ''' </summary>
        Public Sub AddNew(Nazwa As String, Domyslna As String, Grupa As String, Dozwolone() As String, Opis As Object)
            Lista.RemoveAll(Function(p) p.Nazwa = Nazwa)
            Lista.Add(New Parametr_Dodatkowy With {.Nazwa = Nazwa, .Domyslna = Domyslna, .Grupa = Grupa, .Dozwolone = Dozwolone})
            If Not JK_Rejestry.Rejestr_Czy_jest(Nazwa, False) Then JK_Rejestry.Rejestr_Zapisz(Nazwa, Domyslna, False)
        End Sub
    End Class

    Public MyApp_Par_Dodatkowe As New Parametry_Dodatkowe

    Public _Bledy_Do_Komunikatu As Boolean = True
    Public _Bledy_Do_Statusu As Boolean = True
    Public _Bledy_Do_Logu As Boolean = True

    ''' <summary>
    ''' Sends the text with the exception's message to a message box, the status log and the error log,
    ''' as the three _Bledy_Do_ flags say.
    ''' </summary>
    Public Sub _Bledy_Obsluga_Komunikatow_Catch(Tekst As String, ex As Exception, Poziom As Integer, Ikona As Integer)
        Dim komunikat As String = Tekst & ": " & ex.Message
        If _Bledy_Do_Komunikatu Then MessageBox.Show(If(komunikat.StartsWith("#"), komunikat.Substring(2), komunikat), Nazwa_Programu, MessageBoxButtons.OK, MessageBoxIcon.Error)
        If _Bledy_Do_Statusu Then Module_Form_Status.Form_Status_Dodaj_Opis(komunikat)
        If _Bledy_Do_Logu Then
            File.AppendAllText(Path.Combine(Module_Form_Status.Folder_Logow, Nazwa_Programu & "_bledy.log"),
                               Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & Tekst & vbNewLine & ex.ToString & vbNewLine, Module_Form_Status.Kodowanie)
        End If
    End Sub
End Module

''' <summary>
''' The program's values under HKEY_CURRENT_USER\Software\JK_Bibliotekax_4\(program); shared ones one
''' key up.
''' </summary>
Public Module JK_Rejestry

    Friend ReadOnly Property Nazwa_Programu As String
        Get
            Dim program As Assembly = Assembly.GetEntryAssembly()
            Return If(program Is Nothing, "JK", program.GetName().Name)
        End Get
    End Property

    Private Function Klucz(Wspolny As Boolean) As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\JK_Bibliotekax_4" & If(Wspolny, "", "\" & Nazwa_Programu))
    End Function

    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As Object, Wspolny As Boolean)
        Using k As RegistryKey = Klucz(Wspolny)
            k.SetValue(Nazwa, Wartosc & "")
        End Using
    End Sub

    ''' <summary>
    ''' The value, or "" when there is none.
    ''' </summary>
    Public Function Rejestr_Odczytaj(Nazwa As String, Wspolny As Boolean) As Object
        Using k As RegistryKey = Klucz(Wspolny)
            Return k.GetValue(Nazwa, "")
        End Using
    End Function

    Public Function Rejestr_Czy_jest(Nazwa As String, Wspolny As Boolean) As Boolean
        Using k As RegistryKey = Klucz(Wspolny)
            Return k.GetValue(Nazwa) IsNot Nothing
        End Using
    End Function
End Module

Public Module Module_JK_Funkcje

    ''' <summary>
    ''' A reversible encoding: True turns text into Base64 of its UTF-8 bytes mixed with the key and
    ''' their position, False turns that back into the text.
    ''' </summary>
    Public Function JK_Kr(Tekst As String, Koduj As Boolean, Klucz As String) As String
        Dim k() As Byte = Encoding.UTF8.GetBytes(If(Klucz = "", "JK_Bibliotekax_4", Klucz))
        Dim dane() As Byte = If(Koduj, Encoding.UTF8.GetBytes(Tekst), Convert.FromBase64String(Tekst))
        For i As Integer = 0 To dane.Length - 1
            dane(i) = dane(i) Xor k(i Mod k.Length) Xor CByte(i Mod 256)
        Next
        Return If(Koduj, Convert.ToBase64String(dane), Encoding.UTF8.GetString(dane))
    End Function

    ''' <summary>
    ''' The text with Znak at its end, added only when it is not there already.
    ''' </summary>
    Public Function JK_LastChar(Tekst As String, Znak As String) As String
        Return If(Tekst.EndsWith(Znak), Tekst, Tekst & Znak)
    End Function

    ''' <summary>
    ''' A pause point: lets the other threads have their turn.
    ''' </summary>
    Public Sub Pause()
        Threading.Thread.Sleep(0)
    End Sub
End Module

Public Module Module_JK_Licencja
    ''' <summary>
    ''' No licence can be had for this replacement: every program runs as the demo version.
    ''' </summary>
    Public ReadOnly Property _Czy_Wersja_Demo As Boolean
        Get
            Return True
        End Get
    End Property
End Module

''' <summary>
''' The status log: timestamped lines appended to (program).log in Folder_Logow; a leading #C, #P or #S
''' becomes [C], [P] or [S].
''' </summary>
Public Module Module_Form_Status

    Friend ReadOnly Kodowanie As New UTF8Encoding(False)

    Public ReadOnly Property Folder_Logow As String
        Get
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JK_Bibliotekax_4")
            Directory.CreateDirectory(folder)
            Return folder
        End Get
    End Property

    Public ReadOnly Property Plik_Logu As String
        Get
            Return Path.Combine(Folder_Logow, Nazwa_Programu & ".log")
        End Get
    End Property

    Public Sub Form_Status_Dodaj_Opis(Opis As String, Optional Pogrubienie As Boolean = False, Optional Kolor As String = "",
                                      Optional Bez_Daty As Boolean = False, Optional Debug As Boolean = False)
        Dim rodzaj As String = "   "
        If Opis.Length >= 2 AndAlso Opis(0) = "#"c AndAlso "CPS".Contains(Opis(1)) Then
            rodzaj = "[" & Opis(1) & "]"
            Opis = Opis.Substring(2)
        End If
        File.AppendAllText(Plik_Logu, If(Bez_Daty, "", Now.ToString("yyyy-MM-dd HH:mm:ss") & " ") & rodzaj & If(Debug, " (debug) ", " ") & Opis & vbNewLine, Kodowanie)
    End Sub

    Public Sub Form_Status_Dodaj_Opis_Debug(Opis As String, Optional Pogrubienie As Boolean = False, Optional Kolor As String = "",
                                            Optional Bez_Daty As Boolean = False)
        Form_Status_Dodaj_Opis(Opis, Pogrubienie, Kolor, Bez_Daty, True)
    End Sub
End Module

Public Module Module_Form_StatusTree
    ''' <summary>
    ''' The status tree of the documents, written as a debug line of the status log.
    ''' </summary>
    Public Sub Form_StatusTree_Opis_Zmien(Indeks As Integer, Wezel As Object, Kolumna As Integer, Rodzic As Integer,
                                          Ikona As Integer, Rozwin As Boolean, Stan As Integer)
        Module_Form_Status.Form_Status_Dodaj_Opis_Debug("Status dokumentu " & Indeks & ": ikona " & Ikona & ", stan " & Stan)
    End Sub
End Module

Public Module JK_NIP
    Private ReadOnly Kraje_UE As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Austria", "AT"}, {"Belgia", "BE"}, {"Bułgaria", "BG"}, {"Chorwacja", "HR"}, {"Cypr", "CY"}, {"Czechy", "CZ"},
        {"Dania", "DK"}, {"Estonia", "EE"}, {"Finlandia", "FI"}, {"Francja", "FR"}, {"Grecja", "GR"}, {"Hiszpania", "ES"},
        {"Holandia", "NL"}, {"Irlandia", "IE"}, {"Litwa", "LT"}, {"Luksemburg", "LU"}, {"Łotwa", "LV"}, {"Malta", "MT"},
        {"Niemcy", "DE"}, {"Polska", "PL"}, {"Portugalia", "PT"}, {"Rumunia", "RO"}, {"Słowacja", "SK"}, {"Słowenia", "SI"},
        {"Szwecja", "SE"}, {"Węgry", "HU"}, {"Włochy", "IT"}}

    ''' <summary>
    ''' The ISO code of an EU member state from its Polish name or its code; "" for any other.
    ''' </summary>
    Public Function JK_Oddaj_Kraj_UE_ISO(Kraj As String) As String
        Dim nazwa As String = (Kraj & "").Trim
        If Kraje_UE.ContainsKey(nazwa) Then Return Kraje_UE(nazwa)
        Return If(Kraje_UE.ContainsValue(nazwa.ToUpper), nazwa.ToUpper, "")
    End Function
End Module

Public Module JK_ENUM
    Public Function JK_Enum_GetNames(Wartosc As Object) As List(Of String)
        Return [Enum].GetNames(Wartosc.GetType).ToList
    End Function
End Module
