''' <summary>
''' Tests contractor creation through `Module_OPT`. The constructor starts the program and logs in
''' on the window thread before any test runs. `Dodaj` fixes the address, contact and country fields
''' and varies only the flags, code, NIP and name.
''' </summary>
Public Class TestyKontrahentow

    Public Sub New()
        Nowe_Srodowisko()
        Uruchom()
        W_Oknie(Sub() JK_Module_Optima.JK_CDN_Logowanie_OPT("KB;HA", Nothing, New CDNBase.Application, Module_OPT.JK_OPT_Login, False))
    End Sub

    Private Shared Function Dodaj(nieokreslony As Boolean, dodatkowe As Boolean, akronim As String, nip As String, nazwa As String) As CDNHeal.Kontrahent
        Return Module_OPT.JK_OPT_Dodaj_KNT(nieokreslony, dodatkowe, "piętro 2", akronim, "", nip, nazwa, "00-950", "Warszawa", "Prosta 5", "22 111", "", "a@b.example", "", "Polska")
    End Function

    <Fact>
    Public Sub Dodanie_kontrahenta_zapisuje_go_z_nazwa_w_trzech_polach()
        ' The 101-character name is split into 50-character pieces. Nazwa2 holds the fifty b's and
        ' Nazwa3 the final "c".
        Dim nazwa As String = New String("a"c, 50) & New String("b"c, 50) & "c"
        ' A NIP written with dashes becomes the code 7770000206.
        Dim kontrahent As CDNHeal.Kontrahent = Dodaj(False, False, "", "777-000-02-06", nazwa)
        Dim w As DataRow = Wiersze("Knt_KntId, Knt_Nazwa2, Knt_Nazwa3, Knt_Miasto", "CDN.Kontrahenci", "Knt_Kod = '7770000206'").Single
        Assert.Equal(kontrahent.ID, w("Knt_KntId"))
        Assert.Equal({New String("b"c, 50), "c", "Warszawa"}, {w("Knt_Nazwa2"), w("Knt_Nazwa3"), w("Knt_Miasto")})
    End Sub

    <Fact>
    Public Sub Bledny_brak_NIP_lub_wybor_daja_wypelnionego_nieokreslonego()
        Dim liczba_kontrahentow As Integer = Wiersze("Knt_Kod", "CDN.Kontrahenci").Length
        ' A NIP failing its check, a blank NIP, or the flag set to True each return the
        ' placeholder contractor, filled with the passed address.
        For Each kontrahent As CDNHeal.Kontrahent In {Dodaj(False, False, "X", "1234567890", "Zły NIP"), Dodaj(False, False, "X", " ", "Bez NIP"), Dodaj(True, False, "X", "", "Wybrany")}
            Assert.Equal("!NIEOKREŚLONY!", kontrahent.Akronim)
            Assert.Equal("Prosta 5", kontrahent.Adres.Ulica)
        Next
        ' With the second flag also set, the returned object carries the passed name.
        Assert.Equal("Wybrany", Dodaj(True, True, "X", "", "Wybrany").Nazwa1)
        ' The street comes back empty rather than "Prosta 5", so each call overwrites the
        ' placeholder's address fields.
        Dim inny As CDNHeal.Kontrahent = Module_OPT.JK_OPT_Uzyj_KNT_Nieokreslony(True, "piętro 2", "", "", "", "Inny", "", "", "", "", "", "", "", "")
        Assert.Equal({"piętro 2", ""}, {inny.Adres.Dodatkowe, inny.Adres.Ulica})
        ' None of these calls adds a contractor row.
        Assert.Equal(liczba_kontrahentow, Wiersze("Knt_Kod", "CDN.Kontrahenci").Length)
        Assert.Contains("Błędny NIP: 1234567890", Log())
    End Sub
End Class
