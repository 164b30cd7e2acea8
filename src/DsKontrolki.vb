''' <summary>
''' Zbiór danych ustawień kontrolek zapisywany do rejestru jako XML: tabela Kolumny z modułem
''' (tabelą), nazwą, szerokością i pozycją kolumny.
''' </summary>
Public Class DsKontrolki
    Inherits DataSet

    ''' <summary>
    ''' This holds a typed reference to the only table of the set, so callers need no lookup by
    ''' name.
    ''' </summary>
    Private tabela_kolumny As KolumnyDataTable

    Public Sub New()
        ' The DataSetName becomes the root element name of the XML that WriteXml writes.
        MyBase.New("DsKontrolki")
        tabela_kolumny = New KolumnyDataTable
        ' The table must belong to Tables, or ReadXml and WriteXml would skip it.
        Tables.Add(tabela_kolumny)
    End Sub

    Public ReadOnly Property Kolumny() As KolumnyDataTable
        Get
            Return tabela_kolumny
        End Get
    End Property

    Public Class KolumnyDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("Kolumny")
            ' These names must match the strings used by the KolumnyRow properties, or the setters
            ' and getters throw.
            Columns.Add("Modul", GetType(String))
            Columns.Add("Nazwa", GetType(String))
            Columns.Add("Szerokosc", GetType(Integer))
            Columns.Add("Index", GetType(Integer))
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Function NewKolumnyRow() As KolumnyRow
            ' The cast works because NewRowFromBuilder creates every row, but the row still has to
            ' be added to Rows by the caller.
            Return CType(NewRow(), KolumnyRow)
        End Function

        ''' <summary>
        ''' Każdy wiersz tabeli, także wczytany przez ReadXml, jest typu KolumnyRow.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New KolumnyRow(builder)
        End Function
    End Class

    ''' <summary>
    ''' Wiersz tabeli Kolumny. Właściwości z końcówką NZ zwracają "" lub 0 zamiast DBNull.
    ''' </summary>
    Public Class KolumnyRow
        Inherits DataRow

        ''' <summary>
        ''' Friend keeps row creation inside the library, where the table's builder provides it.
        ''' </summary>
        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' The setters are write-only, so values are read back through the NZ properties.
        ''' </summary>
        Public WriteOnly Property Modul() As String
            Set(ByVal Value As String)
                Me("Modul") = Value
            End Set
        End Property
        Public WriteOnly Property Nazwa() As String
            Set(ByVal Value As String)
                Me("Nazwa") = Value
            End Set
        End Property
        Public WriteOnly Property Szerokosc() As Integer
            Set(ByVal Value As Integer)
                Me("Szerokosc") = Value
            End Set
        End Property
        Public WriteOnly Property Index() As Integer
            Set(ByVal Value As Integer)
                Me("Index") = Value
            End Set
        End Property

        Public ReadOnly Property ModulNZ() As String
            Get
                ' A row with only Modul set gives NazwaNZ "", SzerokoscNz 0 and IndexNZ 0, with no
                ' cast exception.
                Return If(IsNull("Modul"), "", CStr(Me("Modul")))
            End Get
        End Property
        Public ReadOnly Property NazwaNZ() As String
            Get
                Return If(IsNull("Nazwa"), "", CStr(Me("Nazwa")))
            End Get
        End Property
        Public ReadOnly Property SzerokoscNz() As Integer
            Get
                ' An unset width and a stored 0 both return 0 and cannot be told apart.
                Return If(IsNull("Szerokosc"), 0, CInt(Me("Szerokosc")))
            End Get
        End Property
        Public ReadOnly Property IndexNZ() As Integer
            Get
                Return If(IsNull("Index"), 0, CInt(Me("Index")))
            End Get
        End Property
    End Class

End Class
