' Replaces the maker's shared library JK_Bibliotekax_4 (not to be had): the company database and the
' login to the Optima host (here its stand-in in stubs/Optima).
Public Module Module_JK_Tabele

    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean

    ''' <summary>
    ''' Opens the company database; Okno.Tag is True when it is open, else False with the reason in the
    ''' logs. Working with Optima also registers the login parameters.
    ''' </summary>
    Public Sub Ustal_Connection(Okno As Form, Moduly As String, Pokaz_Bledy As Boolean)
        If _Wspolpraca_Z_Optima Then
            JK_Module1.MyApp_Par_Dodatkowe.AddNew("Operator Optima", "ADMIN", "Logowanie do Optimy", Nothing, Nothing)
            JK_Module1.MyApp_Par_Dodatkowe.AddNew("Hasło operatora Optima", "", "Logowanie do Optimy", Nothing, Nothing)
            JK_Module1.MyApp_Par_Dodatkowe.AddNew("Firma Optima", "DEMO", "Logowanie do Optimy", Nothing, Nothing)
        End If
        Try
            Module_Form_Status.Form_Status_Dodaj_Opis("Baza firmy: " & CDNBase.Baza.Plik_Bazy & " (tabel: " & CDNBase.Baza.Dane.Tables.Count & ")")
            Okno.Tag = True
        Catch ex As Exception
            JK_Module1._Bledy_Obsluga_Komunikatow_Catch("#CBrak połączenia z bazą firmy", ex, 0, 0)
            Okno.Tag = False
        End Try
    End Sub

    ''' <summary>
    ''' The given columns ("A, B") of the table's rows that match Warunek, in the order Sortowanie, at
    ''' most Ile rows (0 = all), only distinct ones when Bez_Powtorzen.
    ''' </summary>
    Public Function Tabela_Select(Kolumny As String, Tabela As String, Optional Warunek As String = "", Optional Sortowanie As String = "",
                                  Optional Bez_Powtorzen As Boolean = False, Optional Ile As Integer = 0) As DataTable
        Dim zrodlo As DataTable = CDNBase.Baza.Dane.Tables(Tabela)
        Dim nazwy() As String = Kolumny.Split(","c).Select(Function(k) k.Trim).ToArray
        Dim wynik As New DataTable(Tabela)
        For Each nazwa As String In nazwy
            wynik.Columns.Add(nazwa, zrodlo.Columns(nazwa).DataType)
        Next
        For Each w As DataRow In zrodlo.Select(Warunek, Sortowanie).Take(If(Ile > 0, Ile, Integer.MaxValue))
            wynik.Rows.Add(nazwy.Select(Function(n) w(n)).ToArray)
        Next
        Return If(Bez_Powtorzen, wynik.DefaultView.ToTable(True), wynik)
    End Function
End Module

Public Module JK_Module_Optima

    Private _Zalogowano As Boolean

    ''' <summary>
    ''' Logs in to the host application with the operator, password and company of the options; True
    ''' with the login in Login, else False with the reason in the status log.
    ''' </summary>
    Public Function JK_CDN_Logowanie_OPT(Moduly As String, Sesja As Object, Aplikacja As Object, ByRef Login As Object, Pokaz_Bledy As Boolean) As Boolean
        Dim operator_kod As String = JK_Rejestry.Rejestr_Odczytaj("Operator Optima", False).ToString
        Dim firma As String = JK_Rejestry.Rejestr_Odczytaj("Firma Optima", False).ToString
        Try
            Login = CType(Aplikacja, CDNBase.Application).Login(operator_kod, JK_Rejestry.Rejestr_Odczytaj("Hasło operatora Optima", False).ToString, firma)
            _Zalogowano = True
            Module_Form_Status.Form_Status_Dodaj_Opis("Zalogowano do Optimy: " & operator_kod & ", firma " & firma & ", moduły " & Moduly)
            Return True
        Catch ex As Exception
            Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd logowania do Optimy: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ends the login; a second call finds nothing to end.
    ''' </summary>
    Public Sub Wylogowanie(Optional Aplikacja As Object = Nothing, Optional Pokaz_Bledy As Boolean = False)
        If _Zalogowano Then
            _Zalogowano = False
            Module_Form_Status.Form_Status_Dodaj_Opis("Wylogowano z Optimy.")
        End If
    End Sub
End Module
