<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DrawingSelectionForm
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
        Me.LayoutTree = New System.Windows.Forms.TreeView()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.FolderLabel = New System.Windows.Forms.Label()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.WildcardLabel = New System.Windows.Forms.Label()
        Me.FolderComboBox = New System.Windows.Forms.ComboBox()
        Me.WildcardComboBox = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'tvLayouts
        '
        Me.LayoutTree.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.LayoutTree.HideSelection = False
        Me.LayoutTree.ItemHeight = 22
        Me.LayoutTree.Location = New System.Drawing.Point(12, 94)
        Me.LayoutTree.Name = "tvLayouts"
        Me.LayoutTree.Size = New System.Drawing.Size(464, 451)
        Me.LayoutTree.TabIndex = 2
        '
        'cmdCancel
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(406, 551)
        Me.CancelButton.Name = "cmdCancel"
        Me.CancelButton.Size = New System.Drawing.Size(70, 24)
        Me.CancelButton.TabIndex = 0
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OkButton.Location = New System.Drawing.Point(309, 551)
        Me.OkButton.Name = "cmdOK"
        Me.OkButton.Size = New System.Drawing.Size(74, 24)
        Me.OkButton.TabIndex = 1
        Me.OkButton.Text = "OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'lbFolder
        '
        Me.FolderLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FolderLabel.AutoSize = True
        Me.FolderLabel.Location = New System.Drawing.Point(12, 12)
        Me.FolderLabel.Name = "lbFolder"
        Me.FolderLabel.Size = New System.Drawing.Size(36, 13)
        Me.FolderLabel.TabIndex = 4
        Me.FolderLabel.Text = "Folder"
        '
        'cmdBrowse
        '
        Me.BrowseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BrowseButton.Location = New System.Drawing.Point(400, 17)
        Me.BrowseButton.Name = "cmdBrowse"
        Me.BrowseButton.Size = New System.Drawing.Size(69, 36)
        Me.BrowseButton.TabIndex = 4
        Me.BrowseButton.Text = "Browse"
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'lbWildcard
        '
        Me.WildcardLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WildcardLabel.AutoSize = True
        Me.WildcardLabel.Location = New System.Drawing.Point(12, 68)
        Me.WildcardLabel.Name = "lbWildcard"
        Me.WildcardLabel.Size = New System.Drawing.Size(199, 13)
        Me.WildcardLabel.TabIndex = 8
        Me.WildcardLabel.Text = "Object File Name Wildcard (Blank is All)"
        '
        'cbFolder
        '
        Me.FolderComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FolderComboBox.FormattingEnabled = True
        Me.FolderComboBox.Location = New System.Drawing.Point(13, 32)
        Me.FolderComboBox.Name = "cbFolder"
        Me.FolderComboBox.Size = New System.Drawing.Size(375, 21)
        Me.FolderComboBox.TabIndex = 3
        '
        'cbWildcard
        '
        Me.WildcardComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WildcardComboBox.FormattingEnabled = True
        Me.WildcardComboBox.Location = New System.Drawing.Point(217, 65)
        Me.WildcardComboBox.Name = "cbWildcard"
        Me.WildcardComboBox.Size = New System.Drawing.Size(252, 21)
        Me.WildcardComboBox.TabIndex = 5
        '
        'DrawingObjectSelectForm
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(484, 583)
        Me.Controls.Add(Me.WildcardComboBox)
        Me.Controls.Add(Me.FolderComboBox)
        Me.Controls.Add(Me.WildcardLabel)
        Me.Controls.Add(Me.FolderLabel)
        Me.Controls.Add(Me.BrowseButton)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.LayoutTree)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(500, 400)
        Me.Name = "DrawingObjectSelectForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Drawing"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LayoutTree As Windows.Forms.TreeView
    Friend Shadows WithEvents CancelButton As Windows.Forms.Button
    Friend WithEvents OkButton As Windows.Forms.Button
    Friend WithEvents BrowseButton As Windows.Forms.Button
    Friend WithEvents FolderLabel As Windows.Forms.Label
    Friend WithEvents WildcardLabel As Windows.Forms.Label
    Friend WithEvents FolderComboBox As Windows.Forms.ComboBox
    Friend WithEvents WildcardComboBox As Windows.Forms.ComboBox
End Class
