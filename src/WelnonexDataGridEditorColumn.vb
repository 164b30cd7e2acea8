Imports System.ComponentModel

''' <summary>
''' Kolumna siatki edytowana kontrolką WelnonexDataGridEditor. Edit kładzie pole edytora na
''' komórce, wartość przyjęta w edytorze (zdarzenie Change) trafia do komórki przez Value
''' (SetColumnValueAtRow), Commit kończy edycję w edytorze, a Paint rysuje DisplayString wartości.
''' </summary>
Public Class WelnonexDataGridEditorColumn
    Inherits DataGridColumnStyle
    ''' <summary>
    ''' Shared with the editor control: its Change event feeds Value, and Edit moves the control
    ''' onto the cell being edited.
    ''' </summary>
    Private WithEvents edytor As WelnonexDataGridEditor
    ''' <summary>
    ''' Źródło i wiersz edytowanej komórki; Nothing poza edycją.
    ''' </summary>
    Private zrodlo As CurrencyManager
    ''' <summary>
    ''' Meaningful only while zrodlo is set; both are filled in by Edit and cleared by ukryj.
    ''' </summary>
    Private wiersz As Integer

    ''' <summary>
    ''' The editor stays hidden until Edit places it over a cell.
    ''' </summary>
    Public Sub New(ByVal _editor As WelnonexDataGridEditor)
        edytor = _editor
        edytor.Visible = False
    End Sub

    <Browsable(False)> _
    Public ReadOnly Property EditControl() As WelnonexDataGridEditor
        Get
            Return edytor
        End Get
    End Property

    <DefaultValue(True), Category("Behavior")> _
    Public Property GridCellReadOnly() As Boolean
        Get
            Return edytor.GridCellReadOnly
        End Get
        Set(ByVal Value As Boolean)
            edytor.GridCellReadOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Wartość edytowanej komórki. Zapis (Nothing jako DBNull, po zamianie na typ kolumny) zmienia
    ''' komórkę tylko w trakcie edycji i tylko, gdy wartość jest inna.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Value() As Object
        Get
            ' Outside editing there is no cell, so Nothing is returned instead of a value from
            ' some row.
            If zrodlo Is Nothing Then Return Nothing
            Return GetColumnValueAtRow(zrodlo, wiersz)
        End Get
        Set(ByVal Value As Object)
            If zrodlo Is Nothing Then Exit Property
            ' Conversion happens before the comparison, so text "12" for an Integer column becomes
            ' 12 and an unchanged cell holding 12 is left untouched.
            Dim stara As Object = GetColumnValueAtRow(zrodlo, wiersz)
            If Value Is Nothing Then Value = DBNull.Value
            If TypeOf Value Is IConvertible AndAlso Not IsDBNull(Value) Then Value = Convert.ChangeType(Value, PropertyDescriptor.PropertyType)
            If Object.Equals(stara, Value) Then Exit Property
            ' Marks the row as being edited before the write, so the grid later calls Commit or
            ' Abort for it.
            ColumnStartedEditing(edytor)
            SetColumnValueAtRow(zrodlo, wiersz, Value)
            ' Shows the converted value in the editor field, not the raw value that was accepted.
            edytor.Value = Value
            Invalidate()
        End Set
    End Property

    Private Sub edytor_Change(ByVal sender As Object, ByVal e As AcceptEventArgs) Handles edytor.Change
        Value = e.Value
    End Sub

    ''' <summary>
    ''' Read-only cells still load their value into the editor but return before zrodlo is set, so a
    ''' later Value write does nothing.
    ''' </summary>
    Protected Overloads Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal displayText As String, ByVal cellIsVisible As Boolean)
        Dim dg As DataGrid = DataGridTableStyle.DataGrid
        ' Ponowne Edit tej samej, edytowanej komórki nie zmienia edytora (Mono woła Edit przy każdym
        ' przejściu fokusu między kontrolkami siatki, także do rozwiniętego edytora).
        If zrodlo Is source AndAlso wiersz = rowNum AndAlso edytor.Visible Then Exit Sub
        ' Clears the previous cell's state and collapses any open drop-down before the new cell is
        ' loaded.
        ukryj()
        edytor.Value = GetColumnValueAtRow(source, rowNum)
        If [readOnly] OrElse Me.ReadOnly OrElse DataGridTableStyle.ReadOnly Then Exit Sub
        zrodlo = source
        wiersz = rowNum
        If edytor.Parent IsNot dg Then dg.Controls.Add(edytor)
        ' One pixel less on the right and bottom leaves the grid lines drawn by Paint visible
        ' around the field.
        edytor.Bounds = New Rectangle(bounds.X, bounds.Y, bounds.Width - 1, bounds.Height - 1)
        edytor.Visible = cellIsVisible
        If cellIsVisible Then edytor.Focus()
    End Sub

    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        Try
            ' Runs while zrodlo is still set, because the accepted text reaches the cell through
            ' the Value setter, which exits once ukryj has cleared zrodlo.
            edytor.KoniecEdycji()
        Catch ex As Exception
            ' A failed conversion or write keeps the editor in place and tells the grid the commit
            ' did not succeed.
            Return False
        End Try
        ukryj()
        Return True
    End Function

    ''' <summary>
    ''' Drops the edit without accepting typed text; what Change already wrote to the cell stays.
    ''' </summary>
    Protected Overrides Sub Abort(ByVal rowNum As Integer)
        ukryj()
    End Sub

    Protected Overrides Sub ConcedeFocus()
        ukryj()
    End Sub

    ''' <summary>
    ''' Clearing zrodlo first makes any later Change from the editor a no-op.
    ''' </summary>
    Private Sub ukryj()
        zrodlo = Nothing
        edytor.HideEditorBox()
        edytor.Visible = False
    End Sub

    Protected Overrides Function GetMinimumHeight() As Integer
        ' Three pixels beyond the font height leave room for the two-pixel text inset and the
        ' bottom grid line.
        Return FontHeight + 3
    End Function

    Protected Overrides Function GetPreferredHeight(ByVal g As Graphics, ByVal value As Object) As Integer
        Return FontHeight + 3
    End Function

    Protected Overrides Function GetPreferredSize(ByVal g As Graphics, ByVal value As Object) As Size
        ' Four extra pixels cover the two-pixel left inset and space on the right.
        Dim s As Size = Size.Ceiling(g.MeasureString(edytor.DisplayString(value), DataGridTableStyle.DataGrid.Font))
        Return New Size(s.Width + 4, s.Height)
    End Function

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
        Paint(g, bounds, source, rowNum, False)
    End Sub

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
        ' Uses the table style colours when the grid gives no brushes.
        Paint(g, bounds, source, rowNum, New SolidBrush(DataGridTableStyle.BackColor), New SolidBrush(DataGridTableStyle.ForeColor), alignToRight)
    End Sub

    Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
        Dim sf As New StringFormat(StringFormatFlags.NoWrap)
        If alignToRight Then sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.DirectionRightToLeft
        g.FillRectangle(backBrush, bounds)
        ' Text is inset two pixels from the top-left corner and cut off rather than wrapped.
        g.DrawString(edytor.DisplayString(GetColumnValueAtRow(source, rowNum)), DataGridTableStyle.DataGrid.Font, foreBrush, New RectangleF(bounds.X + 2, bounds.Y + 2, bounds.Width - 2, bounds.Height - 2), sf)
        ' Linie siatki komórki (Mono rysuje je w kolumnie, nie w siatce).
        If DataGridTableStyle.GridLineStyle = DataGridLineStyle.Solid Then
            Dim p As New Pen(DataGridTableStyle.GridLineColor)
            ' Bottom and right edges only; neighbouring cells draw the lines on their own bottom
            ' and right edges.
            g.DrawLine(p, bounds.Left, bounds.Bottom - 1, bounds.Right - 1, bounds.Bottom - 1)
            g.DrawLine(p, bounds.Right - 1, bounds.Top, bounds.Right - 1, bounds.Bottom - 1)
        End If
    End Sub
End Class
