' Replaces the maker's shared library JK_Bibliotekax_4 (not to be had): the documents read from XML.
' Texts start as "" and nested objects exist, since the readers trim and read them unchecked.
Public NotInheritable Class JK_Struktury

    Public Enum _Tak_Nie
        Nie = 0
        Tak = 1
    End Enum

    Public Enum Dokument_Typ_NB_Enum
        Netto = 0
        Brutto = 1
    End Enum

    Public Enum RodzajTransakcji_Enum
        Krajowa = 0
        Eksport = 1
        Wewnatrzunijna = 2
        Pozaunijna = 3
        OSS = 4
    End Enum

    Public Enum StawkaVAT_Flaga_Enum
        Zwolniona = 1
        Opodatkowana = 2
        Nie_Podlega = 4
    End Enum

    Public Class Adresy_Class
        Public Class Adres
            Public Kraj As String = ""
            Public Miasto As String = ""
            Public KodPocztowy As String = ""
            Public Ulica As String = ""
            Public Telefon As String = ""
            Public Email As String = ""
        End Class
    End Class

    Public Class Atrybuty_Class
        Public Class Atrybut
            Public Kod As String = ""
            Public Wartosc As String = ""
        End Class
    End Class

    Public Class JPK_Kod_Class
        Public Enum JPK_Kod_Typ_Enum
            Ogolny = 0
            GTU = 1
        End Enum

        Public Kod As String = ""
        Public Typ As JPK_Kod_Typ_Enum
    End Class

    Public Class Podmiot
        Public Enum Finalny_Enum
            Nie = 0
            Tak = 1
        End Enum

        Public Kod As String = ""
        Public Kategoria As String = ""
        Public Kategoria_Opis As String = ""
        Public Nazwa1 As String = ""
        Public Nazwa2 As String = ""
        Public Nazwa3 As String = ""
        Public Nip As String = ""
        Public Nip_Kraj As String = ""
        Public Finalny As Finalny_Enum
        Public Adres As New Adresy_Class.Adres
        Public KontaBankowe As New List(Of String)

        Public ReadOnly Property Nazwa As String
            Get
                Return Nazwa1 & Nazwa2 & Nazwa3
            End Get
        End Property

        Public Sub KontaBankowe_AddNew(Konto As String)
            KontaBankowe.Add(Konto)
        End Sub

        ''' <summary>
        ''' Without spaces and dashes; two leading letters become Nip_Kraj ("DE123" gives DE and 123).
        ''' </summary>
        Public Sub NIP_rozbij_na_NIP_i_kraj(Tekst As String)
            Dim nr As String = Tekst.Replace(" ", "").Replace("-", "").Trim
            If nr.Length > 2 AndAlso Char.IsLetter(nr(0)) AndAlso Char.IsLetter(nr(1)) Then
                Nip_Kraj = nr.Substring(0, 2).ToUpper
                Nip = nr.Substring(2)
            Else
                Nip_Kraj = ""
                Nip = nr
            End If
        End Sub
    End Class

    Public Class Dokument_VAT_Class
        Public Enum _TypRejestru
            Zakup = 1
            Sprzedaz = 2
        End Enum

        Public Class Pozycja
            Public Enum _RodzajZakupu
                towary = 1
                inne = 2
                srodki_trwale = 3
                srodki_transportu = 4
                nieruchomosci = 5
                uslugi = 6
                paliwo = 7
            End Enum

            Public Enum _Odliczenia
                Nie = 0
                Pelne = 1
                Zadne = 2
            End Enum

            Public Class Wymiar_Class
                Public ID As Integer
                Public Wartosc As String = ""
            End Class

            Public RodzajZakupu As _RodzajZakupu = _RodzajZakupu.towary
            Public Odliczenia As _Odliczenia
            Public Kategoria As String = ""
            Public Kategoria_Opis As String = ""
            Public Kategoria2 As String = ""
            Public Kategoria2_Opis As String = ""
            Public Netto_Wal As Double
            Public Brutto_Wal As Double
            Public VAT_Wal As Double
            Public StawkaVAT As String = ""
            Public StawkaVAT_Flaga As StawkaVAT_Flaga_Enum = StawkaVAT_Flaga_Enum.Opodatkowana
            Public Wymiary As New List(Of Wymiar_Class)

            Public Sub Wymiar_AddNew(Wymiar As Wymiar_Class)
                Wymiary.Add(Wymiar)
            End Sub
        End Class

        Public Podmiot As New Podmiot
        Public Identyfikator_Obcy_Dokumentu As String = ""
        Public NrDokumentu As String = ""
        Public TypRejestru As _TypRejestru
        Public Rejestr As String = ""
        Public Waluta As String = ""
        Public KursLicznik As Double = 1
        Public Typ_NB As Dokument_Typ_NB_Enum
        Public JPK_FA As _Tak_Nie
        Public JPK_Kody As New List(Of JPK_Kod_Class)
        Public DataZapisu As Date
        Public DataOperacji As Date
        Public DataWystawienia As Date
        Public DataKursu As Date
        Public Termin As Date
        Public Korekta As _Tak_Nie
        Public KorektaDo As String = ""
        Public FormaPlatnosci As String = ""
        Public RodzajTransakcji As RodzajTransakcji_Enum
        Public Czy_Rozliczac_VAT As Boolean?
        Public Atrybuty As New List(Of Atrybuty_Class.Atrybut)
        Public Pozycje As New List(Of Pozycja)

        Public Sub Pozycje_AddNew(Pozycja As Pozycja)
            Pozycje.Add(Pozycja)
        End Sub

        Public Sub JPK_Kody_AddNew(Kod As JPK_Kod_Class)
            JPK_Kody.Add(Kod)
        End Sub

        ''' <summary>
        ''' The index of the code, compared trimmed and upper-cased, or -1 when it is absent.
        ''' </summary>
        Public Function JPK_Kod_Odszukaj_By_Kod(Kod As String) As Integer
            Return JPK_Kody.FindIndex(Function(k) k.Kod.Trim.ToUpper = Kod.Trim.ToUpper)
        End Function
    End Class

    Public Class Dokumenty_VAT_Class
        Public Dokumenty_VAT() As Dokument_VAT_Class = {}

        Public Sub AddNew(Dokument As Dokument_VAT_Class)
            Dokumenty_VAT = Dokumenty_VAT.Concat({Dokument}).ToArray
        End Sub
    End Class
End Class
