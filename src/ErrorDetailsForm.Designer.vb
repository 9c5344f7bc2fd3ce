<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorDetailsForm
  Inherits Obtaza.Connect.Common.RALNONOFormBase

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ErrorDetailsForm))
    Me.RalnonoMessagePanel1 = New Obtaza.Connect.Common.RALNONOMessagePanel
    Me.TextBox1 = New System.Windows.Forms.TextBox
    Me.bottomPanel = New System.Windows.Forms.Panel
    Me.btnCancel = New System.Windows.Forms.Button
    Me.bottomPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'RalnonoMessagePanel1
    '
    Me.RalnonoMessagePanel1.BackColor = System.Drawing.Color.LightSteelBlue
    Me.RalnonoMessagePanel1.Dock = System.Windows.Forms.DockStyle.Top
    Me.RalnonoMessagePanel1.Image = CType(resources.GetObject("RalnonoMessagePanel1.Image"),System.Drawing.Image)
    Me.RalnonoMessagePanel1.InnerPadding = New System.Windows.Forms.Padding(2)
    Me.RalnonoMessagePanel1.Location = New System.Drawing.Point(0, 0)
    Me.RalnonoMessagePanel1.MessageDescription = "<Message Description>"
    Me.RalnonoMessagePanel1.MessageTitle = "<Message Title>"
    Me.RalnonoMessagePanel1.Name = "RalnonoMessagePanel1"
    Me.RalnonoMessagePanel1.Padding = New System.Windows.Forms.Padding(1)
    Me.RalnonoMessagePanel1.ShowBorder = true
    Me.RalnonoMessagePanel1.Size = New System.Drawing.Size(742, 38)
    Me.RalnonoMessagePanel1.TabIndex = 0
    '
    'TextBox1
    '
    Me.TextBox1.BackColor = System.Drawing.Color.White
    Me.TextBox1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TextBox1.Font = New System.Drawing.Font("Arial", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.TextBox1.Location = New System.Drawing.Point(0, 38)
    Me.TextBox1.Multiline = true
    Me.TextBox1.Name = "TextBox1"
    Me.TextBox1.ReadOnly = true
    Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Both
    Me.TextBox1.Size = New System.Drawing.Size(742, 398)
    Me.TextBox1.TabIndex = 1
    Me.TextBox1.WordWrap = false
    '
    'bottomPanel
    '
    Me.bottomPanel.Controls.Add(Me.btnCancel)
    Me.bottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.bottomPanel.Location = New System.Drawing.Point(0, 436)
    Me.bottomPanel.Name = "bottomPanel"
    Me.bottomPanel.Size = New System.Drawing.Size(742, 30)
    Me.bottomPanel.TabIndex = 2
    '
    'btnCancel
    '
    Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Location = New System.Drawing.Point(663, 4)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(75, 23)
    Me.btnCancel.TabIndex = 1
    Me.btnCancel.Text = "Close"
    Me.btnCancel.UseVisualStyleBackColor = true
    '
    'ErrorDetailsForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(742, 466)
    Me.Controls.Add(Me.TextBox1)
    Me.Controls.Add(Me.bottomPanel)
    Me.Controls.Add(Me.RalnonoMessagePanel1)
    Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
    Me.Name = "ErrorDetailsForm"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "ErrorDetailsForm"
    Me.bottomPanel.ResumeLayout(false)
    Me.ResumeLayout(false)
    Me.PerformLayout

End Sub
  Friend WithEvents RalnonoMessagePanel1 As Obtaza.Connect.Common.RALNONOMessagePanel
  Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
  Friend WithEvents bottomPanel As System.Windows.Forms.Panel
  Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
