<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CheckForUpdatesForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CheckForUpdatesForm))
        Me.btnCancel = New System.Windows.Forms.Button
        Me.downloadButton = New System.Windows.Forms.Button
        Me.detailsButton = New System.Windows.Forms.Button
        Me.informationLabel = New System.Windows.Forms.Label
        Me.waitingPictureBox = New System.Windows.Forms.PictureBox
        Me.notFoundPictureBox = New System.Windows.Forms.PictureBox
        Me.foundPictureBox = New System.Windows.Forms.PictureBox
        CType(Me.waitingPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.notFoundPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.foundPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(230, 39)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 14
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'downloadButton
        '
        Me.downloadButton.Enabled = False
        Me.downloadButton.Location = New System.Drawing.Point(149, 39)
        Me.downloadButton.Name = "downloadButton"
        Me.downloadButton.Size = New System.Drawing.Size(75, 23)
        Me.downloadButton.TabIndex = 13
        Me.downloadButton.Text = "Download"
        Me.downloadButton.UseVisualStyleBackColor = True
        '
        'detailsButton
        '
        Me.detailsButton.Enabled = False
        Me.detailsButton.Location = New System.Drawing.Point(68, 39)
        Me.detailsButton.Name = "detailsButton"
        Me.detailsButton.Size = New System.Drawing.Size(75, 23)
        Me.detailsButton.TabIndex = 12
        Me.detailsButton.Text = "Details..."
        Me.detailsButton.UseVisualStyleBackColor = True
        '
        'informationLabel
        '
        Me.informationLabel.AutoSize = True
        Me.informationLabel.Location = New System.Drawing.Point(68, 12)
        Me.informationLabel.Name = "informationLabel"
        Me.informationLabel.Size = New System.Drawing.Size(117, 13)
        Me.informationLabel.TabIndex = 11
        Me.informationLabel.Text = "Checking for updates..."
        '
        'waitingPictureBox
        '
        Me.waitingPictureBox.Image = CType(resources.GetObject("waitingPictureBox.Image"), System.Drawing.Image)
        Me.waitingPictureBox.Location = New System.Drawing.Point(12, 12)
        Me.waitingPictureBox.Name = "waitingPictureBox"
        Me.waitingPictureBox.Size = New System.Drawing.Size(50, 50)
        Me.waitingPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.waitingPictureBox.TabIndex = 8
        Me.waitingPictureBox.TabStop = False
        '
        'notFoundPictureBox
        '
        Me.notFoundPictureBox.Image = CType(resources.GetObject("notFoundPictureBox.Image"), System.Drawing.Image)
        Me.notFoundPictureBox.Location = New System.Drawing.Point(12, 12)
        Me.notFoundPictureBox.Name = "notFoundPictureBox"
        Me.notFoundPictureBox.Size = New System.Drawing.Size(50, 50)
        Me.notFoundPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.notFoundPictureBox.TabIndex = 10
        Me.notFoundPictureBox.TabStop = False
        Me.notFoundPictureBox.Visible = False
        '
        'foundPictureBox
        '
        Me.foundPictureBox.Image = CType(resources.GetObject("foundPictureBox.Image"), System.Drawing.Image)
        Me.foundPictureBox.Location = New System.Drawing.Point(12, 12)
        Me.foundPictureBox.Name = "foundPictureBox"
        Me.foundPictureBox.Size = New System.Drawing.Size(50, 50)
        Me.foundPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.foundPictureBox.TabIndex = 9
        Me.foundPictureBox.TabStop = False
        Me.foundPictureBox.Visible = False
        '
        'CheckForUpdatesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(317, 73)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.downloadButton)
        Me.Controls.Add(Me.detailsButton)
        Me.Controls.Add(Me.informationLabel)
        Me.Controls.Add(Me.waitingPictureBox)
        Me.Controls.Add(Me.notFoundPictureBox)
        Me.Controls.Add(Me.foundPictureBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CheckForUpdatesForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Check for updates"
        CType(Me.waitingPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.notFoundPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.foundPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents downloadButton As System.Windows.Forms.Button
    Private WithEvents detailsButton As System.Windows.Forms.Button
    Private WithEvents informationLabel As System.Windows.Forms.Label
    Private WithEvents waitingPictureBox As System.Windows.Forms.PictureBox
    Private WithEvents notFoundPictureBox As System.Windows.Forms.PictureBox
    Private WithEvents foundPictureBox As System.Windows.Forms.PictureBox
End Class
