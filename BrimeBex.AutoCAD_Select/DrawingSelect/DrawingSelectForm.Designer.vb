Imports App.Text

Namespace DrawingSelect
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DrawingSelectForm
    Inherits System.Windows.Forms.Form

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
        Me.DrawingTree = New System.Windows.Forms.TreeView()
        Me.DismissButton = New System.Windows.Forms.Button()
        Me.ConfirmButton = New System.Windows.Forms.Button()
        Me.FolderLabel = New System.Windows.Forms.Label()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.WildcardLabel = New System.Windows.Forms.Label()
        Me.FolderCombo = New System.Windows.Forms.ComboBox()
        Me.WildcardCombo = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'DrawingTree
        '
        Me.DrawingTree.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.DrawingTree.HideSelection = False
        Me.DrawingTree.ItemHeight = 22
        Me.DrawingTree.Location = New System.Drawing.Point(12, 94)
        Me.DrawingTree.Name = StringResources.ReadString72()
        Me.DrawingTree.Size = New System.Drawing.Size(464, 451)
        Me.DrawingTree.TabIndex = 2
        '
        'DismissButton
        '
        Me.DismissButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DismissButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.DismissButton.Location = New System.Drawing.Point(406, 551)
        Me.DismissButton.Name = StringResources.ReadString73()
        Me.DismissButton.Size = New System.Drawing.Size(70, 24)
        Me.DismissButton.TabIndex = 0
        Me.DismissButton.Text = StringResources.ReadString74()
        Me.DismissButton.UseVisualStyleBackColor = True
        '
        'ConfirmButton
        '
        Me.ConfirmButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ConfirmButton.Location = New System.Drawing.Point(309, 551)
        Me.ConfirmButton.Name = StringResources.ReadString75()
        Me.ConfirmButton.Size = New System.Drawing.Size(74, 24)
        Me.ConfirmButton.TabIndex = 1
        Me.ConfirmButton.Text = StringResources.ReadString76()
        Me.ConfirmButton.UseVisualStyleBackColor = True
        '
        'FolderLabel
        '
        Me.FolderLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FolderLabel.AutoSize = True
        Me.FolderLabel.Location = New System.Drawing.Point(12, 12)
        Me.FolderLabel.Name = StringResources.ReadString77()
        Me.FolderLabel.Size = New System.Drawing.Size(36, 13)
        Me.FolderLabel.TabIndex = 4
        Me.FolderLabel.Text = StringResources.ReadString66()
        '
        'BrowseButton
        '
        Me.BrowseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BrowseButton.Location = New System.Drawing.Point(400, 17)
        Me.BrowseButton.Name = StringResources.ReadString78()
        Me.BrowseButton.Size = New System.Drawing.Size(69, 36)
        Me.BrowseButton.TabIndex = 4
        Me.BrowseButton.Text = StringResources.ReadString79()
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'WildcardLabel
        '
        Me.WildcardLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WildcardLabel.AutoSize = True
        Me.WildcardLabel.Location = New System.Drawing.Point(12, 68)
        Me.WildcardLabel.Name = StringResources.ReadString80()
        Me.WildcardLabel.Size = New System.Drawing.Size(199, 13)
        Me.WildcardLabel.TabIndex = 8
        Me.WildcardLabel.Text = StringResources.ReadString81()
        '
        'FolderCombo
        '
        Me.FolderCombo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FolderCombo.FormattingEnabled = True
        Me.FolderCombo.Location = New System.Drawing.Point(13, 32)
        Me.FolderCombo.Name = StringResources.ReadString82()
        Me.FolderCombo.Size = New System.Drawing.Size(375, 21)
        Me.FolderCombo.TabIndex = 3
        '
        'WildcardCombo
        '
        Me.WildcardCombo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WildcardCombo.FormattingEnabled = True
        Me.WildcardCombo.Location = New System.Drawing.Point(217, 65)
        Me.WildcardCombo.Name = StringResources.ReadString83()
        Me.WildcardCombo.Size = New System.Drawing.Size(252, 21)
        Me.WildcardCombo.TabIndex = 5
        '
        'DrawingSelectForm
        '
        Me.AcceptButton = Me.ConfirmButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.DismissButton
        Me.ClientSize = New System.Drawing.Size(484, 583)
        Me.Controls.Add(Me.WildcardCombo)
        Me.Controls.Add(Me.FolderCombo)
        Me.Controls.Add(Me.WildcardLabel)
        Me.Controls.Add(Me.FolderLabel)
        Me.Controls.Add(Me.BrowseButton)
        Me.Controls.Add(Me.ConfirmButton)
        Me.Controls.Add(Me.DismissButton)
        Me.Controls.Add(Me.DrawingTree)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(500, 400)
        Me.Name = StringResources.ReadString84()
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringResources.ReadString85()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DrawingTree As System.Windows.Forms.TreeView
    Friend WithEvents DismissButton As System.Windows.Forms.Button
    Friend WithEvents ConfirmButton As System.Windows.Forms.Button
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents FolderLabel As System.Windows.Forms.Label
    Friend WithEvents WildcardLabel As System.Windows.Forms.Label
    Friend WithEvents FolderCombo As System.Windows.Forms.ComboBox
    Friend WithEvents WildcardCombo As System.Windows.Forms.ComboBox

End Class
End Namespace
