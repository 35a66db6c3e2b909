' Stand-in that replaces the document API (the program's HTTP server for documents, which can't
' be had), built on HttpListener: POST .../xml serves the <Dokument> elements of the XML files in
' a folder, PUT .../updateInvoice/<IdDokumentu> records the report (a JSON body) in a reports file.
Module Program

    Private Klucz As String
    Private Folder As String
    Private PlikRaportow As String
    Private ReadOnly Zgloszone As New HashSet(Of String)
    Private ReadOnly Utf8 As New UTF8Encoding(False)

    Function Main(args() As String) As Integer
        If args.Length < 3 OrElse args.Length > 4 Then
            Console.Error.WriteLine("Użycie: DokumentyApi.exe <port> <ApiKey> <folder z plikami XML> [<plik raportów>]")
            Return 2
        End If
        Dim Port As Integer = CInt(args(0))
        Klucz = args(1)
        Folder = Path.GetFullPath(args(2))
        PlikRaportow = If(args.Length = 4, Path.GetFullPath(args(3)), Path.Combine(Folder, "raporty.txt"))
        WczytajZgloszenia()

        Dim Adres As String = "http://127.0.0.1:" & Port & "/"
        Dim Serwer As New HttpListener()
        Serwer.Prefixes.Add(Adres)
        Serwer.Start()
        Console.WriteLine("DokumentyApi nasłuchuje na " & Adres & " (folder: " & Folder & ", raporty: " & PlikRaportow & ")")

        Do
            Dim Kontekst As HttpListenerContext = Serwer.GetContext()
            Try
                Obsluz(Kontekst)
            Catch ex As ObjectDisposedException
                Console.Error.WriteLine("HttpListener sam zamknął odpowiedź na " & Kontekst.Request.HttpMethod & " " & Kontekst.Request.RawUrl & " (np. 411 przy braku Content-Length)")
            Catch ex As Exception
                Console.Error.WriteLine("Błąd obsługi " & Kontekst.Request.HttpMethod & " " & Kontekst.Request.RawUrl & ": " & ex.ToString())
                Try
                    Odpowiedz(Kontekst.Response, 500, Nothing)
                Catch
                End Try
            Finally
                Try
                    Kontekst.Response.Close()
                Catch
                End Try
            End Try
        Loop
    End Function

    Private Sub WczytajZgloszenia()
        If Not File.Exists(PlikRaportow) Then Return
        For Each Linia As String In File.ReadAllLines(PlikRaportow, Utf8)
            If Linia.StartsWith("updateInvoice/") Then
                Dim Reszta As String = Linia.Substring("updateInvoice/".Length)
                Dim Spacja As Integer = Reszta.IndexOf(" "c)
                Dim Id As String = If(Spacja >= 0, Reszta.Substring(0, Spacja), Reszta).Trim()
                If Id <> "" Then Zgloszone.Add(Id)
            End If
        Next
    End Sub

    Private Sub Obsluz(Kontekst As HttpListenerContext)
        Dim Zadanie As HttpListenerRequest = Kontekst.Request
        Dim Cialo As String
        Using Czytnik As New StreamReader(Zadanie.InputStream, Utf8)
            Cialo = Czytnik.ReadToEnd()
        End Using

        Dim Sciezka As String = Uri.UnescapeDataString(Zadanie.Url.AbsolutePath).TrimEnd("/"c)
        Dim Metoda As String = Zadanie.HttpMethod.ToUpperInvariant()
        Dim Znacznik As Integer = Sciezka.IndexOf("updateInvoice/", StringComparison.Ordinal)

        If Metoda = "POST" AndAlso Sciezka.EndsWith("/xml") Then
            If Not KluczPoprawny(Zadanie) Then
                Odpowiedz(Kontekst.Response, 401, Nothing)
            Else
                Odpowiedz(Kontekst.Response, 200, NiezgloszoneDokumenty())
            End If
        ElseIf Metoda = "PUT" AndAlso Znacznik >= 0 Then
            Dim Id As String = Sciezka.Substring(Znacznik + "updateInvoice/".Length).Split("/"c)(0).Trim()
            If Not KluczPoprawny(Zadanie) Then
                Odpowiedz(Kontekst.Response, 401, Nothing)
            ElseIf Id = "" OrElse Not WszystkieDokumenty().Any(Function(d) IdDokumentu(d) = Id) Then
                Odpowiedz(Kontekst.Response, 404, Nothing)
            ElseIf Not JsonPoprawny(Cialo) Then
                Odpowiedz(Kontekst.Response, 400, Nothing)
            Else
                Dim Linia As String = "updateInvoice/" & Id & " " & Cialo.Replace(vbCr, " ").Replace(vbLf, " ")
                Console.WriteLine(Linia)
                File.AppendAllText(PlikRaportow, Linia & Environment.NewLine, Utf8)
                Zgloszone.Add(Id)
                Odpowiedz(Kontekst.Response, 200, Nothing)
            End If
        Else
            Odpowiedz(Kontekst.Response, 404, Nothing)
        End If
    End Sub

    Private Function KluczPoprawny(Zadanie As HttpListenerRequest) As Boolean
        Return Zadanie.Headers("ApiKey") = Klucz
    End Function

    Private Function JsonPoprawny(Cialo As String) As Boolean
        Try
            Call New Web.Script.Serialization.JavaScriptSerializer().DeserializeObject(Cialo)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function IdDokumentu(Dokument As XmlElement) As String
        Dim Wezel As XmlNode = Dokument.SelectSingleNode("IdDokumentu")
        Return If(Wezel Is Nothing, "", Wezel.InnerText.Trim())
    End Function

    Private Function WszystkieDokumenty() As List(Of XmlElement)
        Dim Dokumenty As New List(Of XmlElement)
        For Each Plik As String In Directory.GetFiles(Folder, "*.xml").OrderBy(Function(p) p, StringComparer.Ordinal)
            Dim Xml As New XmlDocument()
            Try
                Xml.Load(Plik)
            Catch ex As XmlException
                Console.Error.WriteLine("Pominięto plik " & Plik & ": " & ex.Message)
                Continue For
            End Try
            For Each Dokument As XmlElement In Xml.SelectNodes("/Dokumenty/Dokument")
                Dokumenty.Add(Dokument)
            Next
        Next
        Return Dokumenty
    End Function

    Private Function NiezgloszoneDokumenty() As String
        Dim Wynik As New XmlDocument()
        Dim Korzen As XmlElement = Wynik.CreateElement("Dokumenty")
        Wynik.AppendChild(Korzen)
        For Each Dokument As XmlElement In WszystkieDokumenty()
            If Not Zgloszone.Contains(IdDokumentu(Dokument)) Then
                Korzen.AppendChild(Wynik.ImportNode(Dokument, True))
            End If
        Next
        Return Wynik.OuterXml
    End Function

    Private Sub Odpowiedz(Odp As HttpListenerResponse, Kod As Integer, Tresc As String)
        Odp.StatusCode = Kod
        If Tresc Is Nothing Then
            Odp.ContentLength64 = 0
            Return
        End If
        Dim Bajty As Byte() = Utf8.GetBytes(Tresc)
        Odp.ContentType = "application/xml; charset=utf-8"
        Odp.ContentLength64 = Bajty.Length
        Odp.OutputStream.Write(Bajty, 0, Bajty.Length)
    End Sub

End Module
