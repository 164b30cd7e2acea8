''' <summary>
''' Holds one row for a WelnonexListControl as a list of values, where position i belongs to the
''' column header whose Index is i. Value picks the entry at the control's BoundColumn index, and
''' ToString joins the entries for its ShowColumns. Both therefore need list_ctrl and its column
''' settings in place before a non-empty row is read. An empty row returns Nothing or an empty
''' string without checking them.
''' </summary>
Public Class WelnonexComboBoxItem
    Inherits System.Collections.CollectionBase

    Private list_ctrl As WelnonexListControl
    Friend Sub New(ByVal _list_ctrl As WelnonexListControl)
        list_ctrl = _list_ctrl
    End Sub
    Friend Sub New(ByVal _list_ctrl As WelnonexListControl, _
        ByVal ParamArray _elementy() As Object)
        list_ctrl = _list_ctrl
        Dim elem As Object
        ' Values are stored in argument order, so the first argument becomes column 0.
        For Each elem In _elementy
            InnerList.Add(elem)
        Next
    End Sub

    Public ReadOnly Property ListControl() As WelnonexListControl
        Get
            Return list_ctrl
        End Get
    End Property


    Public Overridable ReadOnly Property Value() As Object
        Get
            If Me.Count > 0 Then
                If list_ctrl Is Nothing Then
                    Uwaga("WelnonexComboBoxItem: Nie ustawiono właściwości Columns.")
                    Throw New System.NullReferenceException( _
                    "WelnonexComboBoxItem: Nie ustawiono właściwości Columns.")
                End If
                If list_ctrl.BoundColumn Is Nothing Then
                    Uwaga("WelnonexComboBoxItem: Nie ustawiono kolumny pod³¹czonej do danych.")
                    Throw New System.NullReferenceException( _
                    "WelnonexComboBoxItem: Nie ustawiono kolumny podłączonej do danych.")
                End If
                ' This goes through the default Column property, so a BoundColumn index past the
                ' last value throws ArgumentException.
                Return Me(list_ctrl.BoundColumn.Index)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Default Public Overridable Property Column(ByVal index As Integer) As Object
        Get

            ' Both accessors check the bounds themselves and throw ArgumentException, not the
            ' ArgumentOutOfRangeException that InnerList would raise. The setter only replaces an
            ' existing slot, so new values must be appended with Add.
            If index < 0 Then
                Throw New ArgumentException("Wartość indeksu musi być >=0.")
            End If
            If index >= Me.Count Then
                Throw New ArgumentException("Indeks poza dozwolonym zakresem.")
            End If
            Return Me.InnerList(index)
        End Get
        Set(ByVal Value As Object)
            If index < 0 Then
                Throw New ArgumentException("Wartość indeksu musi być >=0.")
            End If
            If index >= Me.Count Then
                Throw New ArgumentException("Indeks poza dozwolonym zakresem.")
            End If
            Me.InnerList(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Appends at the next position, so values must be added in the same order as the column
    ''' headers' Index.
    ''' </summary>
    Public Sub Add(ByVal _field As Object)
        InnerList.Add(_field)
    End Sub

    Public Overrides Function ToString() As String
        If Me.Count > 0 Then
            If list_ctrl Is Nothing Then
                Uwaga("WelnonexComboBoxItem: Nie ustawiono właściwości Columns.")
                Throw New System.NullReferenceException( _
                "WelnonexComboBoxItem: Nie ustawiono właściwości Columns.")
            End If
            If list_ctrl.ShowColumns Is Nothing OrElse _
            list_ctrl.ShowColumns.Length = 0 Then
                Uwaga("WelnonexComboBoxItem: Nie ustawiono kolumn widocznych.")
                Throw New System.NullReferenceException( _
                "WelnonexComboBoxItem: Nie ustawiono kolumn widocznych.")
            End If
            Dim kol As WelnonexColumnHeader
            ToString = ""
            For Each kol In list_ctrl.ShowColumns
                Dim kol_val As Object = Me(kol.Index)
                ' Nothing is shown as empty text.
                If kol_val Is Nothing Then kol_val = ""
                Select Case System.Type.GetTypeCode(kol_val.GetType)
                    ' Dates are shown with ToShortDateString, which follows the current culture
                    ' and drops the time part.
                    Case TypeCode.DateTime
                        ToString &= ", " & CDate(Me(kol.Index)).ToShortDateString
                    Case Else
                        ToString &= ", " & kol_val.ToString
                End Select
            Next
            ' With ShowColumns indexes 2 and 0 and values {7, Nothing, "Red"}, the loop builds ",
            ' Red, 7" and Substring(2) returns "Red, 7". Output follows the ShowColumns order, not
            ' the storage order.
            Return ToString.Substring(2)
        Else
            Return ""
        End If
    End Function

    Public Function ToArray() As Object()
        ' Returns a new array of the stored values in column order; changing that array leaves the
        ' row unchanged.
        Return Me.InnerList.ToArray
    End Function
End Class
