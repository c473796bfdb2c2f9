<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mrMenue
    Inherits System.Windows.Forms.ContextMenuStrip

    Private Sub InitializeComponent()
        Me.mnCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnDel = New System.Windows.Forms.ToolStripMenuItem()
        Me.SuspendLayout()
        Me.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnCut, Me.mnCopy, Me.mnPaste, Me.ToolStripSeparator1, Me.mnDel})
        Me.Name = "ContextMenuStrip1"
        Me.Size = New System.Drawing.Size(168, 128)
        Me.mnCut.Name = "mnCut"
        Me.mnCut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.mnCut.Size = New System.Drawing.Size(167, 24)
        Me.mnCut.Text = "Cut"
        Me.mnCopy.Name = "mnCopy"
        Me.mnCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.mnCopy.Size = New System.Drawing.Size(167, 24)
        Me.mnCopy.Text = "Copy"
        Me.mnPaste.Name = "mnPaste"
        Me.mnPaste.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.mnPaste.Size = New System.Drawing.Size(167, 24)
        Me.mnPaste.Text = "Paste"
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(164, 6)
        Me.mnDel.Name = "mnDel"
        Me.mnDel.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.mnDel.Size = New System.Drawing.Size(167, 24)
        Me.mnDel.Text = "Del"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents mnCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnDel As System.Windows.Forms.ToolStripMenuItem
End Class
