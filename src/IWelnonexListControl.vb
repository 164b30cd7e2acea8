''' <summary>
''' Kontrakt kontrolek listy obsługiwanych przez WelnonexListControl (WelnonexComboBox, WelnonexListBox).
''' </summary>
Public Interface IWelnonexListControl
    Property Value() As Object
    Event ValueChanged As EventHandler
    Event SelectedRowChanged As EventHandler
    ''' <summary>
    ''' Items is typed as the table class nested in WelnonexListControl.
    ''' </summary>
    ReadOnly Property Items() As WelnonexListControl.ItemTable
    ReadOnly Property Count() As Integer
    Sub Clear()
    Sub CreateStandardColumns()
    ''' <summary>
    ''' The two overloads take the same pair of columns, either as DataColumn objects or by column
    ''' name.
    ''' </summary>
    Sub CreateStandardColumns(ByVal _bind_column As DataColumn, ByVal _show_column As DataColumn)
    Sub CreateStandardColumns(ByVal _bind_column As String, ByVal _show_column As String)
    Sub CreateOneColumn()
    Function OpisWgWartosci(ByVal _wartosc As Object) As String
    Sub Fill()
End Interface
