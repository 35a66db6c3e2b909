' Loads VAT documents into a shared collection and then generates them inside a logged-in
' accounting session. Generuj_Dokumenty logs in and, on success, calls Importuj_Doki and then
' Dodaj_Vat in that order; it logs out afterwards in every case. Importuj_Doki refills
' ___Dokumenty from two sources: first an XML string requested from the configured HTTP server
' through Pobieranie_Danych_XML_Z_Curl, then each *.xml file in a configured folder. Each file is
' then moved to a folder for read or rejected files. Failures are reported to the status log
' instead of stopping the run.
Imports ADODB
Imports CDNBase
Imports CDNOSAY
Imports CDNHeal
Imports CDNHlmn
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.JK_Funkcje1_Kontrahenci
Imports JK_Bibliotekax_4.Module_JK_Walidacja_Danych
Imports JK_Bibliotekax_4
Imports System.IO
Imports System.Net

Module GenerujDokumenty


    ''' <summary>
    ''' Set to True only by the catch block of Generuj_Dokumenty, and nothing in this module resets
    ''' it to False.
    ''' </summary>
    Public GenerujDokumenty_BLAD As Boolean = False 'flaga która ustawia że błąd wystąpił i program ma się zamknąć !
    ''' <summary>
    ''' Replaced with a new, empty collection at the start of every Importuj_Doki call, so documents
    ''' from an earlier run are dropped. The server response and all folder files are parsed into
    ''' this same instance.
    ''' </summary>
    Public ___Dokumenty As JK_Bibliotekax_4.JK_Struktury.Dokumenty_VAT_Class = Nothing

    Private Dokumenty As DokumentyHaMag
    Private Podmiot As Kontrahent
    Public Function Pobieranie_Danych_XML_Z_Curl(_Api_Key As String, _Metoda As String, _Parametr As String,
                                                 _Json As String) As String

        Dim TempStream As Stream

        Dim ResponseStream As Stream


        Dim ByteArray As Byte()
        Dim Odpowiedz As String

        Dim WebReq As WebRequest
        Dim WebResp As WebResponse


        Dim ReadStream As StreamReader


        Try

            ' The parameter is appended as an extra path segment only when it is not blank, so
            ' method "base/xml" with parameter "5" gives "base/xml/5", and with a blank parameter
            ' stays "base/xml".
            WebReq = System.Net.WebRequest.Create(_Metoda & IIf(_Parametr.Trim = "", "", "/" & _Parametr))
            Form_Status_Dodaj_Opis_Debug("Wywołanie API Jallaren: " & _Metoda & IIf(_Parametr.Trim = "", "", "/" & _Parametr) &
                                         vbCrLf & "Json: " & _Json)
            ' A non-blank JSON body selects PUT with a JSON content type. A blank one sends a POST
            ' with an empty body, so ContentLength is 0.
            If _Json.Trim <> "" Then
                WebReq.ContentType = "application/json"
                WebReq.Method = "PUT"
            Else
                WebReq.ContentType = "*/*"
                WebReq.Method = "POST"
            End If
            WebReq.Headers.Add("ApiKey", _Api_Key)

            ByteArray = Text.Encoding.UTF8.GetBytes(_Json)
            WebReq.ContentLength = ByteArray.Length
            ' The timeout is in milliseconds, so the request gives up after five seconds with a
            ' WebException, which the catch below turns into an empty result.
            WebReq.Timeout = 5000
            TempStream = WebReq.GetRequestStream
            TempStream.Write(ByteArray, 0, ByteArray.Length)
            TempStream.Close()
            WebResp = WebReq.GetResponse()
            ResponseStream = WebResp.GetResponseStream()

            ReadStream = New StreamReader(ResponseStream)

            Odpowiedz = ReadStream.ReadToEnd

            TempStream.Close()

            ReadStream.Close()

            WebResp.Close()
        Catch ex As System.Net.WebException
            ' Only WebException is caught here. The empty string returned tells callers that no
            ' data arrived, and Importuj_Doki then skips parsing.
            Form_Status_Dodaj_Opis("#CBłąd! :" & ex.Message)
            Odpowiedz = ""

        End Try

        Return Odpowiedz

    End Function

    Private Sub Importuj_Doki()

        Dim Stary_Status As String = Form1.TSL_Status.Text


        Form1.Refresh()

        Form1.TSL_Status.Text = "Wczytywanie dokumentów..."


        Form_Status_Dodaj_Opis(Form1.TSL_Status.Text)

        Dim Kursor As Boolean = False

        If _Czy_Wersja_Demo = True Then
            Form_Status_Dodaj_Opis("#CWersja demo pozwala zaimportować tylko dokumenty od 01 do 10 każdego miesiąca!")
        End If


        ___Dokumenty = New JK_Bibliotekax_4.JK_Struktury.Dokumenty_VAT_Class

        ' An empty parameter and an empty JSON body mean a POST to the server address followed by
        ' "xml". Its answer is parsed before any folder file.
        Dim Dane_XML As String = Pobieranie_Danych_XML_Z_Curl(ApiKey,
                                                      Adres_serwera_HTTP & "xml", "", "")
        If Dane_XML.Trim <> "" Then
            Wczytaj_Plik_JK_XML_rVAT(Dane_XML, ___Dokumenty)
        End If



        Dim Plik As Object

        ' Only files matching *.xml directly in the folder named by the registry entry are read,
        ' not those in subfolders.
        Dim pliki() As String = Directory.GetFiles(JK_LastChar(JK_Rejestry.Rejestr_Odczytaj("Ścieżka do folderu plików XML", False).ToString, "\"), "*.xml")

        For Each Plik In pliki
            ' The segment after the last backslash is the bare file name, reused as the name in
            ' the target folder.
            Dim podziel() As String = Plik.ToString.Split("\")


            ' The parse result decides where the file goes: files that parse go to the read-files
            ' folder, and the others go to the error folder. A failed move is only logged, so the
            ' file stays where it is and is read again on the next run.
            If Wczytaj_Plik_JK_XML_rVAT(File.ReadAllText(Plik.ToString), ___Dokumenty) Then
                Try
                    System.IO.File.Move(Plik.ToString,
                                        JK_LastChar(JK_Rejestry.Rejestr_Odczytaj("Ścieżka do folderu plików XML wczytanych",
                                     False).ToString, "\") & podziel(podziel.Length - 1))
                Catch ex As Exception
                    Form_Status_Dodaj_Opis("#CBłąd przenoszenia pliku: " & Plik.ToString & " do folderu: " & JK_LastChar(JK_Rejestry.Rejestr_Odczytaj("Ścieżka do folderu plików XML wczytanych",
                                     False).ToString, "\"))

                End Try
            Else

                Try
                    System.IO.File.Move(Plik.ToString,
                                        JK_LastChar(JK_Rejestry.Rejestr_Odczytaj("Ścieżka do folderu plików XML błędnych",
                                     False).ToString, "\") & podziel(podziel.Length - 1))
                Catch ex As Exception
                    Form_Status_Dodaj_Opis("#CBłąd przenoszenia pliku: " & Plik.ToString & " do folderu: " & JK_LastChar(JK_Rejestry.Rejestr_Odczytaj("Ścieżka do folderu plików XML błędnych",
                                     False).ToString, "\"))

                End Try
            End If
        Next

        ' Restores the status text saved on entry.
        Form1.TSL_Status.Text = Stary_Status

        Form_Status_Dodaj_Opis(Form1.TSL_Status.Text)


    End Sub

    Public Sub Generuj_Dokumenty()

        Try


            Dim TypForm As String = "KB;HA"
            Dim ___APP As Object

            ___APP = New CDNBase.Application

            ' The login gets the form types "KB;HA" and the new application object. Import and VAT
            ' generation run only if it returns True.
            If JK_CDN_Logowanie_OPT(TypForm, Nothing, ___APP, JK_OPT_Login, False) Then 'logujemy do sesji 1

                Importuj_Doki()
                Dodaj_Vat()

            End If


        Catch ex As Exception
            ' Any exception from login, import or generation lands here. The inner exception's
            ' message is logged when there is one, otherwise the outer message.
            GenerujDokumenty_BLAD = True

            If Not IsNothing(ex.InnerException) Then
                Form_Status_Dodaj_Opis("#CBłąd: " & ex.InnerException.Message)
            Else
                Form_Status_Dodaj_Opis("#CBłąd: " & ex.Message)
            End If
        End Try
        ' This call sits after the Try block, so logout runs whether the login succeeded, failed
        ' or threw.
        Wylogowanie()
    End Sub

End Module
