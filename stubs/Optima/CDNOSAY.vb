' Stand-in for the Optima host: CDNOSAY, analytic descriptions of a dimensioned document.
Namespace Global.CDNOSAY

    ''' <summary>
    ''' Analytic descriptions of a dimensioned document, and a small ADO recordset. OpisyAnalityczne
    ''' collects OpisAY lines, and each line saves its values as one CDN.OpisAnalit row under the
    ''' document's VaNID. Recordset, Fields and Field read a DataTable one row at a time: MoveNext
    ''' moves on a row and EOF turns true past the last row.
    ''' </summary>
    Public Interface IDokumentWymiarowany
        ReadOnly Property DefinicjaOpisuAnalitycznego As ADODB.Recordset
        ReadOnly Property WartosciPozycjiWymiaruAnalitycznego As ADODB.Recordset
        Function WartosciWymiaruAnalitycznego_all(Kod As String) As ADODB.Recordset
        ReadOnly Property OpisAnalityczyCollection As OpisyAnalityczne
    End Interface

    Public Interface IOpisAY
        Sub SetWartosc(Pole As String, Wartosc As Object)
        Property Procent As Double
    End Interface

    Public Class OpisyAnalityczne
        Inherits List(Of OpisAY)

        Public Function AddNew() As IOpisAY
            Dim o As New OpisAY
            Add(o)
            Return o
        End Function
    End Class

    ''' <summary>
    ''' One line of a description: its "Pozycja" key, the values of its dimensions ("Kod=KeyValue;...")
    ''' and its percentage.
    ''' </summary>
    Public Class OpisAY
        Inherits CDNBase.Rekord
        Implements IOpisAY

        Friend VaNID As Integer
        Private ReadOnly Wartosci As New List(Of KeyValuePair(Of String, String))
        Public Property Procent As Double Implements IOpisAY.Procent

        Public Sub New()
            MyBase.New("CDN.OpisAnalit")
        End Sub

        Public Sub SetWartosc(Pole As String, Wartosc As Object) Implements IOpisAY.SetWartosc
            Wartosci.Add(New KeyValuePair(Of String, String)(Pole, Wartosc & ""))
        End Sub

        Friend Overrides Sub Zapisz(w As DataRow)
            w("OPA_VaNID") = VaNID
            w("OPA_Pozycja") = Wartosci.Where(Function(p) p.Key = "Pozycja").Select(Function(p) p.Value).LastOrDefault & ""
            w("OPA_Wartosci") = String.Join(";", Wartosci.Where(Function(p) p.Key <> "Pozycja").Select(Function(p) p.Key & "=" & p.Value))
            w("OPA_Procent") = Procent
        End Sub
    End Class
End Namespace

Namespace Global.ADODB
    ''' <summary>
    ''' Stand-in for an ADO recordset over a DataTable: its fields and a current row.
    ''' </summary>
    Public Class Recordset
        Private ReadOnly Tabela As DataTable
        Private Pozycja As Integer

        Public Sub New(tabela As DataTable)
            Me.Tabela = tabela
        End Sub

        Public ReadOnly Property Fields As New Fields(Me)

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Tabela.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Pozycja >= Tabela.Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            Pozycja = 0
        End Sub

        Public Sub MoveNext()
            Pozycja += 1
        End Sub

        Friend ReadOnly Property Kolumny As DataColumnCollection
            Get
                Return Tabela.Columns
            End Get
        End Property

        Friend Function Wartosc(kolumna As DataColumn) As Object
            Return Tabela.Rows(Pozycja)(kolumna)
        End Function
    End Class

    Public Class Fields
        Private ReadOnly Recordset As Recordset

        Friend Sub New(recordset As Recordset)
            Me.Recordset = recordset
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Recordset.Kolumny.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                Return New Field(Recordset, If(TypeOf Index Is String, Recordset.Kolumny(CStr(Index)), Recordset.Kolumny(CInt(Index))))
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly Recordset As Recordset
        Private ReadOnly Kolumna As DataColumn

        Friend Sub New(recordset As Recordset, kolumna As DataColumn)
            Me.Recordset = recordset
            Me.Kolumna = kolumna
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Kolumna.ColumnName
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return Recordset.Wartosc(Kolumna)
            End Get
        End Property
    End Class
End Namespace
