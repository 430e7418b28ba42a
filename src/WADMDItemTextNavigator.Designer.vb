Partial Class WADMDItemTextNavigator
  Inherits wad.ui.Forms.UserControl

  'UserControl overrides dispose to clean up the component list.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.cmbMDItems = New wad.ui.Controls.BExImageListBox
    Me.SuspendLayout()
    '
    'cmbMDItems
    '
    Me.cmbMDItems.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cmbMDItems.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
    Me.cmbMDItems.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cmbMDItems.Location = New System.Drawing.Point(1, 2)
    Me.cmbMDItems.Name = "cmbMDItems"
    Me.cmbMDItems.Size = New System.Drawing.Size(371, 21)
    Me.cmbMDItems.TabIndex = 20500
    '
    'WADMDItemTextNavigator
    '
    Me.Controls.Add(Me.cmbMDItems)
    Me.Name = "WADMDItemTextNavigator"
    Me.Size = New System.Drawing.Size(374, 26)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents cmbMDItems As wad.ui.Controls.BExImageListBox

End Class
