<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorAndWarningViewerForm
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ErrorAndWarningViewerForm))
    Me.dataRowTemplate1 = New Xceed.Grid.DataRow
    Me.GroupByRow1 = New Xceed.Grid.GroupByRow
    Me.ColumnManagerRow1 = New Xceed.Grid.ColumnManagerRow
    Me.DataRow1 = New Xceed.Grid.DataRow
    Me.GroupByRow2 = New Xceed.Grid.GroupByRow
    Me.ColumnManagerRow2 = New Xceed.Grid.ColumnManagerRow
    Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
    Me.gridErrors = New Obtaza.Connect.Common.RALNONOMessageGrid
    Me.gridWarnings = New Obtaza.Connect.Common.RALNONOMessageGrid
    CType(Me.dataRowTemplate1,System.ComponentModel.ISupportInitialize).BeginInit
    CType(Me.ColumnManagerRow1,System.ComponentModel.ISupportInitialize).BeginInit
    CType(Me.DataRow1,System.ComponentModel.ISupportInitialize).BeginInit
    CType(Me.ColumnManagerRow2,System.ComponentModel.ISupportInitialize).BeginInit
    Me.SplitContainer1.Panel1.SuspendLayout
    Me.SplitContainer1.Panel2.SuspendLayout
    Me.SplitContainer1.SuspendLayout
    Me.SuspendLayout
    '
    'dataRowTemplate1
    '
    '
    'GroupByRow1
    '
    Me.GroupByRow1.Visible = false
    '
    'ColumnManagerRow1
    '
    '
    'DataRow1
    '
    '
    'GroupByRow2
    '
    Me.GroupByRow2.Visible = false
    '
    'ColumnManagerRow2
    '
    '
    'SplitContainer1
    '
    Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
    Me.SplitContainer1.Name = "SplitContainer1"
    Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
    '
    'SplitContainer1.Panel1
    '
    Me.SplitContainer1.Panel1.Controls.Add(Me.gridErrors)
    Me.SplitContainer1.Panel1.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
    '
    'SplitContainer1.Panel2
    '
    Me.SplitContainer1.Panel2.Controls.Add(Me.gridWarnings)
    Me.SplitContainer1.Size = New System.Drawing.Size(792, 566)
    Me.SplitContainer1.SplitterDistance = 286
    Me.SplitContainer1.TabIndex = 1
    '
    'gridErrors
    '
    Me.gridErrors.Dock = System.Windows.Forms.DockStyle.Fill
    Me.gridErrors.Icon = CType(resources.GetObject("gridErrors.Icon"),System.Drawing.Image)
    Me.gridErrors.Location = New System.Drawing.Point(0, 4)
    Me.gridErrors.Name = "gridErrors"
    Me.gridErrors.Size = New System.Drawing.Size(792, 282)
    Me.gridErrors.TabIndex = 1
    Me.gridErrors.Title = "<Grid Title>"
    '
    'gridWarnings
    '
    Me.gridWarnings.Dock = System.Windows.Forms.DockStyle.Fill
    Me.gridWarnings.Icon = CType(resources.GetObject("gridWarnings.Icon"),System.Drawing.Image)
    Me.gridWarnings.Location = New System.Drawing.Point(0, 0)
    Me.gridWarnings.Name = "gridWarnings"
    Me.gridWarnings.Size = New System.Drawing.Size(792, 276)
    Me.gridWarnings.TabIndex = 2
    Me.gridWarnings.Title = "<Grid Title>"
    '
    'ErrorAndWarningViewerForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(792, 566)
    Me.Controls.Add(Me.SplitContainer1)
    Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
    Me.MinimumSize = New System.Drawing.Size(500, 600)
    Me.Name = "ErrorAndWarningViewerForm"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "{0} Source File Error / Warnings"
    CType(Me.dataRowTemplate1,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.ColumnManagerRow1,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.DataRow1,System.ComponentModel.ISupportInitialize).EndInit
    CType(Me.ColumnManagerRow2,System.ComponentModel.ISupportInitialize).EndInit
    Me.SplitContainer1.Panel1.ResumeLayout(false)
    Me.SplitContainer1.Panel2.ResumeLayout(false)
    Me.SplitContainer1.ResumeLayout(false)
    Me.ResumeLayout(false)

  End Sub
  Friend WithEvents dataRowTemplate1 As Xceed.Grid.DataRow
  Friend WithEvents GroupByRow1 As Xceed.Grid.GroupByRow
  Friend WithEvents ColumnManagerRow1 As Xceed.Grid.ColumnManagerRow
  Friend WithEvents DataRow1 As Xceed.Grid.DataRow
  Friend WithEvents GroupByRow2 As Xceed.Grid.GroupByRow
  Friend WithEvents ColumnManagerRow2 As Xceed.Grid.ColumnManagerRow
  Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
  Friend WithEvents gridErrors As Obtaza.Connect.Common.RALNONOMessageGrid
  Friend WithEvents gridWarnings As Obtaza.Connect.Common.RALNONOMessageGrid
End Class
