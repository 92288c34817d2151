<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PartnersGroups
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TreeView1 = New System.Windows.Forms.TreeView()
        Me.ButtOK = New System.Windows.Forms.Button()
        Me.ButtCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TreeView1
        '
        Me.TreeView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TreeView1.HideSelection = False
        Me.TreeView1.Location = New System.Drawing.Point(12, 12)
        Me.TreeView1.Name = "TreeView1"
        Me.TreeView1.Size = New System.Drawing.Size(360, 300)
        Me.TreeView1.TabIndex = 0
        '
        'ButtOK
        '
        Me.ButtOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtOK.Location = New System.Drawing.Point(216, 322)
        Me.ButtOK.Name = "ButtOK"
        Me.ButtOK.Size = New System.Drawing.Size(75, 25)
        Me.ButtOK.TabIndex = 1
        Me.ButtOK.Text = "OK"
        Me.ButtOK.UseVisualStyleBackColor = True
        '
        'ButtCancel
        '
        Me.ButtCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtCancel.Location = New System.Drawing.Point(297, 322)
        Me.ButtCancel.Name = "ButtCancel"
        Me.ButtCancel.Size = New System.Drawing.Size(75, 25)
        Me.ButtCancel.TabIndex = 2
        Me.ButtCancel.Text = "Cancel"
        Me.ButtCancel.UseVisualStyleBackColor = True
        '
        'PartnersGroups
        '
        Me.AcceptButton = Me.ButtOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.ButtCancel
        Me.ClientSize = New System.Drawing.Size(384, 359)
        Me.Controls.Add(Me.ButtCancel)
        Me.Controls.Add(Me.ButtOK)
        Me.Controls.Add(Me.TreeView1)
        Me.Name = "PartnersGroups"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Partners groups"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TreeView1 As System.Windows.Forms.TreeView
    Friend WithEvents ButtOK As System.Windows.Forms.Button
    Friend WithEvents ButtCancel As System.Windows.Forms.Button
End Class
