' Stand-in for the Optima host: the company database, a DataSet kept in an XML file.
' The working file is named by the environment variable OPTIMA_BAZA (default ~/.optima/Baza_Firmy.xml);
' when it does not exist it starts as a copy of the seed Baza_Firmy.xml shipped beside the program.
Namespace Global.CDNBase

    Public Module Baza

        Private _Dane As DataSet
        Private _Plik As String

        Public ReadOnly Property Plik_Bazy As String
            Get
                Dim plik As String = Environment.GetEnvironmentVariable("OPTIMA_BAZA")
                If String.IsNullOrEmpty(plik) Then
                    plik = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".optima", "Baza_Firmy.xml")
                End If
                Return plik
            End Get
        End Property

        ''' <summary>
        ''' The company database, read again whenever OPTIMA_BAZA names another file.
        ''' </summary>
        Public ReadOnly Property Dane As DataSet
            Get
                Dim plik As String = Plik_Bazy
                If _Dane Is Nothing OrElse plik <> _Plik Then
                    If Not File.Exists(plik) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(plik)))
                        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Baza_Firmy.xml"), plik)
                    End If
                    Dim nowe As DataSet = Schemat()
                    nowe.ReadXml(plik, XmlReadMode.IgnoreSchema)
                    For Each t As DataTable In nowe.Tables
                        For Each w As DataRow In t.Rows
                            For Each c As DataColumn In t.Columns
                                If w.IsNull(c) AndAlso c.DefaultValue IsNot DBNull.Value Then w(c) = c.DefaultValue
                            Next
                        Next
                    Next
                    _Dane = nowe
                    _Plik = plik
                End If
                Return _Dane
            End Get
        End Property

        Private Function Schemat() As DataSet
            Dim ds As New DataSet("Baza_Firmy")
            Tabela(ds, "CDN.Operatorzy", "Ope_OpeID", "Ope_Kod", "Ope_Haslo")
            Tabela(ds, "CDN.Firmy", "Fir_FirID", "Fir_Nazwa")
            Tabela(ds, "CDN.Kontrahenci", "Knt_KntId", "Knt_Kod", "Knt_GLN", "Knt_Nip", "Knt_NipKraj", "Knt_Nazwa1", "Knt_Nazwa2", "Knt_Nazwa3",
                   "Knt_Finalny:I", "Knt_Export:I", "Knt_Ulica", "Knt_KodPocztowy", "Knt_Miasto", "Knt_Kraj", "Knt_KrajISO", "Knt_Dodatkowe",
                   "Knt_Telefon", "Knt_Telefon2", "Knt_Email", "Knt_DokumentTozsamosci", "Knt_Waluta", "Knt_KatID:I", "Knt_KatZakID:I")
            Tabela(ds, "CDN.FormyPlatnosci", "FPl_FPlId", "FPl_Nazwa")
            Tabela(ds, "CDN.Waluty", "WNa_WNaID", "WNa_Symbol")
            Tabela(ds, "CDN.Kategorie", "Kat_KatID", "Kat_KodSzczegol", "Kat_Opis")
            Tabela(ds, "CDN.DefAtrybuty", "DeA_DeAID", "DeA_Kod")
            Tabela(ds, "CDN.TypyKursowWalut", "Wku_WkuID", "Wku_Nazwa")
            Tabela(ds, "CDN.Wymiary", "Wyy_WyyID", "Wyy_Kod")
            Tabela(ds, "CDN.WymiaryWartosci", "WyW_WyWID", "WyW_Opis", "WyW_WyyID:I")
            Tabela(ds, "CDN.VatNag", "VaN_VaNID", "VaN_IdentKsieg", "VaN_Rejestr", "VaN_Typ:I", "VaN_Dokument", "VaN_DataZap:D", "VaN_DataOpe:D",
                   "VaN_DataWys:D", "VaN_Termin:D", "VaN_PodID:I", "VaN_PodNazwa1", "VaN_PodNazwa2", "VaN_PodNazwa3", "VaN_PodNip",
                   "VaN_PodDodatkowe", "VaN_FPlID:I", "VaN_Waluta", "VaN_KodKrajuOSS", "VaN_Export:I", "VaN_KatID:I", "VaN_KategoriaOpis",
                   "VaN_Korekta:I", "VaN_KorektaDo", "VaN_RozliczacVAT:I", "VaN_JPK_FA:I", "VaN_KursL:F", "VaN_KursM:F")
            Tabela(ds, "CDN.VatTab", "VaT_VaTID", "VaT_Lp:I", "VaT_VaNID:I", "VaT_KatID:I", "VaT_Kat2ID:I", "VaT_KatOpis", "VaT_Kat2Opis",
                   "VaT_Stawka:F", "VaT_Flaga:I", "VaT_Netto:N", "VaT_VAT:N", "VaT_Brutto:N", "VaT_Odliczenia:I", "VaT_RodzajZakupu:I")
            Tabela(ds, "CDN.DokAtrybuty", "DAt_DAtID", "DAt_WartoscTxt", "DAt_VaNID:I", "DAt_DeAID:I")
            Tabela(ds, "CDN.OpisAnalit", "OPA_OPAID", "OPA_Pozycja", "OPA_VaNID:I", "OPA_Wartosci", "OPA_Procent:F")
            Return ds
        End Function

        ''' <summary>
        ''' The first column is the Integer ID; a suffix :I, :D, :N or :F makes a column Integer, Date,
        ''' Decimal or Double, any other is text.
        ''' </summary>
        Private Sub Tabela(ds As DataSet, nazwa As String, ParamArray kolumny() As String)
            Dim t As DataTable = ds.Tables.Add(nazwa)
            t.Columns.Add(kolumny(0), GetType(Integer))
            For Each kolumna As String In kolumny.Skip(1)
                Dim czesci() As String = kolumna.Split(":"c)
                Dim c As DataColumn
                Select Case If(czesci.Length > 1, czesci(1), "")
                    Case "I" : c = t.Columns.Add(czesci(0), GetType(Integer)) : c.DefaultValue = 0
                    Case "D" : c = t.Columns.Add(czesci(0), GetType(Date))
                    Case "N" : c = t.Columns.Add(czesci(0), GetType(Decimal)) : c.DefaultValue = 0D
                    Case "F" : c = t.Columns.Add(czesci(0), GetType(Double)) : c.DefaultValue = 0.0
                    Case Else : c = t.Columns.Add(czesci(0), GetType(String)) : c.DefaultValue = ""
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Writes one object: a new one (ID 0) gets the next ID of its table and is added only when
        ''' its own Zapisz does not throw.
        ''' </summary>
        Friend Sub Zapisz(o As Rekord)
            Dim t As DataTable = Dane.Tables(o.Tabela)
            Dim kolumnaID As String = t.Columns(0).ColumnName
            If o.ID = 0 Then
                Dim w As DataRow = t.NewRow
                w(0) = If(t.Rows.Count = 0, 1, CInt(t.Compute("MAX(" & kolumnaID & ")", "")) + 1)
                o.Zapisz(w)
                t.Rows.Add(w)
                o.ID = w(0)
            Else
                o.Zapisz(t.Select(kolumnaID & " = " & o.ID)(0))
            End If
        End Sub

        Friend Sub Zapisz_Plik()
            Dane.WriteXml(_Plik)
        End Sub
    End Module

    ''' <summary>
    ''' An object of the host held by a session: its table, its ID and the second column as its code.
    ''' </summary>
    Public Class Rekord
        Friend ReadOnly Tabela As String
        Public Property ID As Integer
        Public Property Kod As String = ""

        Friend Sub New(tabela As String)
            Me.Tabela = tabela
        End Sub

        Friend Overridable Sub Wczytaj(w As DataRow)
            ID = w(0)
            Kod = w(1).ToString
        End Sub

        Friend Overridable Sub Zapisz(w As DataRow)
        End Sub
    End Class
End Namespace
