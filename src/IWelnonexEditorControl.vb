''' <summary>
''' Editor control contract: String Text, Object Value and Boolean PokazacNull properties.
''' </summary>
Public Interface IWelnonexEditorControl
    Property Text() As String
    Property Value() As Object
    Property PokazacNull() As Boolean
End Interface
