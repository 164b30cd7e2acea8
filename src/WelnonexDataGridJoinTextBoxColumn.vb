''' <summary>
''' Read-only grid column that shows, for each row, a value taken from that row's parent row through
''' a DataRelation. GetColumnValueAtRow finds the parent row, reads RelatedColumn, and formats the
''' text through Maskownica when a Format or Maska is set. Only Parent relations are handled. Any
''' failure along the way, or a missing relation or column, shows an empty cell. Commit reports
''' success without writing, and ReadOnly always reads True.
''' </summary>
Public Class WelnonexDataGridJoinTextBoxColumn
    Inherits DataGridTextBoxColumn
    Public relation_ As System.Data.DataRelation
    ''' <summary>
    ''' Parent is the default. ShouldSerializeRelationType writes the value only when it differs.
    ''' </summary>
    Private relation_type As RelationTypeEnum = RelationTypeEnum.Parent
    Private related_column As System.Data.DataColumn
    ''' <summary>
    ''' Tied to the column's TextBox. It holds the Format, Maska and TypDanych used when building
    ''' the display text.
    ''' </summary>
    Private formatowanie_ As Maskownica
    Public Sub New()
        ' This constructor also makes the TextBox itself read-only. The other constructor only
        ' sets the column's ReadOnly.
        MyBase.TextBox.ReadOnly = True
        formatowanie_ = New Maskownica(MyBase.TextBox)
        MyBase.ReadOnly = True
    End Sub
    Public Sub New(ByVal _relation As System.Data.DataRelation, ByVal _relation_type As RelationTypeEnum, ByVal _related_column As System.Data.DataColumn)
        relation_ = _relation
        Me.relation_type = _relation_type
        related_column = _related_column
        formatowanie_ = New Maskownica(MyBase.TextBox)
        ' This goes through the overloaded ReadOnly below, which forces the base value to True.
        Me.ReadOnly = True
    End Sub
    ''' <summary>
    ''' The getter always returns True and the setter ignores Value. With ShouldSerializeReadOnly
    ''' returning False, the flag is never written by the designer.
    ''' </summary>
    <ComponentModel.DefaultValue(False), ComponentModel.DesignerSerializationVisibilityAttribute(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Overloads Property [ReadOnly]() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            MyBase.ReadOnly = True
        End Set
    End Property
    <ComponentModel.Category("Data"), System.ComponentModel.DefaultValue("")> _
    Public Property Relation() As System.Data.DataRelation
        Get
            Return relation_
        End Get
        Set(ByVal Value As System.Data.DataRelation)
            relation_ = Value
        End Set
    End Property
    Private Function ShouldSerializeRelation() As Boolean
        Return Not Relation Is Nothing
    End Function
    <ComponentModel.Category("Data")> _
    Public Property RelationType() As RelationTypeEnum
        Get
            Return Me.relation_type
        End Get
        Set(ByVal Value As RelationTypeEnum)
            Me.relation_type = Value
        End Set
    End Property
    <ComponentModel.Category("Data")> _
    Public Property RelatedColumn() As System.Data.DataColumn
        Get
            Return related_column
        End Get
        Set(ByVal Value As System.Data.DataColumn)
            related_column = Value
        End Set
    End Property
    <System.ComponentModel.Category("Formatowanie"), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Formatowanie() As Maskownica
        Get
            Return formatowanie_
        End Get
    End Property
    <System.ComponentModel.Category("Formatowanie"), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Format() As String
        Get
            Return formatowanie_.Format
        End Get
        Set(ByVal Value As String)
            formatowanie_.Format = Value
        End Set
    End Property
    <System.ComponentModel.Category("Formatowanie"), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Maska() As String
        Get
            Return formatowanie_.Maska
        End Get
        Set(ByVal Value As String)
            formatowanie_.Maska = Value
        End Set
    End Property
    Private Function ShouldSerializeReadOnly() As Boolean
        Return False
    End Function
    Private Function ShouldSerializeRelationType() As Boolean
        Return Me.RelationType <> RelationTypeEnum.Parent
    End Function
    Private Function ShouldSerializeRelatedColumn() As Boolean
        Return Not Me.RelatedColumn Is Nothing
    End Function
    Protected Overrides Function GetColumnValueAtRow(ByVal cm As CurrencyManager, ByVal RowNum As Integer) As Object
        ' Both the relation and the related column must be set, otherwise the cell is blank.
        If Not relation_ Is Nothing And Not related_column Is Nothing Then
            Try
                ' The cast expects the bound list to be a DataView. Any other list type throws and
                ' ends in the Catch, giving "".
                Dim master_row As System.Data.DataRow = CType(cm.List, DataView)(RowNum).Row
                Dim related_row As System.Data.DataRow

                Select Case Me.relation_type
                    Case RelationTypeEnum.Child
                        Throw New NotImplementedException("Tylko relacje Parent.")
                    Case RelationTypeEnum.Parent
                        ' GetParentRow returns Nothing for a row without a parent. The next line
                        ' then throws, and the cell shows "".
                        related_row = master_row.GetParentRow(Relation)
                    Case Else
                        Throw New NotImplementedException()
                End Select

                Dim val As String = related_row.Item(Me.related_column).ToString

                ' Formatting runs when either Format or Maska is non-empty. Otherwise the raw
                ' ToString text is returned.
                If formatowanie_.Format > "" Or formatowanie_.Maska > "" Then

                    ' A fresh Maskownica is built on each call with the column's data type, so the
                    ' instance bound to the TextBox is not changed while cells are drawn.
                    Dim mask As New Maskownica(formatowanie_.TypDanych)
                    mask.Format = Me.formatowanie_.Format
                    mask.Maska = Me.formatowanie_.Maska
                    mask.Value = val
                    val = mask.ToString

                End If

                Return val

            Catch
                Return ""
            End Try
        Else
            Return ""
        End If

    End Function
    Protected Overrides Function Commit(ByVal cm As CurrencyManager, ByVal RowNum As Integer) As Boolean
        ' Returning True without writing anything means edits are never stored. The column only
        ' displays.
        Return True
    End Function
    ''' <summary>
    ''' Child is declared but GetColumnValueAtRow rejects it.
    ''' </summary>
    Public Enum RelationTypeEnum
        Parent
        Child
    End Enum
End Class
