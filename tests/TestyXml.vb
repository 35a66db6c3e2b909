Imports JK_Bibliotekax_4.JK_Struktury

Public Class TestyXml

    Public Sub New()
        Nowe_Srodowisko()
    End Sub

    ''' <summary>
    ''' Parses on the window thread into a fresh shared `___Dokumenty`. The result is passed back
    ''' through locals because a lambda cannot use a ByRef parameter.
    ''' </summary>
    Private Shared Function Wczytaj(tekst As String, ByRef dokumenty As Dokumenty_VAT_Class) As Boolean
        Dim wynik As Boolean
        Dim wczytane As Dokumenty_VAT_Class = Nothing
        W_Oknie(Sub()
                    GenerujDokumenty.___Dokumenty = New Dokumenty_VAT_Class
                    wynik = Module_Wczytaj_Plik_JK_XML_rVAT.Wczytaj_Plik_JK_XML_rVAT(tekst, GenerujDokumenty.___Dokumenty)
                    wczytane = GenerujDokumenty.___Dokumenty
                End Sub)
        dokumenty = wczytane
        Return wynik
    End Function

    <Fact>
    Public Sub Reguly_elementow_dokumentu()
        Dim wynik As Dokumenty_VAT_Class = Nothing
        ' The lowercase element name must still be accepted. Values arrive with spaces, prefixes
        ' and odd casing to test their normalization.
        Assert.True(Wczytaj(Dokumenty("<Dokument><nrdokumentu>FS/9</nrdokumentu><TypDokumentu>fs</TypDokumentu><Typ_NB>1</Typ_NB>" &
            "<KorektaDo>FS/1</KorektaDo><Korekta>0</Korekta><JPK_kod>TP</JPK_kod><Waluta_Kurs>4.2875</Waluta_Kurs><DataOpe>2026-12-05</DataOpe>" &
            "<Platnik><Akronim>A</Akronim><Kod>B</Kod><NipE>DE 123-456</NipE><Nazwa1>Jeden </Nazwa1><Nazwa2>Dwa</Nazwa2><Kategoria_Kod> </Kategoria_Kod></Platnik>" &
            "<Pozycje><Pozycja><Cena>12.50</Cena><Stawka>23.00</Stawka><GTU>GTU_01</GTU><RodzajZakupu>xyz</RodzajZakupu><Odliczenia>Nie_odliczac_Vat</Odliczenia>" &
            "<Wymiary><Wymiar><WymiarID>2</WymiarID><Wartosc>Handel</Wartosc></Wymiar></Wymiary></Pozycja>" &
            "<Pozycja><Cena>1</Cena><GTU>gtu_01 </GTU><RodzajZakupu>paliwo</RodzajZakupu></Pozycja></Pozycje></Dokument>"), wynik))
        Dim d As Dokument_VAT_Class = wynik.Dokumenty_VAT.Single
        ' "DE 123-456" splits into country DE and digits 123456. Kod wins over Akronim, the two
        ' names are joined after trimming, and a blank category becomes empty.
        Assert.Equal({"FS/9", "B", "DE", "123456", "Jeden Dwa", ""}, {d.NrDokumentu, d.Podmiot.Kod, d.Podmiot.Nip_Kraj, d.Podmiot.Nip, d.Podmiot.Nazwa, d.Podmiot.Kategoria})
        ' A lowercase fs gives a sale register, and the document counts as a correction despite
        ' Korekta 0, since KorektaDo is given.
        Assert.Equal(Dokument_VAT_Class._TypRejestru.Sprzedaz, d.TypRejestru)
        Assert.Equal(_Tak_Nie.Tak, d.Korekta)
        Assert.Equal(4.2875, d.KursLicznik)
        Assert.Equal(5, d.DataOperacji.Day)
        ' The GTU code appears twice; "gtu_01 " merges with GTU_01, leaving two codes.
        Assert.Equal({"TP", "GTU_01"}, d.JPK_Kody.Select(Function(k) k.Kod))
        Dim p As Dokument_VAT_Class.Pozycja = d.Pozycje(0)
        ' With Typ_NB 1 the price lands in gross, and net stays 0.
        Assert.Equal({12.5, 0}, {p.Brutto_Wal, p.Netto_Wal})
        Assert.Equal("23", p.StawkaVAT)
        ' An unknown kind "xyz" falls back to uslugi, and Nie_odliczac_Vat maps to Zadne.
        Assert.Equal(Dokument_VAT_Class.Pozycja._RodzajZakupu.uslugi, p.RodzajZakupu)
        Assert.Equal(Dokument_VAT_Class.Pozycja._Odliczenia.Zadne, p.Odliczenia)
        Assert.Equal("2 Handel", p.Wymiary.Single.ID & " " & p.Wymiary.Single.Wartosc)
        Assert.Equal(Dokument_VAT_Class.Pozycja._RodzajZakupu.paliwo, d.Pozycje(1).RodzajZakupu)
    End Sub

    <Fact>
    Public Sub Blad_w_dokumencie_odrzuca_go_a_wczesniejsze_zostaja()
        Dim wynik As Dokumenty_VAT_Class = Nothing
        ' Document 2 fails, so the call returns False. Document 1 stays and document 3 is never
        ' added.
        Assert.False(Wczytaj(Dokumenty(Dokument(1), Dokument(2, "<Platnik><Finalny>tak</Finalny></Platnik>"), Dokument(3)), wynik))
        Assert.Equal("FZ/1", wynik.Dokumenty_VAT.Single.NrDokumentu)
        Assert.Contains("[C] Błąd!:", Log())
    End Sub
End Class
