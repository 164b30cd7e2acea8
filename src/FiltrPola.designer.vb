Partial Class FiltrPola
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Private WithEvents btStart As System.Windows.Forms.Button
    Friend WithEvents tpInfo As System.Windows.Forms.ToolTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(FiltrPola))
        Me.btStart = New System.Windows.Forms.Button()
        Me.tpInfo = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'btStart
        '
        Me.btStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.btStart.Image = CType(resources.GetObject("btStart.Image"), System.Drawing.Bitmap)
        Me.btStart.Name = "btStart"
        Me.btStart.Size = New System.Drawing.Size(30, 20)
        Me.btStart.TabIndex = 0
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.btStart})
        Me.Name = "FiltrPola"
        Me.Size = New System.Drawing.Size(30, 20)
        Me.ResumeLayout(False)

    End Sub
End Class
