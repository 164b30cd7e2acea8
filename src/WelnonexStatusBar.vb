' Owner-draws each ColorStatusBarPanel by calling its DrawItem directly, and passes other panels
' to the base behaviour, which raises the DrawItem event.
Imports System.Windows.Forms

Public Class WelnonexStatusBar
    Inherits StatusBar

    Protected Overrides Sub OnDrawItem(ByVal sbdievent As System.Windows.Forms.StatusBarDrawItemEventArgs)
        If TypeOf sbdievent.Panel Is ColorStatusBarPanel Then
            CType(sbdievent.Panel, ColorStatusBarPanel).DrawItem(sbdievent)
        Else
            MyBase.OnDrawItem(sbdievent)
        End If
    End Sub
End Class
