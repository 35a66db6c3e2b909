' Stand-in for the Optima host: CDNBase, the application, its login and sessions, and the
' collections that a session's CreateObject hands out.
Namespace Global.CDNBase

    Public Class Application

        ''' <summary>
        ''' Throws when the company, the operator or the password is not in the company database.
        ''' </summary>
        Public Function Login(Operator_Kod As String, Haslo As String, Firma As String) As Login
            If Baza.Dane.Tables("CDN.Firmy").Select("Fir_Nazwa = '" & Firma.Replace("'", "''") & "'").Length = 0 Then
                Throw New Exception("Nie ma firmy: " & Firma)
            End If
            Dim operatorzy() As DataRow = Baza.Dane.Tables("CDN.Operatorzy").Select("Ope_Kod = '" & Operator_Kod.Replace("'", "''") & "'")
            If operatorzy.Length = 0 OrElse operatorzy(0)("Ope_Haslo").ToString <> Haslo Then
                Throw New Exception("Błędny operator lub hasło: " & Operator_Kod)
            End If
            Return New Login
        End Function
    End Class

    Public Class Login
        Public Function CreateSession() As AdoSession
            Return New AdoSession
        End Function
    End Class

    ''' <summary>
    ''' Holds every object it hands out; Save writes them all to the company database and its file.
    ''' </summary>
    Public Class AdoSession
        Friend ReadOnly Obiekty As New List(Of Rekord)

        Public Function CreateObject(ProgId As String) As Object
            Select Case ProgId
                Case "CDN.Kontrahenci" : Return New Kolekcja(Me, Function() New CDNHeal.KontrahentClass)
                Case "CDN.RejestryVat" : Return New Kolekcja(Me, Function() New CDNRVAT.VAT)
                Case "CDN.FormyPlatnosci" : Return New Kolekcja(Me, Function() New CDNHeal.FormaPlatnosci)
                Case "CDN.Waluty" : Return New Kolekcja(Me, Function() New CDNHeal.Waluta)
                Case "CDN.Kategorie" : Return New Kolekcja(Me, Function() New CDNHeal.Kategoria)
                Case "CDN.DefAtrybuty" : Return New Kolekcja(Me, Function() New Rekord("CDN.DefAtrybuty"))
                Case "CDN.TypyKursowWalut" : Return New Kolekcja(Me, Function() New Rekord("CDN.TypyKursowWalut"))
            End Select
            Throw New ArgumentException("Nieznany obiekt: " & ProgId)
        End Function

        Public Sub Save()
            For Each o As Rekord In Obiekty
                Baza.Zapisz(o)
            Next
            Baza.Zapisz_Plik()
        End Sub
    End Class

    Public Class Kolekcja
        Private ReadOnly Sesja As AdoSession
        Private ReadOnly Nowy As Func(Of Rekord)

        Friend Sub New(sesja As AdoSession, nowy As Func(Of Rekord))
            Me.Sesja = sesja
            Me.Nowy = nowy
        End Sub

        ''' <summary>
        ''' The first row matching the filter, as an object of the session; throws when none matches.
        ''' </summary>
        Public Function Item(Filtr As String) As Object
            Dim o As Rekord = Nowy()
            Dim wiersze() As DataRow = Baza.Dane.Tables(o.Tabela).Select(Filtr)
            If wiersze.Length = 0 Then Throw New Exception("Nie odnaleziono obiektu: " & Filtr)
            o.Wczytaj(wiersze(0))
            Sesja.Obiekty.Add(o)
            Return o
        End Function

        Public Function AddNew() As Object
            Dim o As Rekord = Nowy()
            Sesja.Obiekty.Add(o)
            Return o
        End Function
    End Class
End Namespace

Namespace Global.CDNHlmn
    ''' <summary>
    ''' Stand-in for the host's trade documents; the program only declares a field of this type.
    ''' </summary>
    Public Class DokumentyHaMag
    End Class
End Namespace
