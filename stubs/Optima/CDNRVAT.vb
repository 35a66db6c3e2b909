' Stand-in for the Optima host: CDNRVAT, an entry of the VAT register with its elements and
' attributes; on Save it becomes a CDN.VatNag row numbered in its register.
Imports System.Globalization

Namespace Global.CDNRVAT

    ''' <summary>
    ''' An entry of the VAT register that becomes a CDN.VatNag row on save. Zapisz gives a row that
    ''' has no identifier yet the register name, a slash, and the count of rows whose VaN_Rejestr
    ''' matches plus one, so two such rows in "ZAKUP" give "ZAKUP/3". It then copies the header and
    ''' saves each element, attribute and analytic line, stamped with the row's first column as
    ''' their VaNID. The three recordsets are built from the dimension tables and the element
    ''' amounts, and a zero net or gross is derived from the other two amounts.
    ''' </summary>
    Public Class VAT
        Inherits CDNBase.Rekord
        Implements CDNOSAY.IDokumentWymiarowany

        Public Property Podmiot As CDNHeal.Kontrahent
        Public Property NipE As String = ""
        Public ReadOnly Property PodAdres As New CDNHeal.Adres
        Public Property JPK_FA As Integer
        Public Property Dokument As String = ""
        Public Property Typ As Integer
        Public Property Rejestr As String = ""
        Public Property DataZap As Date
        Public Property DataOpe As Date
        Public Property DataWys As Date
        Public Property Termin As Date
        Public Property RozliczacVAT As Integer = 1
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public Property Waluta As CDNHeal.Waluta
        Public Property WalutaDoVAT As CDNHeal.Waluta
        Public Property WalutaOSS As CDNHeal.Waluta
        Public Property KodKrajuOSS As String = ""
        Public Property Export As Integer
        Public Property Kategoria As CDNHeal.Kategoria
        Public Property KategoriaOpis As String = ""
        Public Property KursL As Double = 1
        Public Property KursM As Double = 1
        Public Property Korekta As Integer
        Public Property KorektaDo As String = ""
        Public ReadOnly Property Elementy As New VATElementy
        Public ReadOnly Property Atrybuty As New AtrybutyVAT
        Public ReadOnly Property OpisAnalityczyCollection As New CDNOSAY.OpisyAnalityczne Implements CDNOSAY.IDokumentWymiarowany.OpisAnalityczyCollection

        Public Sub New()
            MyBase.New("CDN.VatNag")
        End Sub

        ''' <summary>
        ''' The stand-in keeps no exchange-rate table: the rates stay as they are.
        ''' </summary>
        Public Sub PrzeliczPoZmianieWaluty(Pole As String)
        End Sub

        ''' <summary>
        ''' "" when no saved entry has this document number and counterparty, else the saved ones.
        ''' </summary>
        Public Function SprawdzDuplikatVATEx(Tryb As Integer) As String
            Dim podmiotID As Integer = If(Podmiot Is Nothing, 0, Podmiot.ID)
            Dim duplikaty = From w As DataRow In CDNBase.Baza.Dane.Tables("CDN.VatNag").Select("VaN_Dokument = '" & Dokument.Replace("'", "''") & "' AND VaN_PodID = " & podmiotID)
                            Select w("VaN_IdentKsieg") & " (" & w("VaN_Dokument") & ")"
            Return String.Join(", ", duplikaty)
        End Function

        Friend Overrides Sub Zapisz(w As DataRow)
            If w("VaN_IdentKsieg").ToString = "" Then
                w("VaN_IdentKsieg") = Rejestr & "/" & (w.Table.Select("VaN_Rejestr = '" & Rejestr.Replace("'", "''") & "'").Length + 1)
            End If
            w("VaN_Rejestr") = Rejestr : w("VaN_Typ") = Typ : w("VaN_Dokument") = Dokument
            w("VaN_DataZap") = DataZap : w("VaN_DataOpe") = DataOpe : w("VaN_DataWys") = DataWys : w("VaN_Termin") = Termin
            If Podmiot IsNot Nothing Then
                w("VaN_PodID") = Podmiot.ID
                w("VaN_PodNazwa1") = Podmiot.Nazwa1 : w("VaN_PodNazwa2") = Podmiot.Nazwa2 : w("VaN_PodNazwa3") = Podmiot.Nazwa3
            End If
            w("VaN_PodNip") = NipE : w("VaN_PodDodatkowe") = PodAdres.Dodatkowe
            If FormaPlatnosci IsNot Nothing Then w("VaN_FPlID") = FormaPlatnosci.ID
            If Waluta IsNot Nothing Then w("VaN_Waluta") = Waluta.Kod
            If Kategoria IsNot Nothing Then w("VaN_KatID") = Kategoria.ID
            w("VaN_KodKrajuOSS") = KodKrajuOSS : w("VaN_Export") = Export : w("VaN_KategoriaOpis") = KategoriaOpis
            w("VaN_Korekta") = Korekta : w("VaN_KorektaDo") = KorektaDo : w("VaN_RozliczacVAT") = RozliczacVAT : w("VaN_JPK_FA") = JPK_FA
            w("VaN_KursL") = KursL : w("VaN_KursM") = KursM
            For Each e As VATElement In Elementy
                e.VaNID = w(0)
                CDNBase.Baza.Zapisz(e)
            Next
            For Each a As AtrybutVAT In Atrybuty
                a.VaNID = w(0)
                CDNBase.Baza.Zapisz(a)
            Next
            For Each o As CDNOSAY.OpisAY In OpisAnalityczyCollection
                o.VaNID = w(0)
                CDNBase.Baza.Zapisz(o)
            Next
        End Sub

        Public ReadOnly Property DefinicjaOpisuAnalitycznego As ADODB.Recordset Implements CDNOSAY.IDokumentWymiarowany.DefinicjaOpisuAnalitycznego
            Get
                Dim t As New DataTable
                t.Columns.Add("Pozycja")
                For Each w As DataRow In CDNBase.Baza.Dane.Tables("CDN.Wymiary").Rows
                    t.Columns.Add(w("Wyy_Kod").ToString)
                Next
                Return New ADODB.Recordset(t)
            End Get
        End Property

        ''' <summary>
        ''' Keys "VaT/Lp/Netto,amount" (and KwotaVAT, Brutto) for each element, then "VaN/0/Netto" (and
        ''' KwotaVAT, Brutto) for the document's totals.
        ''' </summary>
        Public ReadOnly Property WartosciPozycjiWymiaruAnalitycznego As ADODB.Recordset Implements CDNOSAY.IDokumentWymiarowany.WartosciPozycjiWymiaruAnalitycznego
            Get
                Dim t As New DataTable
                t.Columns.Add("Key")
                For Each e As VATElement In Elementy
                    t.Rows.Add("VaT/" & e.Lp & "/Netto," & e.Netto_Wyliczone.ToString(CultureInfo.InvariantCulture))
                    t.Rows.Add("VaT/" & e.Lp & "/KwotaVAT," & e.VAT.ToString(CultureInfo.InvariantCulture))
                    t.Rows.Add("VaT/" & e.Lp & "/Brutto," & e.Brutto_Wyliczone.ToString(CultureInfo.InvariantCulture))
                Next
                For Each typ As String In {"Netto", "KwotaVAT", "Brutto"}
                    t.Rows.Add("VaN/0/" & typ)
                Next
                Return New ADODB.Recordset(t)
            End Get
        End Property

        Public Function WartosciWymiaruAnalitycznego_all(Kod As String) As ADODB.Recordset Implements CDNOSAY.IDokumentWymiarowany.WartosciWymiaruAnalitycznego_all
            Dim t As New DataTable
            t.Columns.Add("WyyID")
            t.Columns.Add("KeyValue")
            t.Columns.Add("Description1")
            For Each wymiar As DataRow In CDNBase.Baza.Dane.Tables("CDN.Wymiary").Select("Wyy_Kod = '" & Kod.Replace("'", "''") & "'")
                For Each w As DataRow In CDNBase.Baza.Dane.Tables("CDN.WymiaryWartosci").Select("WyW_WyyID = " & wymiar("Wyy_WyyID"))
                    t.Rows.Add(w("WyW_WyyID"), w("WyW_WyWID"), w("WyW_Opis"))
                Next
            Next
            Return New ADODB.Recordset(t)
        End Function
    End Class

    Public Class VATElementy
        Inherits List(Of VATElement)

        Public Function AddNew() As VATElement
            Dim e As New VATElement With {.Lp = Count + 1}
            Add(e)
            Return e
        End Function
    End Class

    Public Class VATElement
        Inherits CDNBase.Rekord

        Friend Lp As Integer
        Friend VaNID As Integer
        Public Property Kategoria As CDNHeal.Kategoria
        Public Property Kategoria2 As CDNHeal.Kategoria
        Public Property KatOpis As String = ""
        Public Property Kat2Opis As String = ""
        Public Property Odliczenia As Integer
        Public Property RodzajZakupu As Integer
        Public Property Stawka As Double
        Public Property Flaga As Integer
        Public Property Netto As Decimal
        Public Property VAT As Decimal
        Public Property Brutto As Decimal

        Public Sub New()
            MyBase.New("CDN.VatTab")
        End Sub

        Friend ReadOnly Property Netto_Wyliczone As Decimal
            Get
                Return If(Netto = 0, Brutto - VAT, Netto)
            End Get
        End Property

        Friend ReadOnly Property Brutto_Wyliczone As Decimal
            Get
                Return If(Brutto = 0, Netto + VAT, Brutto)
            End Get
        End Property

        Friend Overrides Sub Zapisz(w As DataRow)
            w("VaT_VaNID") = VaNID : w("VaT_Lp") = Lp
            If Kategoria IsNot Nothing Then w("VaT_KatID") = Kategoria.ID
            If Kategoria2 IsNot Nothing Then w("VaT_Kat2ID") = Kategoria2.ID
            w("VaT_KatOpis") = KatOpis : w("VaT_Kat2Opis") = Kat2Opis : w("VaT_Stawka") = Stawka : w("VaT_Flaga") = Flaga
            w("VaT_Netto") = Netto_Wyliczone : w("VaT_VAT") = VAT : w("VaT_Brutto") = Brutto_Wyliczone
            w("VaT_Odliczenia") = Odliczenia : w("VaT_RodzajZakupu") = RodzajZakupu
        End Sub
    End Class

    Public Class AtrybutyVAT
        Inherits List(Of AtrybutVAT)

        Public Function AddNew() As AtrybutVAT
            Dim a As New AtrybutVAT
            Add(a)
            Return a
        End Function
    End Class

    Public Class AtrybutVAT
        Inherits CDNBase.Rekord

        Friend VaNID As Integer
        Public Property DeAID As Integer
        Public Property WartoscTxt As String = ""

        Public Sub New()
            MyBase.New("CDN.DokAtrybuty")
        End Sub

        Friend Overrides Sub Zapisz(w As DataRow)
            w("DAt_VaNID") = VaNID : w("DAt_DeAID") = DeAID : w("DAt_WartoscTxt") = WartoscTxt
        End Sub
    End Class
End Namespace
