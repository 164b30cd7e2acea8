' Keeps an ordered list of WelnonexColumnHeader objects and raises ListChanged for every change
' made through Clear, Add and both AddRange overloads. Add also writes each header's position into
' its index_, which WelnonexColumnHeader.Index later returns.
Option Strict On
Public Class ListColumnHeaderCollection
    Inherits System.Collections.CollectionBase

    Default Public Property Item(ByVal _index As Integer) As WelnonexColumnHeader
        Get
            Return CType(InnerList.Item(_index), WelnonexColumnHeader)
        End Get
        Set(ByVal Value As WelnonexColumnHeader)
            ' Replaces the entry directly, so the new header's index_ is left as it was and no
            ' ListChanged is raised.
            InnerList.Item(_index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows rather than Overrides: a caller holding a CollectionBase reference reaches the base
    ''' Clear, and no Reset is raised.
    ''' </summary>
    Public Shadows Sub Clear()
        MyBase.Clear()
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs( _
           System.ComponentModel.ListChangedType.Reset, -1))
    End Sub
    Public Sub Add(ByVal _column_header As WelnonexColumnHeader)
        ' InnerList.Add returns the new position, so the third header added to an empty list gets
        ' index_ 2.
        _column_header.index_ = InnerList.Add(_column_header)
        RaiseEvent ListChanged(Me, New System.ComponentModel.ListChangedEventArgs( _
            System.ComponentModel.ListChangedType.ItemAdded, _column_header.index_))
    End Sub

    Public Sub AddRange(ByVal _column_headers() As WelnonexColumnHeader)
        Dim kol As WelnonexColumnHeader
        For Each kol In _column_headers
            ' Each header goes through Add, so one ItemAdded is raised per header rather than one
            ' event for the whole range.
            Me.Add(kol)
        Next
    End Sub

    Public Sub AddRange(ByVal _column_headers As ListColumnHeaderCollection)
        Dim kol As WelnonexColumnHeader
        For Each kol In _column_headers
            Me.Add(kol)
        Next
    End Sub

    Public Event ListChanged(ByVal sender As Object, _
        ByVal e As System.ComponentModel.ListChangedEventArgs)
End Class
