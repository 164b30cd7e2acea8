Partial Class WelnonexComboFormBoxNew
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
    Protected WithEvents CBox As WelnonexComboBox

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.CBox = New Welnonex.WelnonexComboBox()
    Me.bt = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'CBox
    '
    Me.CBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.CBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
    Me.CBox.Location = New System.Drawing.Point(0, 0)
    Me.CBox.Name = "CBox"
    Me.CBox.Size = New System.Drawing.Size(320, 21)
    Me.CBox.TabIndex = 0
    '
    'bt
    '
    Me.bt.Dock = System.Windows.Forms.DockStyle.Right
    Me.bt.Font = New System.Drawing.Font("Symbol", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
    Me.bt.Location = New System.Drawing.Point(320, 0)
    Me.bt.Name = "bt"
    Me.bt.Size = New System.Drawing.Size(24, 28)
    Me.bt.TabIndex = 1
    Me.bt.Text = "1"
    '
    'WelnonexComboFormBoxNew
    '
    Me.Controls.Add(Me.bt)
    Me.Controls.Add(Me.CBox)
    Me.Name = "WelnonexComboFormBoxNew"
    Me.Size = New System.Drawing.Size(344, 28)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents bt As System.Windows.Forms.Button
End Class
