' Fills a multi-column combo box with the rows of a SQL query run on an assigned SQL Server
' connection, and does so when its form loads. Each row read becomes one item. The item's values
' follow the order of Columns and are taken from each column's ColumnMapping. Connection and SQL
' must be set before the form loads, or Fill must be called again afterwards.
Imports System.ComponentModel

Public Class WelnonexComboBoxDb
   Inherits WelnonexComboBox

   Private cn As IDbConnection
   Private sql_ As String = ""

   <Category("Data")> _
   Public Property Connection() As IDbConnection
      Get
         Return cn
      End Get
      Set(ByVal Value As IDbConnection)
         cn = Value
      End Set
   End Property
   ''' <summary>
   ''' The designer serializes Connection only when one is assigned, by the ShouldSerialize naming
   ''' convention.
   ''' </summary>
   Private Function ShouldSerializeConnection() As Boolean
      Return cn IsNot Nothing
   End Function

   <Category("Data"), DefaultValue("")> _
   Public Property SQL() As String
      Get
         Return sql_
      End Get
      Set(ByVal Value As String)
         sql_ = Value
      End Set
   End Property

   ''' <summary>
   ''' Returns True when it does nothing (design mode, no connection, empty SQL or no columns).
   ''' Returns False after a SQL Server run, including a run whose error was caught. Any other
   ''' connection type throws NotImplementedException.
   ''' </summary>
   Public Function Fill() As Boolean
      If Me.DesignMode Then Return True
      If cn Is Nothing Then Return True
      If sql_ = "" Then Return True
      If Columns.Count = 0 Then Return True

      If TypeOf cn Is SqlClient.SqlConnection Then
         Dim cmd As New SqlClient.SqlCommand(sql_, CType(cn, SqlClient.SqlConnection))
         Dim dr As SqlClient.SqlDataReader = Nothing
         Try
            ' An already open connection is reused, and Fill does not close the connection
            ' afterwards.
            If cn.State = ConnectionState.Closed Or _
               cn.State = ConnectionState.Broken Then cn.Open()

            dr = cmd.ExecuteReader

            Dim lista As New ArrayList

            Do While dr.Read
               ' One list is reused for every row; ToArray gives each item its own array, so
               ' clearing the list does not touch items already added.
               lista.Clear()
               For Each co As WelnonexColumnHeader In Columns
                  ' A column without a mapping gets an empty string, so later values stay in their
                  ' column positions.
                  If co.ColumnMapping > "" Then
                     lista.Add(dr.Item(co.ColumnMapping))
                  Else
                     lista.Add("")
                  End If
               Next
               Me.DodajPozycje(lista.ToArray)
            Loop
            dr.Close()
         Catch ex As Exception
            ' Failures while opening, executing or reading are shown as a message and not
            ' rethrown. A reader left open by a failed read is closed first.
            If dr IsNot Nothing Then dr.Close()
            ZennoMex.Uwaga("Brak mo¿liwo" & ChrW(&H9C) & "ci utworzenia listy:|" & ex.Message)
         End Try
      ElseIf TypeOf cn Is OleDb.OleDbConnection Then
         Throw New NotImplementedException("Nie zaimplementowano bazy danych typu: " & cn.GetType.Name & ".")
      ElseIf TypeOf cn Is Odbc.OdbcConnection Then
         Throw New NotImplementedException("Nie zaimplementowano bazy danych typu: " & cn.GetType.Name & ".")
      Else
         Throw New NotImplementedException("Nie zaimplementowano bazy danych typu: " & cn.GetType.Name & ".")
      End If

      Return False
   End Function

   Protected Overrides Sub OnFormLoad()
      ' The base load runs first and the list is filled after it.
      MyBase.OnFormLoad()
      Me.Fill()
   End Sub

End Class
