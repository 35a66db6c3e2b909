''' <summary>
''' Turns an XML list of VAT documents into entries in the VAT registers reached through the CDN
''' session objects, and reports each outcome to a remote HTTP endpoint. Wczytaj_Plik_JK_XML_rVAT
''' parses the text and appends each document to the shared GenerujDokumenty.___Dokumenty list.
''' Dodaj_Vat must run afterwards: it walks that list, opens a session per document, resolves the
''' contractor, fills header and positions, checks for duplicates and saves. When no contractor
''' matches, Dodaj_KNT creates one, and Uzyj_KNT_Nieokreslony_Local falls back to a placeholder
''' record; both reassign the shared field sesja_KNT. Tekst_SQL escapes each value placed in the
''' filter strings passed to Item.
''' </summary>
Module Module_Wczytaj_Plik_JK_XML_rVAT
    ''' <summary>
    ''' Base address to which "updateInvoice" is appended for every status report sent by Dodaj_Vat;
    ''' the two are joined with no separator, so this value must supply any needed trailing
    ''' separator.
    ''' </summary>
    Public Adres_serwera_HTTP As String
    ''' <summary>
    ''' Passed as the first argument of every Pobieranie_Danych_XML_Z_Curl call in Dodaj_Vat.
    ''' </summary>
    Public ApiKey As String
    ''' <summary>
    ''' Holds the contractor collection created in Dodaj_KNT; being late-bound Object, its addNew
    ''' call is resolved at run time.
    ''' </summary>
    Private Podmioty As Object
    ''' <summary>
    ''' Session used for contractor creation and placeholder lookup; Dodaj_KNT and
    ''' Uzyj_KNT_Nieokreslony_Local each overwrite it with a fresh session, so after the fallback in
    ''' Dodaj_KNT it no longer refers to the session of the contractor that failed.
    ''' </summary>
    Private sesja_KNT As CDNBase.AdoSession

    ''' <summary>
    ''' When True, positions that carry dimensions get an analytic description in Dodaj_Vat; set it
    ''' to False to skip that step for all positions.
    ''' </summary>
    Public Uzywam_Opisow_Analitycznych As Boolean = True

#Region "Odczyt pliku XML rVAT"

    ''' <summary>
    ''' Parses _Tekst_XML and appends one document per Dokument element to
    ''' GenerujDokumenty.___Dokumenty, returning True only when the whole text is read without an
    ''' exception. Any exception, such as malformed XML or an unparsable date or number, stops
    ''' reading at once and returns False, while documents already appended stay in the list. The
    ''' names Dokumenty, Dokument and Pozycja are matched exactly; all other tags are matched
    ''' case-insensitively after trimming.
    ''' </summary>
    Public Function Wczytaj_Plik_JK_XML_rVAT(ByVal _Tekst_XML As String, ByRef _dokumenty As JK_Bibliotekax_4.JK_Struktury.Dokumenty_VAT_Class) As Boolean
        Dim Odczytano_Plik As Boolean = False
        Try
            ' The current status label text is copied into the status log before reading starts.
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis(Form1.TSL_Status.Text, False, "", False, False)
            My.Application.DoEvents()
            'XML
            Dim wczytywanie_XML_All As New System.Xml.XmlDataDocument()
            ' With no resolver set, LoadXml fetches no external DTDs or entities referenced by the
            ' text.
            wczytywanie_XML_All.XmlResolver = Nothing
            wczytywanie_XML_All.LoadXml(_Tekst_XML)
            ' Only top-level children named exactly "Dokumenty" are read; other top-level nodes,
            ' such as an XML declaration, are passed over.
            For Each node_XML1 As System.Xml.XmlNode In wczytywanie_XML_All.ChildNodes
                If node_XML1.Name = "Dokumenty" Then
                    Dim ldok_vat1 As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class
                    For Each node_XML2 As System.Xml.XmlNode In node_XML1.ChildNodes
                        If node_XML2.Name = "Dokument" Then
                            ' A fresh document object per Dokument element, filled from its
                            ' children in file order and appended once the element's children are
                            ' done.
                            ldok_vat1 = New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class
                            For Each node_XML3 As System.Xml.XmlNode In node_XML2.ChildNodes
                                ' Tag names are trimmed and uppercased and compared with
                                ' uppercased literals, so "datazap" and "DataZap" match alike.
                                ' Unrecognised tags only lead to a Pause call and are otherwise
                                ' ignored.
                                Select Case node_XML3.Name.Trim.ToUpper
                                    Case "Platnik".Trim.ToUpper
                                        Dim podmiot_loc As New JK_Bibliotekax_4.JK_Struktury.Podmiot
                                        For Each node_XML4 As System.Xml.XmlNode In node_XML3.ChildNodes
                                            ' Empty payer fields are skipped, so they never
                                            ' overwrite a value set by an earlier tag or reach the
                                            ' enum conversion below.
                                            If node_XML4.InnerText.Trim = "" Then Continue For
                                            Select Case node_XML4.Name.Trim.ToUpper
                                                ' Akronim and Kod both write Kod; when both are
                                                ' present, the one later in the file wins.
                                                Case "Akronim".Trim.ToUpper
                                                    podmiot_loc.Kod = node_XML4.InnerText
                                                Case "Kategoria_Kod".Trim.ToUpper
                                                    podmiot_loc.Kategoria = node_XML4.InnerText
                                                Case "Kategoria_Opis".Trim.ToUpper
                                                    podmiot_loc.Kategoria_Opis = node_XML4.InnerText
                                                Case "Konto_Bankowe".Trim.ToUpper
                                                    podmiot_loc.KontaBankowe_AddNew(node_XML4.InnerText)
                                                Case "NipE".Trim.ToUpper
                                                    ' The value is passed whole; splitting it into NIP
                                                    ' and country is left to NIP_rozbij_na_NIP_i_kraj.
                                                    podmiot_loc.NIP_rozbij_na_NIP_i_kraj(node_XML4.InnerText)
                                                Case "Kod".Trim.ToUpper
                                                    podmiot_loc.Kod = node_XML4.InnerText
                                                Case "Nazwa1".Trim.ToUpper
                                                    podmiot_loc.Nazwa1 = node_XML4.InnerText
                                                Case "Nazwa2".Trim.ToUpper
                                                    podmiot_loc.Nazwa2 = node_XML4.InnerText
                                                Case "Nazwa3".Trim.ToUpper
                                                    podmiot_loc.Nazwa3 = node_XML4.InnerText
                                                Case "Finalny".Trim.ToUpper
                                                    ' The text is converted straight to the enum, so it
                                                    ' must be the numeric value; a name or other text
                                                    ' throws and ends the whole read.
                                                    podmiot_loc.Finalny = CType(node_XML4.InnerText, JK_Bibliotekax_4.JK_Struktury.Podmiot.Finalny_Enum)
                                                Case "Adres".Trim.ToUpper
                                                    ' Address children are not filtered for empty text,
                                                    ' unlike the payer fields, so an empty tag sets its
                                                    ' field to an empty string.
                                                    Dim adres_loc As New JK_Bibliotekax_4.JK_Struktury.Adresy_Class.Adres
                                                    For Each node_XML5 As System.Xml.XmlNode In node_XML4.ChildNodes
                                                        Select Case node_XML5.Name.Trim.ToUpper
                                                            Case "Kraj".Trim.ToUpper
                                                                adres_loc.Kraj = node_XML5.InnerText
                                                            Case "Miasto".Trim.ToUpper
                                                                adres_loc.Miasto = node_XML5.InnerText
                                                            Case "KodPocztowyZKreska".Trim.ToUpper
                                                                adres_loc.KodPocztowy = node_XML5.InnerText
                                                            Case "Ulica".Trim.ToUpper
                                                                adres_loc.Ulica = node_XML5.InnerText
                                                            Case "Telefon1".Trim.ToUpper
                                                                adres_loc.Telefon = node_XML5.InnerText
                                                            Case "Email".Trim.ToUpper
                                                                adres_loc.Email = node_XML5.InnerText
                                                            Case Else
                                                                JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                                                        End Select
                                                    Next
                                                    podmiot_loc.Adres = adres_loc
                                                Case Else
                                                    JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                                            End Select
                                        Next
                                        ' The payer is attached only after all its children are
                                        ' read; a second Platnik element replaces the first.
                                        ldok_vat1.Podmiot = podmiot_loc
                                    Case "Waluta".Trim.ToUpper : ldok_vat1.Waluta = node_XML3.InnerText
                                    Case "NrDokumentu".Trim.ToUpper : ldok_vat1.NrDokumentu = node_XML3.InnerText
                                    Case "JPK_FA".Trim.ToUpper : ldok_vat1.JPK_FA = CType(node_XML3.InnerText, JK_Bibliotekax_4.JK_Struktury._Tak_Nie)
                                    ' Each JPK_kod element adds one general code; repeats are not
                                    ' checked here, unlike GTU codes on positions.
                                    Case "JPK_kod".Trim.ToUpper
                                        Dim jpk_kod1 As New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class
                                        With jpk_kod1
                                            .Kod = node_XML3.InnerText
                                            .Typ = JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class.JPK_Kod_Typ_Enum.Ogolny
                                        End With
                                        ldok_vat1.JPK_Kody_AddNew(jpk_kod1)
                                    ' Typ_NB must come before Pozycje in the file, because the
                                    ' Cena case below reads it to choose between gross and net.
                                    Case "Typ_NB".Trim.ToUpper : ldok_vat1.Typ_NB = CType(node_XML3.InnerText, JK_Bibliotekax_4.JK_Struktury.Dokument_Typ_NB_Enum)
                                    Case "IdDokumentu".Trim.ToUpper : ldok_vat1.Identyfikator_Obcy_Dokumentu = node_XML3.InnerText
                                    Case "TypDokumentu".Trim.ToUpper
                                        ' FZ gives a purchase register, FA or FS a sales register;
                                        ' any other value leaves TypRejestru at its default.
                                        Select Case node_XML3.InnerText.Trim.ToUpper
                                            Case "FZ" : ldok_vat1.TypRejestru = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class._TypRejestru.Zakup
                                            Case "FA", "FS" : ldok_vat1.TypRejestru = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz
                                            Case Else
                                                JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                                        End Select
                                    Case "Rejestr_VAT".Trim.ToUpper : ldok_vat1.Rejestr = node_XML3.InnerText
                                    ' CDate parses with the current culture, so date text must
                                    ' follow its format.
                                    Case "DataZap".Trim.ToUpper : ldok_vat1.DataZapisu = CDate(node_XML3.InnerText)
                                    Case "DataOpe".Trim.ToUpper : ldok_vat1.DataOperacji = CDate(node_XML3.InnerText)
                                    Case "DataWys".Trim.ToUpper : ldok_vat1.DataWystawienia = CDate(node_XML3.InnerText)
                                    Case "DataWaluty".Trim.ToUpper : ldok_vat1.DataKursu = CDate(node_XML3.InnerText)
                                    ' Dots become commas before conversion, which relies on a
                                    ' culture with a comma decimal separator: "4.3215" becomes
                                    ' "4,3215" and then 4.3215. A value already written with a
                                    ' comma passes through unchanged.
                                    Case "Waluta_Kurs".Trim.ToUpper : ldok_vat1.KursLicznik = CType(node_XML3.InnerText.Replace(".", ","), Double)
                                    Case "Termin".Trim.ToUpper : ldok_vat1.Termin = CDate(node_XML3.InnerText)
                                    ' Accepted but ignored, so this tag raises no Pause.
                                    Case "RozliczacVat7".Trim.ToUpper
                                    Case "KorektaDo".Trim.ToUpper
                                        ' A non-empty KorektaDo marks the document as a correction
                                        ' whatever the Korekta tag says, in either order: when
                                        ' Korekta comes later, its own check restores Tak.
                                        ldok_vat1.KorektaDo = node_XML3.InnerText
                                        If (ldok_vat1.KorektaDo & "").Trim <> "" Then ldok_vat1.Korekta = JK_Bibliotekax_4.JK_Struktury._Tak_Nie.Tak
                                    Case "Korekta".Trim.ToUpper
                                        ' Expects the numeric value of the _Tak_Nie enum; forced
                                        ' back to Tak when a KorektaDo was read earlier.
                                        ldok_vat1.Korekta = CType(node_XML3.InnerText, JK_Bibliotekax_4.JK_Struktury._Tak_Nie)
                                        If (ldok_vat1.KorektaDo & "").Trim <> "" Then ldok_vat1.Korekta = JK_Bibliotekax_4.JK_Struktury._Tak_Nie.Tak
                                    Case "FormaPlatnosci".Trim.ToUpper : ldok_vat1.FormaPlatnosci = node_XML3.InnerText
                                    Case "Export".Trim.ToUpper : ldok_vat1.RodzajTransakcji = CType(node_XML3.InnerText, JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum)
                                    Case "Pozycje".Trim.ToUpper
                                        ' Only children named exactly "Pozycja" become positions;
                                        ' each is appended to the document after its own children
                                        ' are read.
                                        For Each node_XML4 As System.Xml.XmlNode In node_XML3.ChildNodes
                                            If node_XML4.Name = "Pozycja" Then
                                                Dim pozycje1 As New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja
                                                For Each node_XML5 As System.Xml.XmlNode In node_XML4.ChildNodes
                                                    Select Case node_XML5.Name.Trim.ToUpper
                                                        Case "RodzajZakupu".Trim.ToUpper
                                                            ' Values are compared case-insensitively; anything
                                                            ' not listed, including an empty value, becomes
                                                            ' uslugi.
                                                            If node_XML5.InnerText.Trim.ToUpper = "inne".ToUpper Then
                                                                pozycje1.RodzajZakupu = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.inne
                                                            ElseIf node_XML5.InnerText.Trim.ToUpper = "nieruchomosci".ToUpper Then
                                                                pozycje1.RodzajZakupu = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.nieruchomosci
                                                            ElseIf node_XML5.InnerText.Trim.ToUpper = "paliwo".ToUpper Then
                                                                pozycje1.RodzajZakupu = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.paliwo
                                                            ElseIf node_XML5.InnerText.Trim.ToUpper = "srodki_transportu".ToUpper Then
                                                                pozycje1.RodzajZakupu = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.srodki_transportu
                                                            ElseIf node_XML5.InnerText.Trim.ToUpper = "srodki_trwale".ToUpper Then
                                                                pozycje1.RodzajZakupu = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.srodki_trwale
                                                            ElseIf node_XML5.InnerText.Trim.ToUpper = "towary".ToUpper Then
                                                                pozycje1.RodzajZakupu = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.towary
                                                            Else
                                                                pozycje1.RodzajZakupu = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.uslugi
                                                            End If
                                                        Case "Odliczenia".Trim.ToUpper
                                                            ' Nie_odliczac_Vat maps to Zadne and Odliczac_Vat to
                                                            ' Pelne; every other value, including an empty one,
                                                            ' maps to Nie.
                                                            If node_XML5.InnerText.Trim.ToUpper = "Nie_odliczac_Vat".ToUpper Then
                                                                pozycje1.Odliczenia = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Zadne
                                                            ElseIf node_XML5.InnerText.Trim.ToUpper = "Odliczac_Vat".ToUpper Then
                                                                pozycje1.Odliczenia = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Pelne
                                                            Else
                                                                pozycje1.Odliczenia = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Nie
                                                            End If
                                                        Case "Wymiary".Trim.ToUpper
                                                            ' Each Wymiar child becomes one dimension with an
                                                            ' integer ID and a text value; other children of
                                                            ' Wymiary are passed over without Pause. A missing
                                                            ' WymiarID leaves the ID at its default, and
                                                            ' non-numeric text throws and ends the read.
                                                            For Each Node_XML6 As System.Xml.XmlNode In node_XML5.ChildNodes
                                                                Select Case Node_XML6.Name.Trim.ToUpper
                                                                    Case "Wymiar".Trim.ToUpper
                                                                        Dim wymiar1 As New JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja.Wymiar_Class
                                                                        For Each node_XML7 As System.Xml.XmlNode In Node_XML6.ChildNodes
                                                                            Select Case node_XML7.Name.Trim.ToUpper
                                                                                Case "WymiarID".Trim.ToUpper : wymiar1.ID = CInt(node_XML7.InnerText)
                                                                                Case "Wartosc".Trim.ToUpper : wymiar1.Wartosc = node_XML7.InnerText
                                                                            End Select
                                                                        Next
                                                                        pozycje1.Wymiar_AddNew(wymiar1)
                                                                End Select
                                                            Next
                                                        ' Both spellings fill the same field; the later one
                                                        ' in the file wins.
                                                        Case "Kategoria".Trim.ToUpper, "Kategoria_Kod".Trim.ToUpper
                                                            pozycje1.Kategoria = node_XML5.InnerText
                                                        Case "Kategoria_Opis".Trim.ToUpper
                                                            pozycje1.Kategoria_Opis = node_XML5.InnerText
                                                        Case "Kategoria2".Trim.ToUpper, "Kategoria2_Kod".Trim.ToUpper
                                                            pozycje1.Kategoria2 = node_XML5.InnerText
                                                        Case "Kategoria2_Opis".Trim.ToUpper
                                                            pozycje1.Kategoria2_Opis = node_XML5.InnerText
                                                        Case "Cena".Trim.ToUpper
                                                            ' The single Cena amount is stored as gross or net
                                                            ' according to Typ_NB as read so far, so the Typ_NB
                                                            ' tag must precede Pozycje.
                                                            If ldok_vat1.Typ_NB = JK_Bibliotekax_4.JK_Struktury.Dokument_Typ_NB_Enum.Brutto Then
                                                                pozycje1.Brutto_Wal = CType(node_XML5.InnerText.Replace(".", ","), Double)
                                                            Else
                                                                pozycje1.Netto_Wal = CType(node_XML5.InnerText.Replace(".", ","), Double)
                                                            End If
                                                        ' Amounts are in document currency; the dot-to-comma
                                                        ' step matches the one used for Waluta_Kurs.
                                                        Case "Vat".Trim.ToUpper : pozycje1.VAT_Wal = CType(node_XML5.InnerText.Replace(".", ","), Double)
                                                        ' Going through Double normalises the rate text:
                                                        ' "23.00" becomes "23,00", then 23, then "23";
                                                        ' Dodaj_Vat converts it back to Double.
                                                        Case "Stawka".Trim.ToUpper : pozycje1.StawkaVAT = CStr(CDbl(node_XML5.InnerText.Replace(".", ",")))
                                                        ' The flag text is parsed as a number first, so "2"
                                                        ' and "2.0" both give enum value 2.
                                                        Case "Flaga".Trim.ToUpper : pozycje1.StawkaVAT_Flaga = CType(CDbl(node_XML5.InnerText.Replace(".", ",")), JK_Bibliotekax_4.JK_Struktury.StawkaVAT_Flaga_Enum)
                                                        ' GTU codes belong to the document, not the
                                                        ' position, and each distinct code is added once:
                                                        ' JPK_Kod_Odszukaj_By_Kod returning -1 means it is
                                                        ' not yet there. The lookup uses trimmed, uppercased
                                                        ' text, while the stored code keeps the raw text.
                                                        Case "GTU"
                                                            If ldok_vat1.JPK_Kod_Odszukaj_By_Kod(node_XML5.InnerText.Trim.ToUpper) = -1 Then
                                                                Dim jpk_kod1 As New JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class
                                                                With jpk_kod1
                                                                    .Kod = node_XML5.InnerText
                                                                    .Typ = JK_Bibliotekax_4.JK_Struktury.JPK_Kod_Class.JPK_Kod_Typ_Enum.GTU
                                                                End With
                                                                ldok_vat1.JPK_Kody_AddNew(jpk_kod1)
                                                            End If
                                                        ' Nazwa_Towaru and Kategoria_Opis share one field,
                                                        ' so whichever of the two tags comes later wins.
                                                        Case "Nazwa_Towaru".Trim.ToUpper
                                                            'Dodanie opisu pozycji dokumentu
                                                            pozycje1.Kategoria_Opis = node_XML5.InnerText
                                                        Case Else
                                                            JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                                                    End Select
                                                Next
                                                ldok_vat1.Pozycje_AddNew(pozycje1)
                                            End If
                                        Next
                                    Case Else
                                        JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                                End Select
                            Next
                            ' No field is checked for presence here; whatever was read is appended
                            ' to the shared list that Dodaj_Vat walks.
                            GenerujDokumenty.___Dokumenty.AddNew(ldok_vat1)
                        End If
                    Next
                End If
            Next
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Dokumenty wczytane.", False, "", False, False)
            Odczytano_Plik = True
        Catch ex As Exception
            ' The message goes to the status log; documents appended before the failure remain in
            ' the list.
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd!: " & ex.Message, False, "", False, False)
        End Try
        Return Odczytano_Plik
    End Function

    ''' <summary>
    ''' Posts every document in ___Dokumenty to the VAT registers, with one new session and one
    ''' saved record per document, and reports each result to the remote updateInvoice endpoint.
    ''' Failures are handled per document, so one bad document does not stop the rest. The demo
    ''' licence limits both which documents are processed and how many.
    ''' </summary>
    Public Sub Dodaj_Vat()
        Dim JK_Ilosc_Dokumentow As Integer = 0
        ' With an empty list nothing is posted and no logout happens; only the final status text
        ' is set.
        If ___Dokumenty.Dokumenty_VAT.Length > 0 Then
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Liczba dokumentów do przeniesienia: " & ___Dokumenty.Dokumenty_VAT.Length, False, "", False, False)
            If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True Then
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja demo pozwala zaimportować tylko dokumenty od 01 do 10 każdego miesiąca!", False, "", False, False)
            End If
            ' JK_Ilosc_Dokumentow counts every document reached, including those skipped in demo
            ' mode, and drives both the progress text and the demo cut-off below.
            For Each dok1 As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class In ___Dokumenty.Dokumenty_VAT
                JK_Ilosc_Dokumentow += 1
                ' In demo mode only documents whose operation date falls on days 1 to 10 are
                ' processed. And and Or do not short-circuit, so the date is converted even
                ' outside demo mode, and an unconvertible date throws here, outside the
                ' per-document Try.
                If (JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True And CDate(dok1.DataOperacji & "").Day <= 10) Or JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = False Then

                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Generuję zapisy vat dla kontrahenta: " & dok1.Podmiot.Nazwa & vbNewLine & "Dokument: " & dok1.NrDokumentu, False, "", False, False)
                    Form1.TSL_Status.Text = "(" & JK_Ilosc_Dokumentow & " z " & ___Dokumenty.Dokumenty_VAT.Length & ") " & "Generuję zapisy vat dla kontrahenta: " & dok1.Podmiot.Nazwa & vbNewLine & "Dokument: " & dok1.NrDokumentu
                    My.Application.DoEvents()

                    Try
                        ' A new session per document, stored in JK_OPT_Sesja; Dodaj_KNT also uses
                        ' that session for its currency lookup, so the contractor helpers must run
                        ' while it is current.
                        JK_OPT_Sesja = Module_OPT.JK_OPT_Login.CreateSession()
                        Dim rVat As CDNRVAT.VAT = JK_OPT_Sesja.CreateObject("CDN.RejestryVat").AddNew

                        ' A NIP shorter than five characters is treated as a GLN and matched
                        ' exactly; a longer one is matched anywhere inside Knt_Nip. The fallbacks
                        ' run when Item throws: by NIP, then by code, then a new contractor.
                        ' Without a NIP, a missing code leads straight to the placeholder
                        ' contractor rather than to creating one.
                        Dim kt As CDNHeal.Kontrahent = Nothing
                        Try
                            If IsNothing(dok1.Podmiot.Nip) = False And dok1.Podmiot.Nip <> "" Then
                                If dok1.Podmiot.Nip.Length > 0 And dok1.Podmiot.Nip.Length < 5 Then
                                    kt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_GLN='" & Tekst_SQL(dok1.Podmiot.Nip) & "'")
                                Else
                                    kt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Nip like '%" & Tekst_SQL(dok1.Podmiot.Nip) & "%'")
                                End If
                            Else
                                Try
                                    kt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Tekst_SQL(dok1.Podmiot.Kod) & "'")
                                Catch ex As Exception
                                    kt = Uzyj_KNT_Nieokreslony_Local(kt, dok1.Podmiot)
                                End Try

                            End If
                        Catch ex As Exception
                            Try
                                ' Reached when the NIP lookup throws; the code is tried next, and
                                ' only if that also fails is a new contractor created from the
                                ' document.
                                kt = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Tekst_SQL(dok1.Podmiot.Kod) & "'")
                            Catch ex2 As Exception
                                kt = Dodaj_KNT(dok1)
                            End Try
                        End Try
                        With rVat
                            .Podmiot = kt
                            ' The NIP comes from the resolved contractor, not from the document,
                            ' and only when longer than five characters, so short GLN-style values
                            ' never reach the record.
                            If kt.NipE.Length > 5 Then
                                .NipE = kt.NipE
                            End If

                            ' The payer's email goes into the record's additional address field.
                            .PodAdres.Dodatkowe = dok1.Podmiot.Adres.Email

                            .JPK_FA = dok1.JPK_FA

                            .Dokument = dok1.NrDokumentu
                            .Typ = dok1.TypRejestru
                            .Rejestr = dok1.Rejestr
                            .DataZap = dok1.DataZapisu
                            ' Both register types take the operation and issue dates the same way.
                            If dok1.TypRejestru = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz Then
                                .DataOpe = dok1.DataOperacji
                                .DataWys = dok1.DataWystawienia
                            Else
                                .DataOpe = dok1.DataOperacji
                                .DataWys = dok1.DataWystawienia
                            End If

                            If IsNothing(dok1.Czy_Rozliczac_VAT) = False Then
                                ' The register takes 1 or 0 rather than a Boolean.
                                .RozliczacVAT = IIf(dok1.Czy_Rozliczac_VAT = True, 1, 0)
                            End If

                            Try
                                With rVat
                                    ' The payment method is matched by name; if the lookup throws,
                                    ' a notice is logged and the method named przelew is used. If
                                    ' that lookup also fails, the document fails in the outer
                                    ' handler.
                                    .FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='" & Tekst_SQL(dok1.FormaPlatnosci) & "'")
                                End With
                            Catch ex As Exception
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBrak w Optimie formy płatności: " & dok1.FormaPlatnosci & ", uzyję formy płatności przelew.", False, "", False, False)
                                rVat.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa='przelew'")
                            End Try

                            Dim waluta As CDNHeal.Waluta
                            ' One currency object, looked up by symbol, serves as document, VAT
                            ' and OSS currency; an unknown symbol throws and the document is
                            ' reported as failed.
                            waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Tekst_SQL(dok1.Waluta) & "'")

                            rVat.Waluta = waluta
                            rVat.WalutaDoVAT = waluta
                            rVat.WalutaOSS = waluta

                            ' The OSS country code comes from the NIP prefix; only for OSS
                            ' transactions with no prefix is it derived from the address country.
                            rVat.KodKrajuOSS = dok1.Podmiot.Nip_Kraj
                            If dok1.Podmiot.Nip_Kraj = "" And dok1.RodzajTransakcji = JK_Bibliotekax_4.JK_Struktury.RodzajTransakcji_Enum.OSS Then
                                rVat.KodKrajuOSS = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_ISO(dok1.Podmiot.Adres.Kraj)
                            End If

                            rVat.Export = dok1.RodzajTransakcji

                            ' Called after currency and transaction type are set, and before the
                            ' due date and positions are filled.
                            rVat.PrzeliczPoZmianieWaluty("FormaPlatnosci")

                            Dim typ_kursu_walut As Object = JK_OPT_Sesja.CreateObject("CDN.TypyKursowWalut").item("Wku_WkuID = 1")

                            .Termin = CDate(dok1.Termin)

                            'Atrybuty
                            If IsNothing(dok1.Atrybuty) = False Then
                                Dim attrs As CDNRVAT.AtrybutyVAT = rVat.Atrybuty
                                For Each zatr As JK_Bibliotekax_4.JK_Struktury.Atrybuty_Class.Atrybut In dok1.Atrybuty
                                    Dim attr As CDNRVAT.AtrybutVAT = rVat.Atrybuty.AddNew
                                    Dim deat As Object = JK_OPT_Sesja.CreateObject("CDN.DefAtrybuty").item("DeA_Kod = '" & Tekst_SQL(zatr.Kod) & "' ")
                                    With attr
                                        .DeAID = deat.ID
                                        .WartoscTxt = zatr.Wartosc
                                    End With
                                Next

                            End If
                            ' The header category is set only for a non-empty code; an unknown
                            ' code makes the lookup throw and fails the whole document, unlike
                            ' category failures on positions.
                            If IsNothing(dok1.Podmiot.Kategoria) = False AndAlso dok1.Podmiot.Kategoria.Trim <> "" Then
                                .Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item(" Kat_KodSzczegol = '" & Tekst_SQL(dok1.Podmiot.Kategoria) & "' ")
                            End If

                            If IsNothing(dok1.Podmiot.Kategoria_Opis) = False Then
                                .KategoriaOpis = dok1.Podmiot.Kategoria_Opis
                            End If

                            JK_Bibliotekax_4.Module_JK_Funkcje.Pause()

                            Dim Dok_KursLicz As String = CStr(.KursL)
                            Dim Dok_KursMian As String = CStr(.KursM)
                            Try
                                ' Any error while setting the correction fields is swallowed, so
                                ' the record is still saved without them.
                                If dok1.Korekta = JK_Bibliotekax_4.JK_Struktury._Tak_Nie.Tak Then
                                    .Korekta = 1
                                    .KorektaDo = dok1.KorektaDo
                                End If
                            Catch ex As Exception
                            End Try

                            ' A 1-based position counter, increased at the start of each iteration
                            ' before AddNew, so a failure later in one position does not shift the
                            ' numbers of the following ones; it tells the analytic description
                            ' which element to describe.
                            Dim pozycja_numer As Integer = 0
                            For Each poz1 As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja In dok1.Pozycje
                                ' Each position has its own handler: a failure is logged and the
                                ' loop goes on, while the element already added by AddNew stays in
                                ' the record.
                                Try
                                    pozycja_numer += 1
                                    Dim Velement As CDNRVAT.VATElement = rVat.Elementy.AddNew
                                    ' Position categories and descriptions are written only when
                                    ' non-empty, so empty XML values leave the element's own
                                    ' values. An unknown category code throws and fails only this
                                    ' position.
                                    If IsNothing(poz1.Kategoria) = False AndAlso poz1.Kategoria.Trim <> "" Then
                                        Velement.Kategoria = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item(" Kat_KodSzczegol = '" & Tekst_SQL(poz1.Kategoria) & "' ")
                                    End If

                                    If IsNothing(poz1.Kategoria2) = False AndAlso poz1.Kategoria2.Trim <> "" Then
                                        Velement.Kategoria2 = JK_OPT_Sesja.CreateObject("CDN.Kategorie").Item(" Kat_KodSzczegol = '" & Tekst_SQL(poz1.Kategoria2) & "' ")
                                    End If

                                    If IsNothing(poz1.Kategoria_Opis) = False AndAlso poz1.Kategoria_Opis.Trim <> "" Then
                                        Velement.KatOpis = poz1.Kategoria_Opis
                                    End If
                                    If IsNothing(poz1.Kategoria2_Opis) = False AndAlso poz1.Kategoria2_Opis.Trim <> "" Then
                                        Velement.Kat2Opis = poz1.Kategoria2_Opis
                                    End If

                                    Velement.Odliczenia = poz1.Odliczenia
                                    Velement.RodzajZakupu = poz1.RodzajZakupu
                                    ' StawkaVAT holds the normalised text from the reader, such as
                                    ' "23", converted back to Double under the current culture.
                                    Velement.Stawka = CType(poz1.StawkaVAT, Double)
                                    Velement.Flaga = poz1.StawkaVAT_Flaga

                                    ' Netto documents set net and VAT, all others gross and VAT,
                                    ' always in the document's own amounts; both currency branches
                                    ' assign the same fields.
                                    If dok1.Typ_NB = JK_Bibliotekax_4.JK_Struktury.Dokument_Typ_NB_Enum.Netto Then

                                        If dok1.Waluta <> "PLN" And dok1.Waluta <> "" Then
                                            Velement.Netto = CDec(poz1.Netto_Wal)
                                            Velement.VAT = CDec(poz1.VAT_Wal)
                                        Else
                                            Velement.Netto = CDec(poz1.Netto_Wal)
                                            Velement.VAT = CDec(poz1.VAT_Wal)
                                        End If
                                    Else
                                        If dok1.Waluta <> "PLN" And dok1.Waluta <> "" Then
                                            Velement.Brutto = CDec(poz1.Brutto_Wal)
                                            Velement.VAT = CDec(poz1.VAT_Wal)
                                        Else
                                            Velement.Brutto = CDec(poz1.Brutto_Wal)
                                            Velement.VAT = CDec(poz1.VAT_Wal)
                                        End If
                                    End If

                                    ' Only positions with dimensions get a description. Each
                                    ' dimension's code is resolved from its ID, and the whole list
                                    ' is applied to this position as a single net-based entry with
                                    ' 100 as the percentage argument. Errors here are logged on
                                    ' their own and do not fail the position.
                                    If Module_Wczytaj_Plik_JK_XML_rVAT.Uzywam_Opisow_Analitycznych = True Then
                                        Try
                                            If poz1.Wymiary.Count > 0 Then
                                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#SDodaję opisy analityczne...", False, "", False, False)
                                                Dim opis_ob As New JK_OpisAnalityczny.OpisAnalityczny_class
                                                ' The VAT record itself is passed through the
                                                ' dimensioned-document interface.
                                                Dim dokument As CDNOSAY.IDokumentWymiarowany = rVat
                                                Dim A_Lista_wymiarow As New List(Of JK_OpisAnalityczny.OpisAnalityczny_class.Wymiar_Wartosc_Class)
                                                For Each wymiar As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class.Pozycja.Wymiar_Class In poz1.Wymiary
                                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis_Debug("ID=" & wymiar.ID & " , WymiarKod = " & opis_ob.Lista_Wymiarow_OPT_oddaj_KodWymiaru(wymiar.ID) & " , Wartosc = " & wymiar.Wartosc, False, "", False)
                                                    A_Lista_wymiarow.Add(New JK_OpisAnalityczny.OpisAnalityczny_class.Wymiar_Wartosc_Class With {.WymiarID = wymiar.ID, .WymiarKod = opis_ob.Lista_Wymiarow_OPT_oddaj_KodWymiaru(wymiar.ID), .Wartosc = wymiar.Wartosc})
                                                Next
                                                opis_ob.Dodaj_Opis_procentowy_by_WymiarID(dokument, A_Lista_wymiarow, JK_OpisAnalityczny.OpisAnalityczny_class.Typ_Pozycji_Opisu_Enum.Pozycja_Netto, 100, pozycja_numer)
                                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#SDodano opisy analityczne.", False, "", False, False)
                                            End If
                                        Catch ex As Exception
                                            JK_Bibliotekax_4.JK_Module1._Bledy_Obsluga_Komunikatow_Catch("#CBłąd dodawania opisu analitycznego pozycji dokumentu", ex, 1, 20)
                                        End Try
                                    End If
                                Catch ex As Exception
                                    JK_Bibliotekax_4.JK_Module1._Bledy_Obsluga_Komunikatow_Catch("#CBłąd dodawania pozycji dokumentu", ex, 1, 20)
                                End Try

                            Next

                            ' SprawdzDuplikatVATEx returns an empty string when no duplicate is
                            ' found; only then is the session saved. Otherwise nothing is written,
                            ' and the text naming the duplicates is sent back as the remark.
                            Dim Komunikaty_duplikacji As String
                            Komunikaty_duplikacji = .SprawdzDuplikatVATEx(0)
                            If Komunikaty_duplikacji = "" Then
                                JK_OPT_Sesja.Save()


                                ' The record ID exists only after Save, so the accounting
                                ' identifier is read from CDN.VatNag afterwards; the JSON below
                                ' reports that identifier and the record ID, both as strings, with
                                ' remarks null.
                                Dim dane_1 As DataTable = JK_Bibliotekax_4.Module_JK_Tabele.Tabela_Select("VaN_IdentKsieg", "CDN.VatNag", "(VaN_VaNID = " & rVat.ID & ")", "", False, 0)

                                JK_Bibliotekax_4.Module_Form_StatusTree.Form_StatusTree_Opis_Zmien(0, Nothing, 2, -1, 1, False, 0)
                                ' An empty reply from the HTTP call counts as a successful
                                ' confirmation; any other reply is not reported.
                                Dim Czy_opis_URL_wyslany_Data As String = Pobieranie_Danych_XML_Z_Curl(ApiKey, Adres_serwera_HTTP & "updateInvoice", dok1.Identyfikator_Obcy_Dokumentu, "{" & Chr(34) & "accountingId" & Chr(34) & ":" & Chr(34) & System.Web.HttpUtility.JavaScriptStringEncode(dane_1.Rows(0).Item("VaN_IdentKsieg")) & Chr(34) & "," & Chr(34) & "optimaNumber" & Chr(34) & ":" & Chr(34) & rVat.ID & Chr(34) & "," & Chr(34) & "remarks" & Chr(34) & ":null}")
                                If Czy_opis_URL_wyslany_Data = "" Then
                                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("Zapisano potwierdzenie importu dokumentu: " & dok1.Identyfikator_Obcy_Dokumentu, False, "", False, False)
                                End If
                                JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                            Else
                                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & Komunikaty_duplikacji, False, "", False, False)
                                ' accountingId is sent as the quoted text null and optimaNumber as
                                ' a JSON null; JavaScriptStringEncode escapes quotes in the
                                ' duplicate text so the JSON stays valid.
                                Pobieranie_Danych_XML_Z_Curl(ApiKey, Adres_serwera_HTTP & "updateInvoice", dok1.Identyfikator_Obcy_Dokumentu, "{" & Chr(34) & "accountingId" & Chr(34) & ":" & Chr(34) & "null" & Chr(34) & "," & Chr(34) & "optimaNumber" & Chr(34) & ":null," & Chr(34) & "remarks" & Chr(34) & ":" & Chr(34) & "Błąd generowania zapisu VAT! - duplikacja z dokumentem(ami): " & System.Web.HttpUtility.JavaScriptStringEncode(Komunikaty_duplikacji) & Chr(34) & "}")
                                JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                            End If
                        End With

                    Catch ex As Exception
                        ' Any failure for this document is logged and sent to updateInvoice as a
                        ' remark, with the inner exception message appended when there is one; the
                        ' loop then continues with the next document.
                        If IsNothing(ex.InnerException) = False Then
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message & vbNewLine & ex.InnerException.Message, False, "", False, False)
                            JK_Bibliotekax_4.Module_Form_StatusTree.Form_StatusTree_Opis_Zmien(1, Nothing, 2, -1, 20, False, 1)
                            Pobieranie_Danych_XML_Z_Curl(ApiKey, Adres_serwera_HTTP & "updateInvoice", dok1.Identyfikator_Obcy_Dokumentu, "{" & Chr(34) & "accountingId" & Chr(34) & ":" & Chr(34) & "null" & Chr(34) & "," & Chr(34) & "optimaNumber" & Chr(34) & ":null," & Chr(34) & "remarks" & Chr(34) & ":" & Chr(34) & "Błąd generowania zapisu VAT! " & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message & "   " & ex.InnerException.Message) & Chr(34) & "}")
                        Else
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CBłąd generowania zapisu VAT! " & vbNewLine & ex.Message, False, "", False, False)
                            Pobieranie_Danych_XML_Z_Curl(ApiKey, Adres_serwera_HTTP & "updateInvoice", dok1.Identyfikator_Obcy_Dokumentu, "{" & Chr(34) & "accountingId" & Chr(34) & ":" & Chr(34) & "null" & Chr(34) & "," & Chr(34) & "optimaNumber" & Chr(34) & ":null," & Chr(34) & "remarks" & Chr(34) & ":" & Chr(34) & "Błąd generowania zapisu VAT! " & System.Web.HttpUtility.JavaScriptStringEncode(ex.Message) & Chr(34) & "}")
                        End If
                    End Try

                    ' The demo cut-off uses the counter of all documents reached, so the loop
                    ' stops after the first processed document at position ten or later. For
                    ' example, with days over 10 on documents 1 to 9 and day 5 on document 10,
                    ' only document 10 is posted.
                    If JK_Ilosc_Dokumentow >= 10 And JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = True Then
                        JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#CWersja DEMO przenosi max 10 dokumentów!", False, "", False, False)
                        Exit For
                    End If
                Else
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PDokument (" & JK_Ilosc_Dokumentow & "  z " & ___Dokumenty.Dokumenty_VAT.Length & ") (" & dok1.NrDokumentu & ") został pominięty - wersja DEMO!", False, "", False, False)
                End If
            Next

            ' Logs out once after all documents; the status text below is set even when the list
            ' was empty.
            JK_Bibliotekax_4.JK_Module_Optima.Wylogowanie(Nothing, False)
            My.Application.DoEvents()
        End If
        Form1.TSL_Status.Visible = True
        Form1.TSL_Status.Text = "Koniec generowania."
    End Sub

    ''' <summary>
    ''' Creates a contractor from the document's payer in a fresh session and returns it as re-read
    ''' after saving, or the placeholder contractor if anything fails. It must be called while
    ''' JK_OPT_Sesja is open, since the currency is looked up there.
    ''' </summary>
    Public Function Dodaj_KNT(DokVAT As JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class) As CDNHeal.Kontrahent
        Dim NIP_GLN As String
        Dim Kontrahent_KNT As CDNHeal.Kontrahent = Nothing
        ' NIP_GLN is built from country and NIP before Nip_Kraj may be filled from the address
        ' country below, so that later value is not part of it. For example, Nip_Kraj "DE" and a
        ' nine-digit Nip give an eleven-character string.
        NIP_GLN = DokVAT.Podmiot.Nip_Kraj & DokVAT.Podmiot.Nip
        sesja_KNT = Module_OPT.JK_OPT_Login.CreateSession
        Try
            sesja_KNT = Module_OPT.JK_OPT_Login.CreateSession
            Podmioty = sesja_KNT.CreateObject("CDN.Kontrahenci")
            Kontrahent_KNT = Podmioty.addNew()
            With Kontrahent_KNT
                .Export = DokVAT.RodzajTransakcji
                ' Without a NIP country prefix, the address country is written back into the
                ' payer, so the NIP check and NIPKraj below use it.
                If DokVAT.Podmiot.Nip_Kraj.Trim = "" And DokVAT.Podmiot.Adres.Kraj.Trim <> "" Then
                    DokVAT.Podmiot.Nip_Kraj = DokVAT.Podmiot.Adres.Kraj
                End If
                ' The length includes any prefix: 1 to 4 characters mean a GLN, used as both
                ' akronim and GLN; for example, Nip_Kraj "" and Nip "1234".
                If NIP_GLN.Length > 0 And NIP_GLN.Length < 5 Then
                    .Akronim = NIP_GLN
                    .GLN = NIP_GLN
                    .Finalny = 0
                ElseIf NIP_GLN <> "" Then
                    .Finalny = 0
                    Try
                        ' SprawdzNIP returning 0 is taken as an invalid NIP: NIP_GLN is cleared,
                        ' so the NipE assigned below ends up empty. An exception from the check is
                        ' ignored and the NIP is kept.
                        If .NumerNIP.SprawdzNIP(DokVAT.Podmiot.Nip_Kraj, DokVAT.Podmiot.Nip) = 0 Then
                            NIP_GLN = ""
                            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłędny NIP: " & DokVAT.Podmiot.Nip_Kraj & DokVAT.Podmiot.Nip & " !|Akronimem kontrahenta będzie: " & (Now.Ticks), False, "", False, False)
                        Else
                            .NipE = DokVAT.Podmiot.Nip_Kraj & DokVAT.Podmiot.Nip
                        End If
                    Catch ex As Exception
                        JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
                    End Try
                    .NumerNIP.NIPKraj = DokVAT.Podmiot.Nip_Kraj
                    .Akronim = DokVAT.Podmiot.Kod
                    ' NipE ends as NIP_GLN, overriding the value set after a successful check, so
                    ' a country copied from the address above is not part of the stored NipE.
                    .NipE = NIP_GLN

                Else
                    ' With no NIP at all, the contractor gets the payer code as akronim and is
                    ' marked final with 1.
                    .Akronim = DokVAT.Podmiot.Kod
                    .Finalny = 1
                End If

                Dim waluta As CDNHeal.Waluta
                waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Tekst_SQL(DokVAT.Waluta) & "'")
                .Waluta = waluta
                .Nazwa1 = DokVAT.Podmiot.Nazwa1
                .Nazwa2 = DokVAT.Podmiot.Nazwa2
                .Nazwa3 = DokVAT.Podmiot.Nazwa3

                With .Adres
                    .Ulica = DokVAT.Podmiot.Adres.Ulica
                    .KodPocztowyZKreska = DokVAT.Podmiot.Adres.KodPocztowy
                    .Miasto = DokVAT.Podmiot.Adres.Miasto
                    .Kraj = DokVAT.Podmiot.Adres.Kraj
                End With
                ' KrajISO receives the same address country text as the address.
                .KrajISO = DokVAT.Podmiot.Adres.Kraj
                .Telefon = DokVAT.Podmiot.Adres.Telefon
                .Email = DokVAT.Podmiot.Adres.Email
                ' The category goes to the sales or the purchase slot depending on the register
                ' type. An empty code leaves both unset; an unknown one throws, which leads to the
                ' placeholder.
                If DokVAT.Podmiot.Kategoria.Trim = "" Then
                ElseIf DokVAT.TypRejestru = JK_Bibliotekax_4.JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz Then
                    .Kategoria = sesja_KNT.CreateObject("CDN.Kategorie").Item(" Kat_KodSzczegol = '" & Tekst_SQL(DokVAT.Podmiot.Kategoria) & "' ")
                Else
                    .KategoriaZak = sesja_KNT.CreateObject("CDN.Kategorie").Item(" Kat_KodSzczegol = '" & Tekst_SQL(DokVAT.Podmiot.Kategoria) & "' ")
                End If

                ' After saving, the contractor is read back by akronim, so the returned object is
                ' the stored record; it belongs to sesja_KNT, not to JK_OPT_Sesja.
                sesja_KNT.Save()
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PDodano kontrahenta: " & DokVAT.Podmiot.Nazwa1.ToString & " , NIP: " & NIP_GLN, False, "", False, False)

                Kontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & Tekst_SQL(.Akronim) & "'")

            End With

        Catch ex As Exception
            ' Any failure, including a rejected save or a failed read-back, falls back to the
            ' placeholder contractor.
            JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłąd dodawania kontrahenta: " & DokVAT.Podmiot.Nazwa.ToString & " , NIP: " & NIP_GLN & "|Użyję kontrahenta: !NIEOKREŚLONY! ||" & ex.Message, False, "", False, False)
            Kontrahent_KNT = Uzyj_KNT_Nieokreslony_Local(Kontrahent_KNT, DokVAT.Podmiot)
        End Try

        Return Kontrahent_KNT
    End Function

    ''' <summary>
    ''' Loads the contractor coded !NIEOKREŚLONY! in a new session and copies the payer's names,
    ''' address, phone, email and, when it passes the check, NIP onto it, then returns that object.
    ''' The incoming rKontrahent_KNT is replaced by the lookup result, and this function calls no
    ''' Save.
    ''' </summary>
    Private Function Uzyj_KNT_Nieokreslony_Local(ByVal rKontrahent_KNT As CDNHeal.Kontrahent, Podmiot As JK_Bibliotekax_4.JK_Struktury.Podmiot) As CDNHeal.Kontrahent
        sesja_KNT = Module_OPT.JK_OPT_Login.CreateSession
        Dim nazwa As String = "!NIEOKREŚLONY!"
        rKontrahent_KNT = sesja_KNT.CreateObject("CDN.Kontrahenci").Item("Knt_Kod='" & nazwa & "'")
        ' The NIP is copied only when SprawdzNIP returns non-zero; a zero or an exception only
        ' logs a notice and keeps the placeholder's own NipE, which Dodaj_Vat copies to the VAT
        ' record when it is longer than five characters.
        If IsNothing(Podmiot.Nip) = False AndAlso Podmiot.Nip.Trim <> "" Then
            Try
                If rKontrahent_KNT.NumerNIP.SprawdzNIP(Podmiot.Nip_Kraj, Podmiot.Nip) = 0 Then
                    JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłędny NIP: " & Podmiot.Nip_Kraj & Podmiot.Nip & " !||Pomijam NIP w dokumencie!", False, "", False, False)
                Else
                    rKontrahent_KNT.NipE = Podmiot.Nip_Kraj & Podmiot.Nip
                End If
            Catch ex As Exception
                JK_Bibliotekax_4.Module_Form_Status.Form_Status_Dodaj_Opis("#PBłędny NIP: " & Podmiot.Nip_Kraj & Podmiot.Nip & " !||Pomijam NIP w dokumencie!", False, "", False, False)
            End Try

        End If
        ' These values stay on the object that Dodaj_Vat assigns as the record's contractor.
        rKontrahent_KNT.Nazwa1 = Podmiot.Nazwa1
        rKontrahent_KNT.Nazwa2 = Podmiot.Nazwa2
        rKontrahent_KNT.Nazwa3 = Podmiot.Nazwa3
        rKontrahent_KNT.Adres.Ulica = Podmiot.Adres.Ulica
        rKontrahent_KNT.Adres.KodPocztowyZKreska = Podmiot.Adres.KodPocztowy
        rKontrahent_KNT.Adres.Miasto = Podmiot.Adres.Miasto
        rKontrahent_KNT.Adres.Kraj = Podmiot.Adres.Kraj
        rKontrahent_KNT.Telefon = Podmiot.Adres.Telefon
        rKontrahent_KNT.Email = Podmiot.Adres.Email

        JK_Bibliotekax_4.Module_JK_Funkcje.Pause()
        Return rKontrahent_KNT
    End Function

    ''' <summary>
    ''' Doubles each apostrophe so a value can sit inside the quoted filter strings built for Item,
    ''' and the concatenation turns Nothing into an empty string; for example, ab'c becomes ab''c.
    ''' </summary>
    Private Function Tekst_SQL(ByVal tekst As String) As String
        Return (tekst & "").Replace("'", "''")
    End Function
#End Region

End Module
