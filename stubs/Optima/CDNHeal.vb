' Stand-in for the Optima host: CDNHeal, counterparties and the dictionaries a VAT entry points at.
Namespace Global.CDNHeal

    ''' <summary>
    ''' Counterparties and the currency, payment-form and category records stand on rows of the
    ''' company database. Wczytaj copies a CDN.Kontrahenci row into the properties and the nested
    ''' address and NIP objects. Zapisz refuses an empty or taken code, writes the properties back,
    ''' and writes the currency code and category IDs only when they are set. SprawdzNIP checks a
    ''' tax number from its text alone, without reading the database.
    ''' </summary>
    Public Interface IKontrahent
        Property NipE As String
    End Interface

    Public Class Kontrahent
        Inherits CDNBase.Rekord
        Implements IKontrahent

        Public Property Akronim As String = ""
        Public Property GLN As String = ""
        Public Property NipE As String = "" Implements IKontrahent.NipE
        Public Property Nazwa1 As String = ""
        Public Property Nazwa2 As String = ""
        Public Property Nazwa3 As String = ""
        Public Property Finalny As Integer
        Public Property Export As Integer
        Public Property KrajISO As String = ""
        Public Property Telefon As String = ""
        Public Property Telefon2 As String = ""
        Public Property Email As String = ""
        Public Property DokumentTozsamosci As String = ""
        Public Property Waluta As Waluta
        Public Property Kategoria As Kategoria
        Public Property KategoriaZak As Kategoria
        Public ReadOnly Property Adres As New Adres
        Public ReadOnly Property NumerNIP As New NumerNIP

        Public Sub New()
            MyBase.New("CDN.Kontrahenci")
        End Sub

        Friend Overrides Sub Wczytaj(w As DataRow)
            MyBase.Wczytaj(w)
            Akronim = w("Knt_Kod") : GLN = w("Knt_GLN") : NipE = w("Knt_Nip") : NumerNIP.NIPKraj = w("Knt_NipKraj")
            Nazwa1 = w("Knt_Nazwa1") : Nazwa2 = w("Knt_Nazwa2") : Nazwa3 = w("Knt_Nazwa3")
            Finalny = w("Knt_Finalny") : Export = w("Knt_Export") : KrajISO = w("Knt_KrajISO")
            Adres.Ulica = w("Knt_Ulica") : Adres.KodPocztowyZKreska = w("Knt_KodPocztowy") : Adres.Miasto = w("Knt_Miasto")
            Adres.Kraj = w("Knt_Kraj") : Adres.Dodatkowe = w("Knt_Dodatkowe")
            Telefon = w("Knt_Telefon") : Telefon2 = w("Knt_Telefon2") : Email = w("Knt_Email") : DokumentTozsamosci = w("Knt_DokumentTozsamosci")
        End Sub

        ''' <summary>
        ''' Refuses an empty code and a code that another counterparty has.
        ''' </summary>
        Friend Overrides Sub Zapisz(w As DataRow)
            If Akronim.Trim = "" Then Throw New Exception("Kontrahent musi mieć akronim.")
            If w.Table.Select("Knt_Kod = '" & Akronim.Replace("'", "''") & "' AND Knt_KntId <> " & w(0)).Length > 0 Then
                Throw New Exception("Kontrahent o akronimie " & Akronim & " już istnieje.")
            End If
            w("Knt_Kod") = Akronim : w("Knt_GLN") = GLN : w("Knt_Nip") = NipE : w("Knt_NipKraj") = NumerNIP.NIPKraj
            w("Knt_Nazwa1") = Nazwa1 : w("Knt_Nazwa2") = Nazwa2 : w("Knt_Nazwa3") = Nazwa3
            w("Knt_Finalny") = Finalny : w("Knt_Export") = Export : w("Knt_KrajISO") = KrajISO
            w("Knt_Ulica") = Adres.Ulica : w("Knt_KodPocztowy") = Adres.KodPocztowyZKreska : w("Knt_Miasto") = Adres.Miasto
            w("Knt_Kraj") = Adres.Kraj : w("Knt_Dodatkowe") = Adres.Dodatkowe
            w("Knt_Telefon") = Telefon : w("Knt_Telefon2") = Telefon2 : w("Knt_Email") = Email : w("Knt_DokumentTozsamosci") = DokumentTozsamosci
            If Waluta IsNot Nothing Then w("Knt_Waluta") = Waluta.Kod
            If Kategoria IsNot Nothing Then w("Knt_KatID") = Kategoria.ID
            If KategoriaZak IsNot Nothing Then w("Knt_KatZakID") = KategoriaZak.ID
        End Sub
    End Class

    Public Class KontrahentClass
        Inherits Kontrahent
    End Class

    Public Class Adres
        Public Property Ulica As String = ""
        Public Property KodPocztowyZKreska As String = ""
        Public Property Miasto As String = ""
        Public Property Kraj As String = ""
        Public Property Dodatkowe As String = ""
    End Class

    Public Class NumerNIP
        Public Property NIPKraj As String = ""

        ''' <summary>
        ''' 0 for an invalid NIP: a Polish one (country "" or "PL") needs ten digits with a valid
        ''' check digit, any other needs to be non-empty.
        ''' </summary>
        Public Function SprawdzNIP(Kraj As String, NIP As String) As Integer
            Dim nr As String = (NIP & "").Replace("-", "").Replace(" ", "")
            Dim kod As String = (Kraj & "").Trim.ToUpper
            If kod <> "" And kod <> "PL" Then Return If(nr <> "", 1, 0)
            If nr.Length <> 10 OrElse Not nr.All(Function(c) Char.IsDigit(c)) Then Return 0
            Dim wagi() As Integer = {6, 5, 7, 2, 3, 4, 5, 6, 7}
            Dim suma As Integer = 0
            For i As Integer = 0 To 8
                suma += wagi(i) * Val(nr(i))
            Next
            Return If(suma Mod 11 = Val(nr(9)), 1, 0)
        End Function
    End Class

    Public Class Waluta
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("CDN.Waluty")
        End Sub
    End Class

    Public Class FormaPlatnosci
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("CDN.FormyPlatnosci")
        End Sub
    End Class

    Public Class Kategoria
        Inherits CDNBase.Rekord
        Public Sub New()
            MyBase.New("CDN.Kategorie")
        End Sub
    End Class
End Namespace
