' Picks or creates the contractor for a document through late-bound CDN COM objects.
' JK_OPT_Dodaj_KNT is the entry point. When it gets a non-empty NIP that passes the check, it adds
' a new contractor, saves the session and reads the record back by acronym. If the undetermined
' option is set, the NIP is blank or rejected, or any step throws, it falls back to
' JK_OPT_Uzyj_KNT_Nieokreslony instead. That function fetches the !NIEOKREŚLONY! contractor once,
' caches it in a module field and overwrites its name, contacts, identity document and address
' with the caller's data.
Imports CDNHlmn
Imports CDNHeal

Imports JK_Bibliotekax_4

Public Module Module_OPT
    ''' <summary>
    ''' Created when the module is first used. The session and login fields are untyped and
    ''' late-bound, and JK_OPT_Login must be set elsewhere before either function runs, since both
    ''' call CreateSession on it.
    ''' </summary>
    Public JK_OPT_Application As New CDNBase.Application
    Public JK_OPT_Sesja, JK_OPT_Login

    ''' <summary>
    ''' Holds the cached !NIEOKREŚLONY! contractor and stays Nothing until the first fallback.
    ''' </summary>
    Public JK_OPT_Nieokreslony = Nothing
    Public Function JK_OPT_Uzyj_KNT_Nieokreslony(ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _Akronim As String, ByVal _NIP_Kraj As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String, ByVal _Telefon1 As String, ByVal _Telefon2 As String, ByVal _eMail As String, ByVal _NumerPaszportu As String, ByVal _Kraj As String)

        Dim _Kontrahent_Domyslny As KontrahentClass
        ' The lookup runs only on the first call. Later calls reuse the cached object, so every
        ' fallback returns the same instance and overwrites what an earlier call wrote into it;
        ' nothing here saves it.
        If IsNothing(JK_OPT_Nieokreslony) = True Then JK_OPT_Nieokreslony = JK_OPT_Login.CreateSession.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & "!NIEOKREŚLONY!" & "'")
        _Kontrahent_Domyslny = JK_OPT_Nieokreslony


        _Kontrahent_Domyslny.NipE = _NIP.Replace(" ", "").Replace("-", "").Trim
        ' The name is split into 50-character slices. A 120-character name gives Nazwa1 characters
        ' 1–50, Nazwa2 51–100 and Nazwa3 101–120, anything past 150 is dropped, and a short name
        ' leaves Nazwa2 and Nazwa3 empty.
        _Kontrahent_Domyslny.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
        _Kontrahent_Domyslny.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
        _Kontrahent_Domyslny.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)

        _Kontrahent_Domyslny.Telefon = _Telefon1.Trim
        _Kontrahent_Domyslny.Telefon2 = _Telefon2.Trim
        _Kontrahent_Domyslny.Email = _eMail.Trim

        _Kontrahent_Domyslny.DokumentTozsamosci = _NumerPaszportu.Trim


        ' With the extra-address option, only Dodatkowe is filled and country, street, postcode and
        ' city are cleared; without it, Dodatkowe is cleared, so no earlier call's address stays.
        If _czy_Dodatkowe = True Then

            _Kontrahent_Domyslny.Adres.Dodatkowe = _Dodatkowe.Trim
            _Kontrahent_Domyslny.Adres.Kraj = ""
            _Kontrahent_Domyslny.Adres.Ulica = ""
            _Kontrahent_Domyslny.Adres.KodPocztowyZKreska = ""
            _Kontrahent_Domyslny.Adres.Miasto = ""

        Else

            _Kontrahent_Domyslny.Adres.Dodatkowe = ""
            _Kontrahent_Domyslny.Adres.Kraj = _Kraj.Trim
            _Kontrahent_Domyslny.Adres.Ulica = _Ulica.Trim
            _Kontrahent_Domyslny.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
            _Kontrahent_Domyslny.Adres.Miasto = _Miasto.Trim

        End If


        Return _Kontrahent_Domyslny

    End Function


    ''' <summary>
    ''' Returns either a newly saved contractor, when the NIP is present and passes the check, or
    ''' the shared undetermined one filled with the same data.
    ''' </summary>
    Public Function JK_OPT_Dodaj_KNT(ByVal _czy_Nieokreslony As Boolean, ByVal _czy_Dodatkowe As Boolean, ByVal _Dodatkowe As String, ByVal _Akronim As String, ByVal _NIP_Kraj As String, ByVal _NIP As String, ByVal _Nazwa As String, ByVal _KodPocztowy As String, ByVal _Miasto As String, ByVal _Ulica As String, ByVal _Telefon1 As String, ByVal _Telefon2 As String, ByVal _eMail As String, ByVal _NumerPaszportu As String, ByVal _Kraj As String)

        Dim _Kontrahent_Domyslny As KontrahentClass

        If _czy_Nieokreslony = True Then

            Form_Status_Dodaj_Opis("#PUżyję kontrahenta: !NIEOKREŚLONY!")
            _Kontrahent_Domyslny = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _Akronim, _NIP_Kraj, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica, _Telefon1, _Telefon2, _eMail, _NumerPaszportu, _Kraj)

        Else

            ' Spaces and hyphens are stripped, so "123-456 78 90" becomes "1234567890", and an
            ' input made only of them counts as no NIP.
            Dim _NIP_Czysty As String = _NIP.Replace(" ", "").Replace("-", "").Trim

            If _NIP_Czysty <> "" Then
                Try
                    Dim _Sesja = JK_OPT_Login.CreateSession
                    Dim _Kontrahenci = _Sesja.CreateObject("CDN.Kontrahenci")
                    _Kontrahent_Domyslny = _Kontrahenci.addNew

                    ' A check result of 0 is treated as an invalid NIP, and the record from addNew
                    ' is then dropped unsaved.
                    If _Kontrahent_Domyslny.NumerNIP.SprawdzNIP(_NIP_Kraj, _NIP_Czysty) = 0 Then
                        Form_Status_Dodaj_Opis("#PBłędny NIP: " & _NIP_Czysty & " !|Akronimem kontrahenta będzie: !NIEOKREŚLONY!")
                        _NIP_Czysty = ""
                        ' The fallback receives the original _NIP, not the cleared value, and
                        ' cleans it itself.
                        _Kontrahent_Domyslny = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _Akronim, _NIP_Kraj, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica, _Telefon1, _Telefon2, _eMail, _NumerPaszportu, _Kraj)

                    Else

                        ' A blank acronym is replaced by the cleaned NIP, so "  " gives
                        ' "1234567890"; a non-blank acronym is stored untrimmed.
                        _Kontrahent_Domyslny.Akronim = IIf(_Akronim.Trim <> "", _Akronim, _NIP_Czysty)
                        _Kontrahent_Domyslny.NipE = _NIP_Czysty
                        _Kontrahent_Domyslny.Finalny = 0
                        _Kontrahent_Domyslny.Nazwa1 = Mid(_Nazwa.Trim, 1, 50)
                        _Kontrahent_Domyslny.Nazwa2 = Mid(_Nazwa.Trim, 51, 50)
                        _Kontrahent_Domyslny.Nazwa3 = Mid(_Nazwa.Trim, 101, 50)

                        _Kontrahent_Domyslny.Telefon = _Telefon1.Trim
                        _Kontrahent_Domyslny.Telefon2 = _Telefon2.Trim
                        _Kontrahent_Domyslny.Email = _eMail.Trim

                        _Kontrahent_Domyslny.DokumentTozsamosci = _NumerPaszportu.Trim

                        ' The new record starts empty, so unlike the fallback only the chosen
                        ' address fields are filled and nothing needs clearing.
                        If _czy_Dodatkowe = True Then


                            _Kontrahent_Domyslny.Adres.Dodatkowe = _Dodatkowe.Trim

                        Else

                            _Kontrahent_Domyslny.Adres.Kraj = _Kraj.Trim
                            _Kontrahent_Domyslny.Adres.Ulica = _Ulica.Trim
                            _Kontrahent_Domyslny.Adres.KodPocztowyZKreska = _KodPocztowy.Trim
                            _Kontrahent_Domyslny.Adres.Miasto = _Miasto.Trim

                        End If

                        _Sesja.Save()
                        Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & _Nazwa.Trim & " , NIP: " & _NIP_Czysty)

                        ' After saving, the contractor is read back by acronym through a fresh
                        ' collection. Single quotes are doubled, so an acronym like O'Neil yields
                        ' the filter Knt_Kod='O''Neil'.
                        _Kontrahent_Domyslny = _Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & _Kontrahent_Domyslny.Akronim.Replace("'", "''") & "'")

                    End If

                Catch e As Exception

                    ' Any exception in the block, from session creation through the save and the
                    ' reload, ends here and falls back to the shared contractor.
                    Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & _Nazwa.Trim & " , NIP: " & _NIP_Czysty & "|Użyję kontrahenta: !NIEOKREŚLONY!")
                    _Kontrahent_Domyslny = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _Akronim, _NIP_Kraj, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica, _Telefon1, _Telefon2, _eMail, _NumerPaszportu, _Kraj)

                End Try

            Else

                Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta (brak NIP-u): " & _Nazwa.Trim & "|Użyję kontrahenta: !NIEOKREŚLONY!")

                _Kontrahent_Domyslny = JK_OPT_Uzyj_KNT_Nieokreslony(_czy_Dodatkowe, _Dodatkowe, _Akronim, _NIP_Kraj, _NIP, _Nazwa, _KodPocztowy, _Miasto, _Ulica, _Telefon1, _Telefon2, _eMail, _NumerPaszportu, _Kraj)

            End If

        End If

        Return _Kontrahent_Domyslny


    End Function


End Module
