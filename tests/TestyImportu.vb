''' <summary>
''' Tests the import end to end, on a fresh environment for each test. Each test prepares its inputs
''' before `Uruchom`: settings through `Ustaw`, XML files in the watched folder, or documents served
''' by a `Serwer_Api`. It then starts one action with `Wykonaj_Teraz` or `Generuj_Dokumenty` on the
''' window thread. Results are checked in three places: rows of the CDN tables, the reports the
''' program sends back to the API, and the log.
''' </summary>
Public Class TestyImportu

    Public Sub New()
        ' xUnit builds a new instance for every test, so each test starts from its own
        ' `Nowe_Srodowisko`.
        Nowe_Srodowisko()
    End Sub

    ''' <summary>
    ''' Reads every CDN.VatNag row with just the columns the tests compare. The `Single` and `Empty`
    ''' checks on it hold only because each environment starts with an empty register.
    ''' </summary>
    Private Shared Function Zapisy() As DataRow()
        Return Wiersze("VaN_VaNID, VaN_IdentKsieg, VaN_Dokument, VaN_PodID, VaN_PodNazwa1, VaN_FPlID", "CDN.VatNag")
    End Function

    <Fact>
    Public Sub Dokument_z_API_trafia_do_rejestru_i_wraca_raport_a_nastepne_dzialanie_nic_nie_dostaje()
        Using api As New Serwer_Api("tajny", Dokumenty(Dokument(501)))
            Uruchom()
            Wykonaj_Teraz()
            Dim zapis As DataRow = Zapisy().Single
            Assert.Equal("FZ/501", zapis("VaN_Dokument"))
            Assert.Equal(2, zapis("VaN_PodID"))
            ' The expected report is built from the written row's `VaN_IdentKsieg` and
            ' `VaN_VaNID`, because those values are only assigned during the import.
            Assert.Equal({"updateInvoice/501 {""accountingId"":""" & zapis("VaN_IdentKsieg") & """,""optimaNumber"":""" & zapis("VaN_VaNID") & """,""remarks"":null}"}, api.Raporty())
            ' A second action with the same server content must add no row and send no second
            ' report, so a reported document is not imported twice.
            Wykonaj_Teraz()
            Assert.Single(Zapisy())
            Assert.Single(api.Raporty())
        End Using
    End Sub

    <Fact>
    Public Sub Odrzucony_klucz_API_jest_w_logu_a_folder_i_tak_jest_czytany()
        Using api As New Serwer_Api("dobry", Dokumenty(Dokument(501)))
            ' The key here differs from the server's "dobry", so the API call fails with 401. The
            ' folder is still read: FZ/7 from a.xml is the only record, and API document 501 never
            ' arrives.
            Ustaw("ApiKey", "zly")
            Plik_Xml("a.xml", Dokumenty(Dokument(7)))
            Uruchom()
            Wykonaj_Teraz()
            Assert.Contains("(401)", Log())
            Assert.Equal("FZ/7", Zapisy().Single()("VaN_Dokument"))
        End Using
    End Sub

    <Fact>
    Public Sub Plik_z_folderu_daje_nowego_kontrahenta_pozycje_i_opisy_a_zly_plik_idzie_do_bledow()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dokumenty.xml"), Path.Combine(Folder, "xml", "dobry.xml"))
        ' The unclosed root element makes this file unparseable, while dobry.xml comes from the
        ' test output directory.
        Plik_Xml("zly.xml", "<Dokumenty><Dokument>")
        Uruchom()
        ' Calls the generation directly on the window thread and checks the final status text.
        W_Oknie(Sub()
                    GenerujDokumenty.Generuj_Dokumenty()
                    Assert.Equal("Koniec generowania.", Okno.TSL_Status.Text)
                End Sub)
        ' Parsed files are moved to wczytane and unparseable ones to bledne.
        Assert.True(File.Exists(Path.Combine(Folder, "wczytane", "dobry.xml")))
        Assert.True(File.Exists(Path.Combine(Folder, "bledne", "zly.xml")))
        Dim beta As DataRow = Wiersze("Knt_KntId, Knt_Nip, Knt_KatID", "CDN.Kontrahenci", "Knt_Kod = 'BETA'").Single
        ' The new contractor's NIP is stored with its country prefix, and its category must be 1.
        Assert.Equal({"PL7770000206", "1"}, {beta("Knt_Nip").ToString, beta("Knt_KatID").ToString})
        Dim zapis As DataRow = Zapisy().Single
        Assert.Equal(beta("Knt_KntId"), zapis("VaN_PodID"))
        Assert.Equal(2, zapis("VaN_FPlID"))
        ' Each position row is joined as net, VAT, gross, so 100+23=123 and 50+4=54.
        Assert.Equal({"100 23 123", "50 4 54"},
                     Wiersze("VaT_Netto, VaT_VAT, VaT_Brutto", "CDN.VatTab", "VaT_VaNID = " & zapis("VaN_VaNID")).Select(Function(w) String.Join(" ", w.ItemArray)))
        ' Descriptions are keyed by position number and value kind. The second position carries
        ' only its DZIAL dimension, and both rows have percent 100.
        Assert.Equal({"VaT/1/Netto,100 PROJEKT=1;DZIAL=3 100", "VaT/2/Netto,50 DZIAL=4 100"},
                     Wiersze("OPA_Pozycja, OPA_Wartosci, OPA_Procent", "CDN.OpisAnalit").Select(Function(w) String.Join(" ", w.ItemArray)))
        ' The unknown payment form is only logged. The document is still written, with `VaN_FPlID`
        ' 2.
        Assert.Contains("Brak w Optimie formy płatności: czek", Log())
    End Sub

    <Fact>
    Public Sub Bez_opisow_analitycznych_wymiary_sa_pomijane()
        ' With descriptions switched off, the dimension in the position is ignored but the
        ' document is still saved.
        Ustaw("Używam Opisow Analitycznych", "Nie")
        Plik_Xml("a.xml", Dokumenty(Dokument(1, "<Pozycje><Pozycja><Cena>10</Cena><Vat>2.3</Vat><Stawka>23</Stawka><Wymiary><Wymiar><WymiarID>1</WymiarID><Wartosc>Budowa A</Wartosc></Wymiar></Wymiary></Pozycja></Pozycje>")))
        Uruchom()
        Wykonaj_Teraz()
        Assert.Single(Zapisy())
        Assert.Empty(Wiersze("OPA_Pozycja", "CDN.OpisAnalit"))
    End Sub

    <Fact>
    Public Sub Opis_pozycji_bez_klucza_o_jej_Lp_nie_dostaje_klucza_innej_pozycji()
        ' One element exists, so asking for position 2 must return an empty string rather than
        ' another position's value.
        Dim vat As New CDNRVAT.VAT
        vat.Elementy.AddNew()
        Assert.Equal("", New JK_OpisAnalityczny.OpisAnalityczny_class().WartoscPozycji_by_Typ_Lp(vat, JK_OpisAnalityczny.OpisAnalityczny_class.Typ_Pozycji_Opisu_Enum.Pozycja_Netto, 2))
    End Sub

    <Fact>
    Public Sub Kontrahent_po_kodzie_nowy_z_GLN_albo_nieokreslony()
        ' Document 1 matches an existing code and must go to ID 2. Document 2 has no NIP and must
        ' go to ID 1. Document 3 has a valid NIP and creates NOWY. Document 4 has no code, so its
        ' NipE becomes both the code and the GLN, with purchase category 3.
        Plik_Xml("a.xml", Dokumenty(
            Dokument(1, "<Platnik><Akronim>ALFA</Akronim><NipE>5260250274</NipE></Platnik>"),
            Dokument(2, "<Platnik><Akronim>NOWY</Akronim><Nazwa1>Bez NIP</Nazwa1></Platnik>"),
            Dokument(3, "<Platnik><Akronim>NOWY</Akronim><NipE>7770000206</NipE><Nazwa1>Bez kategorii</Nazwa1></Platnik>"),
            Dokument(4, "<Platnik><NipE>5901</NipE><Nazwa1>Sklep</Nazwa1><Kategoria_Kod>TOWARY</Kategoria_Kod></Platnik>")))
        Uruchom()
        Wykonaj_Teraz()
        Dim gln As DataRow = Wiersze("Knt_KntId, Knt_GLN, Knt_KatZakID", "CDN.Kontrahenci", "Knt_Kod = '5901'").Single
        Assert.Equal({"5901", "3"}, {gln("Knt_GLN").ToString, gln("Knt_KatZakID").ToString})
        Dim bez_kategorii As DataRow = Wiersze("Knt_KntId", "CDN.Kontrahenci", "Knt_Kod = 'NOWY'").Single
        Assert.Equal({"FZ/1 2 Alfa Sp. z o.o.", "FZ/2 1 Bez NIP", "FZ/3 " & bez_kategorii("Knt_KntId") & " Bez kategorii", "FZ/4 " & gln("Knt_KntId") & " Sklep"},
                     Zapisy().Select(Function(w) w("VaN_Dokument") & " " & w("VaN_PodID") & " " & w("VaN_PodNazwa1")))
    End Sub

    <Fact>
    Public Sub Duplikat_i_dokument_z_bledem_wracaja_z_uwagami()
        ' Quotes in the number test the JSON escaping inside the duplicate remark.
        Dim numer As String = "<NrDokumentu>FZ ""501""</NrDokumentu>"
        ' The currency X"Y does not exist, so 502 fails, while 501 arrives both from the API and
        ' from a.xml.
        Using api As New Serwer_Api("tajny", Dokumenty(Dokument(501, numer), Dokument(502, "<Waluta>X""Y</Waluta>")))
            Plik_Xml("a.xml", Dokumenty(Dokument(501, numer)))
            Uruchom()
            Wykonaj_Teraz()
            Assert.Equal("ZAKUP/1", Zapisy().Single()("VaN_IdentKsieg"))
            Dim raporty() As String = api.Raporty()
            ' There is one record but three reports: index 1 is the 502 failure and index 2 the
            ' 501 duplicate. Both carry accountingId as the string "null" and optimaNumber as JSON
            ' null.
            Assert.Equal(3, raporty.Length)
            Assert.Equal("updateInvoice/502 {""accountingId"":""null"",""optimaNumber"":null,""remarks"":""Błąd generowania zapisu VAT! Nie odnaleziono obiektu: WNa_Symbol=\u0027X\""Y\u0027""}", raporty(1))
            Assert.Equal("updateInvoice/501 {""accountingId"":""null"",""optimaNumber"":null,""remarks"":""Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): ZAKUP/1 (FZ \""501\"")""}", raporty(2))
        End Using
    End Sub

    <Fact>
    Public Sub Wersja_demo_pomija_dokumenty_po_10_dniu_i_konczy_na_dziesiatym()
        ' Only document 1 carries an operation day past the 10th; the other eleven use the
        ' default.
        Dim lista As New List(Of String) From {Dokument(1, "<DataOpe>2026-12-15</DataOpe>")}
        For id As Integer = 2 To 12
            lista.Add(Dokument(id))
        Next
        Plik_Xml("a.xml", Dokumenty(lista.ToArray))
        Uruchom()
        Wykonaj_Teraz()
        ' Range(2, 9) yields FZ/2 to FZ/10. Document 1 is skipped yet still counted, and
        ' processing stops at the tenth document, so FZ/11 and FZ/12 are not written.
        Assert.Equal(Enumerable.Range(2, 9).Select(Function(id) "FZ/" & id), Zapisy().Select(Function(w) w("VaN_Dokument").ToString))
        Assert.Contains("(FZ/1) został pominięty - wersja DEMO!", Log())
        Assert.Contains("Wersja DEMO przenosi max 10 dokumentów!", Log())
    End Sub

    <Fact>
    Public Sub Bledny_operator_nie_importuje_niczego_i_loguje_powod()
        ' An unknown operator makes the login fail, so a.xml stays in the xml folder and nothing
        ' is saved.
        Ustaw("Operator Optima", "NIKT")
        Plik_Xml("a.xml", Dokumenty(Dokument(1)))
        Uruchom()
        Wykonaj_Teraz()
        Assert.Contains("Błąd logowania do Optimy: Błędny operator lub hasło: NIKT", Log())
        Assert.True(File.Exists(Path.Combine(Folder, "xml", "a.xml")))
        Assert.Empty(Zapisy())
    End Sub
End Class
