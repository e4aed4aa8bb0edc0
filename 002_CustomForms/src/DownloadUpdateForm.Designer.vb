<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadUpdateForm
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
        Me.installButton = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.informationLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'installButton
        '
        Me.installButton.Enabled = False
        Me.installButton.Location = New System.Drawing.Point(124, 51)
        Me.installButton.Name = "installButton"
        Me.installButton.Size = New System.Drawing.Size(75, 23)
        Me.installButton.TabIndex = 5
        Me.installButton.Text = "Install"
        Me.installButton.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(205, 51)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'informationLabel
        '
        Me.informationLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.informationLabel.Location = New System.Drawing.Point(12, 9)
        Me.informationLabel.Name = "informationLabel"
        Me.informationLabel.Size = New System.Drawing.Size(268, 31)
        Me.informationLabel.TabIndex = 4
        Me.informationLabel.Text = "Downloading: 0%"
        '
        'DownloadUpdateForm
        '
        Me.AcceptButton = Me.installButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(292, 86)
        Me.Controls.Add(Me.installButton)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.informationLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DownloadUpdateForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Downloading Update"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents installButton As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents informationLabel As System.Windows.Forms.Label
End Class
