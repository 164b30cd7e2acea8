' Describes one list column as a ColumnHeader that also carries a format string, a column mapping
' name and two width settings. Every constructor funnels into new_, which sets Text, Width,
' TextAlign, the mapping and the format in one place. Index is not set here:
' ListColumnHeaderCollection.Add writes it through index_ when the header joins a collection.
' Clone builds a new header with the same settings.
Option Strict On
Public Class WelnonexColumnHeader
    Inherits System.Windows.Forms.ColumnHeader
    Sub New()
        ' Passes Nothing as the mapping, so after this constructor ColumnMapping reads Nothing
        ' rather than the field's initial empty string.
        new_("", 0, Nothing, "", System.Windows.Forms.HorizontalAlignment.Left)
    End Sub
    Sub New(ByVal _text As String, _
      ByVal _width As Integer)
        new_(_text, _width, Nothing, "", System.Windows.Forms.HorizontalAlignment.Left)
    End Sub
    Sub New(ByVal _text As String, _
      ByVal _width As Integer, _
      ByVal _bind_column As System.Data.DataColumn)
        ' Only this DataColumn overload accepts Nothing, mapping it to an empty name; the two
        ' below read ColumnName directly, so they need a real column.
        If _bind_column Is Nothing Then
            new_(_text, _width, "", "", System.Windows.Forms.HorizontalAlignment.Left)
        Else
            new_(_text, _width, _bind_column.ColumnName, "", System.Windows.Forms.HorizontalAlignment.Left)
        End If
    End Sub
    Sub New(ByVal _text As String, _
      ByVal _width As Integer, _
      ByVal _bind_column As System.Data.DataColumn, _
      ByVal _format As String)
        new_(_text, _width, _bind_column.ColumnName, _format, System.Windows.Forms.HorizontalAlignment.Left)
    End Sub
    Sub New(ByVal _text As String, _
      ByVal _width As Integer, _
      ByVal _bind_column As System.Data.DataColumn, _
      ByVal _format As String, _
      ByVal _align As System.Windows.Forms.HorizontalAlignment)
        new_(_text, _width, _bind_column.ColumnName, _format, _align)
    End Sub
    Sub New(ByVal _text As String, _
      ByVal _width As Integer, _
      ByVal _column_mapping As String)
        new_(_text, _width, _column_mapping, "", System.Windows.Forms.HorizontalAlignment.Left)
    End Sub
    Sub New(ByVal _text As String, _
      ByVal _width As Integer, _
      ByVal _column_mapping As String, _
      ByVal _format As String)
        new_(_text, _width, _column_mapping, _format, System.Windows.Forms.HorizontalAlignment.Left)
    End Sub
    Sub New(ByVal _text As String, _
      ByVal _width As Integer, _
      ByVal _column_mapping As String, _
      ByVal _format As String, _
      ByVal _align As System.Windows.Forms.HorizontalAlignment)
        new_(_text, _width, _column_mapping, _format, _align)
    End Sub
    ''' <summary>
    ''' Runs after the field initializers, so the values passed here replace the initial values of
    ''' format_ and column_mapping.
    ''' </summary>
    Private Sub new_(ByVal _text As String, _
    ByVal _width As Integer, _
    ByVal _column_mapping As String, _
    ByVal _format As String, _
    ByVal _align As System.Windows.Forms.HorizontalAlignment)
        Me.Text = _text
        Me.Width = _width
        Me.TextAlign = _align
        column_mapping = _column_mapping
        format_ = _format
    End Sub
    ''' <summary>
    ''' Stays 0 until ListColumnHeaderCollection.Add stores the header's position; Protected Friend
    ''' lets that collection write it, while other callers see only the read-only Index.
    ''' </summary>
    Protected Friend index_ As Integer
    Public ReadOnly Property Index() As Integer
        Get
            Return index_
        End Get
    End Property


    Dim format_ As String = ""
    ''' <summary>
    ''' DefaultValue lets the designer skip writing Format while it is empty.
    ''' </summary>
    <System.ComponentModel.DefaultValue("")> _
    Public Property Format() As String
        Get
            Return format_
        End Get
        Set(ByVal Value As String)
            format_ = Value
        End Set
    End Property

    Dim column_mapping As String = ""
    <System.ComponentModel.DefaultValue("")> _
     Public Property ColumnMapping() As String
        Get
            Return column_mapping
        End Get
        Set(ByVal Value As String)
            column_mapping = Value
        End Set
    End Property


    Dim auto_szerokosc As AutomatycznaSzerokoscEnum = AutomatycznaSzerokoscEnum.JakWProjekcie
    Public Property AutomatycznaSzerokosc() As AutomatycznaSzerokoscEnum
        Get
            Return auto_szerokosc
        End Get
        Set(ByVal Value As AutomatycznaSzerokoscEnum)
            auto_szerokosc = Value
        End Set
    End Property

    ''' <summary>
    ''' The designer finds this through the ShouldSerialize name pattern, so AutomatycznaSzerokosc
    ''' is written out only when it differs from JakWProjekcie.
    ''' </summary>
    Private Function ShouldSerializeAutomatycznaSzerokosc() As Boolean
        Return auto_szerokosc <> AutomatycznaSzerokoscEnum.JakWProjekcie
    End Function


    Dim szer_wzgl As Single = -1
    ''' <summary>
    ''' The attribute matches the -1 initial value, so the designer writes SzerokoscWzgledna only
    ''' once it has been changed.
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute(-1.0F)> _
    Public Property SzerokoscWzgledna() As Single
        Get
            Return szer_wzgl
        End Get
        Set(ByVal Value As Single)
            szer_wzgl = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies text, width, alignment, format, mapping and both width settings.
    ''' </summary>
    Public Overloads Function Clone() As WelnonexColumnHeader
        ' Overloads rather than Overrides, so a call through a ColumnHeader reference still
        ' reaches the inherited Clone. The copy's Index stays 0 until it is added to a collection.
        Clone = New WelnonexColumnHeader(Text, Width, column_mapping, format_, TextAlign)
        Clone.format_ = Me.format_
        Clone.column_mapping = Me.column_mapping
        Clone.auto_szerokosc = Me.auto_szerokosc
        Clone.szer_wzgl = Me.szer_wzgl
    End Function
End Class
