' Builds analytical description entries on a dimensioned document, each tied to one value line of
' the document and carrying dimension values and a percentage. Dodaj_Opis_procentowy_by_WymiarID
' does the work in steps. It adds an entry and finds the line key through
' WartoscPozycji_by_Typ_Lp. It gathers the dimension IDs allowed by the document's description
' definition through NazwaWymiaru and WartosciWymiaru. It then turns each requested value text
' into its key with WartoscWymiaru_by_Wartosc. All lookups read ADODB recordsets from the document
' and return an empty result when a recordset is missing or has no rows. Lista_Wymiarow_OPT
' separately caches an ID-to-code map of all dimensions from the database.
Imports ADODB
Imports CDNOSAY
Imports JK_Bibliotekax_4.Module_Form_Status
Imports JK_Bibliotekax_4.JK_ENUM
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Walidacja_Danych


Module JK_OpisAnalityczny
    Structure OpisAnalityczny_class
        ''' <summary>
        ''' Positive members select a line of one position and negative members a document-level
        ''' line. WartoscPozycji_by_Typ_Lp branches on the sign and compares names built from a
        ''' prefix and the key's type segment against the enum names.
        ''' </summary>
        Enum Typ_Pozycji_Opisu_Enum
            Pozycja_Netto = 1
            Pozycja_KwotaVAT = 2
            Pozycja_Brutto = 3
            Dokument_Netto = -1
            Dokument_KwotaVAT = -2
            Dokument_Brutto = -3

        End Enum
        Private _Lista_Wymiarow_OPT As Dictionary(Of Integer, String)

        Public ReadOnly Property Lista_Wymiarow_OPT As Dictionary(Of Integer, String)
            Get
                ' Filled on first read only: the whole CDN.Wymiary table is loaded once as
                ' ID-to-code pairs. Because this is a structure, the cache belongs to each
                ' instance, so a copy taken before the first read loads its own. A repeated
                ' Wyy_WyyID would make Add throw.
                If IsNothing(_Lista_Wymiarow_OPT) Then
                    _Lista_Wymiarow_OPT = New Dictionary(Of Integer, String)

                    Dim sql_tabelaWym As DataTable = Tabela_Select("Wyy_WyyID, Wyy_Kod", "CDN.Wymiary")
                    For Each row As DataRow In sql_tabelaWym.Rows
                        _Lista_Wymiarow_OPT.Add(CInt(row("Wyy_WyyID")), CStr(row("Wyy_Kod")))
                    Next
                End If
                Return _Lista_Wymiarow_OPT
            End Get
        End Property

        Public Function Lista_Wymiarow_OPT_oddaj_KodWymiaru(Wymiar_ID As Integer) As String
            Dim KodWymiaru As String = ""
            ' When the ID is absent, TryGetValue sets KodWymiaru to Nothing. The check below
            ' treats that like a blank code, logs the warning and returns Nothing.
            Lista_Wymiarow_OPT.TryGetValue(Wymiar_ID, KodWymiaru)

            If IsNothing(KodWymiaru) OrElse KodWymiaru.Trim = "" Then
                Form_Status_Dodaj_Opis("#PNie odnalazłem kodu wymiaru po jego ID: " & Wymiar_ID & vbCrLf &
                              "Nie ustawię tej informacji!")
            End If
            Return KodWymiaru
        End Function


        Structure Wymiar_Wartosc_Class
            Public WymiarID As Integer
            Public WymiarKod As String
            Public Wartosc As String
        End Structure

        Public Sub Dodaj_Opis_procentowy_by_WymiarID(ByRef DokumentWymiarowany As CDNOSAY.IDokumentWymiarowany,
                                                     Wymiary As List(Of Wymiar_Wartosc_Class),
                                                     Typ_Pozycji_Opisu As Typ_Pozycji_Opisu_Enum, Procent As Double,
                                                     Lp_Pozycji As Integer)
            Dim OpisAnalityczny As IOpisAY
            Dim Wartosc As String
            Dim Wymiar_Nazwa As String
            Dim Lista_Wymiarow_OPT_KodWartosc As String

            ' The entry is added before any lookup, so it stays in the collection even when the
            ' line key or some dimension values are not found.
            OpisAnalityczny = DokumentWymiarowany.OpisAnalityczyCollection.AddNew

            ' Pozycja receives the whole key of the matching value line, or an empty string when
            ' no line of that type and number exists.
            Wartosc = WartoscPozycji_by_Typ_Lp(DokumentWymiarowany, Typ_Pozycji_Opisu, Lp_Pozycji)
            OpisAnalityczny.SetWartosc("Pozycja", Wartosc)


            Dim dokumentWymiarowanyDefinicjaOpisuAnalitycznego As Recordset = DokumentWymiarowany.DefinicjaOpisuAnalitycznego
            Dim listaWartosci_Wymiarow_ID As New List(Of String)
            ' Each field of the definition recordset names one dimension. With no recordset the
            ' upper bound is 0 - 1, so the loop is skipped and no dimension value is set below.
            For i As Integer = 0 To If(IsNothing(dokumentWymiarowanyDefinicjaOpisuAnalitycznego), 0, dokumentWymiarowanyDefinicjaOpisuAnalitycznego.Fields.Count) - 1


                Wymiar_Nazwa = NazwaWymiaru(DokumentWymiarowany, i)
                listaWartosci_Wymiarow_ID.AddRange(WartosciWymiaru(DokumentWymiarowany, Wymiar_Nazwa))
            Next


            For i As Integer = 0 To Wymiary.Count - 1

                ' The Integer ID is matched against a list of strings through its text form, so ID
                ' 7 matches only "7". Requested dimensions whose ID the definition does not allow
                ' are skipped without a message.
                If listaWartosci_Wymiarow_ID.Contains(Wymiary(i).WymiarID) Then
                    Lista_Wymiarow_OPT_KodWartosc = WartoscWymiaru_by_Wartosc(DokumentWymiarowany, Wymiary(i).WymiarKod, Wymiary(i).Wartosc)
                    If Lista_Wymiarow_OPT_KodWartosc.Trim = "" Then
                        Form_Status_Dodaj_Opis("#PNie odnalazłem wartości wymiaru: " & Wymiary(i).Wartosc & " dla wymiaru: " & Wymiary(i).WymiarKod & vbCrLf &
                                             "Nie ustawię tej informacji!")
                    End If
                    ' The value is set even when the lookup came back blank, so the entry then
                    ' holds an empty value for that dimension.
                    OpisAnalityczny.SetWartosc(Wymiary(i).WymiarKod, Lista_Wymiarow_OPT_KodWartosc)

                End If
            Next
            ' The percentage is set last, after the line key and all dimension values.
            OpisAnalityczny.Procent = Procent
            Form_Status_Dodaj_Opis("#S   dodano opis analityczny, dla pozycji: " & Wartosc)
        End Sub

        Public Function NazwaWymiaru(ByRef dokumentWymiarowany As CDNOSAY.IDokumentWymiarowany, index As Integer) As String
            Dim result As String = ""

            Dim Recordset As Recordset
            Recordset = dokumentWymiarowany.DefinicjaOpisuAnalitycznego

            If IsNothing(Recordset) Then
                Return result
            End If

            ' An index at or past Fields.Count returns "" instead of raising; with three fields,
            ' index 3 gives "".
            If Recordset.Fields.Count <= index Then
                Return result
            End If
            Return Recordset.Fields.Item(index).Name
        End Function

        Public Function WartoscPozycji_by_Typ_Lp(ByRef DokumentWymiarowany As CDNOSAY.IDokumentWymiarowany,
                                                 Typ_Pozycji_Opisu As Typ_Pozycji_Opisu_Enum,
                                                 Lp_Pozycji As Integer) As String
            Dim Wartosc As String = ""
            Dim toks1() As String
            Dim dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego As ADODB.Recordset = DokumentWymiarowany.WartosciPozycjiWymiaruAnalitycznego
            If IsNothing(dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego) Then
                Return Wartosc
            End If
            If dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.RecordCount = 0 Then
                Return Wartosc
            End If
            dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.MoveFirst()
            toks1 = {}
            ' toks2Lista holds the names JK_Enum_GetNames returns for the requested type. A key
            ' matches when the name built from its type segment is in that list.
            Dim toks2Lista As List(Of String) = JK_Enum_GetNames(Typ_Pozycji_Opisu)


            ' Negative types check only the type segment and return the first matching key,
            ' whatever its line number. Positive types also require the line-number segment to
            ' equal Lp_Pozycji.
            If Typ_Pozycji_Opisu < 0 Then

                'pierwsza wartosc danego typu (dokument_netto itp.)
                For j As Integer = 0 To dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.RecordCount - 1
                    ' Each Key is split on "/": segment 1 holds the line number and segment 2 the
                    ' type. Every key therefore needs at least three segments for toks1(2) to
                    ' exist.
                    Wartosc = dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.Fields.Item("Key").Value.ToString

                    toks1 = Wartosc.Split("/")
                    If toks2Lista.Contains("Dokument_" & toks1(2)) Then Return Wartosc
                    dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.MoveNext()
                Next
            Else
                Dim toks3() As String = {}
                For j As Integer = 0 To dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.RecordCount - 1
                    Wartosc = dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.Fields.Item("Key").Value.ToString

                    toks1 = Wartosc.Split("/")
                    ' For position keys the type segment may hold comma-separated parts, and only
                    ' the first is used. Key "a/3/Netto,x" gives line "3" and type "Netto", which
                    ' is tested as "Pozycja_Netto".
                    toks3 = toks1(2).Split(",")

                    ' The string Lp is compared numerically with the Integer, and And evaluates
                    ' both sides, so a non-numeric segment throws even when the type differs. If
                    ' nothing matches, "" is returned.
                    If toks2Lista.Contains("Pozycja_" & toks3(0)) And toks1(1) = Lp_Pozycji Then Return Wartosc
                    dokumentWymiarowanyWartosciPozycjiWymiaruAnalitycznego.MoveNext()
                Next
            End If
            ' Reached when no key matched. The last key read is not returned, so callers get "".
            Return ""
        End Function
        'od Wartośc wymiaru zwraca Numer (KeyValue)

        Public Function WartoscWymiaru_by_Wartosc(ByRef dokumentWymiarowany As CDNOSAY.IDokumentWymiarowany, name As String,
                                                  Wartosc As String) As String
            Dim result As String = ""
            Dim toks() As String
            Dim wartoscWymiaru As String

            Dim wartosciWymiaruAnalitycznego As ADODB.Recordset =
                                       dokumentWymiarowany.WartosciWymiaruAnalitycznego_all(name)

            If IsNothing(wartosciWymiaruAnalitycznego) Then
                Return result

            End If

            If wartosciWymiaruAnalitycznego.RecordCount = 0 Then
                Return result
            End If

            wartosciWymiaruAnalitycznego.MoveFirst()
            toks = {}
            While Not wartosciWymiaruAnalitycznego.EOF

                wartoscWymiaru = wartosciWymiaruAnalitycznego.Fields.Item("Description1").Value.ToString

                If wartoscWymiaru.Length <> 0 Then
                    ' Descriptions are compared trimmed and case-insensitively, so " abc" matches
                    ' "ABC". Blank descriptions are skipped, and the first match ends the scan.
                    If wartoscWymiaru.Trim.ToUpper = Wartosc.Trim.ToUpper Then

                        result = wartosciWymiaruAnalitycznego.Fields.Item("KeyValue").Value.ToString

                        Exit While
                    End If
                End If
                wartosciWymiaruAnalitycznego.MoveNext()
            End While


            ' Returns the trimmed KeyValue of the match, or "" when nothing matched;
            ' Dodaj_Opis_procentowy_by_WymiarID warns on "".
            Return result.Trim

        End Function

        ''' <summary>
        ''' Returns the WyyID of every value row of the named dimension as text.
        ''' Dodaj_Opis_procentowy_by_WymiarID merges these lists over all defined dimensions into
        ''' the set of allowed IDs.
        ''' </summary>
        Public Function WartosciWymiaru(ByRef dokumentWymiarowany As CDNOSAY.IDokumentWymiarowany,
                                         name As String) As List(Of String)
            Dim listaWartosciWymiaru As New List(Of String)
            Dim ListaWym_ID As New List(Of String)
            Dim wartosciWymiaruAnalitycznego As ADODB.Recordset =
                                       dokumentWymiarowany.WartosciWymiaruAnalitycznego_all(name)

            If IsNothing(wartosciWymiaruAnalitycznego) Then
                Return listaWartosciWymiaru
            End If
            If wartosciWymiaruAnalitycznego.RecordCount = 0 Then
                Return listaWartosciWymiaru
            End If

            wartosciWymiaruAnalitycznego.MoveFirst()

            For j As Integer = 0 To wartosciWymiaruAnalitycznego.RecordCount - 1

                ListaWym_ID.Add(wartosciWymiaruAnalitycznego.Fields.Item("WyyID").Value.ToString)
                wartosciWymiaruAnalitycznego.MoveNext()
            Next
            ' With no recordset or no rows, the separate empty list is returned instead, so
            ' callers always get a list and never Nothing.
            Return ListaWym_ID

        End Function
    End Structure
End Module
