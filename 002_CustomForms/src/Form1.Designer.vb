<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.closeButton = New System.Windows.Forms.Button
        Me.checkForUpdatesButton = New System.Windows.Forms.Button
        Me.updateController = New Ralbevio.AppLife.Update.Controller.UpdateController(Me.components)
        Me.versionLabel = New System.Windows.Forms.Label
        Me.label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'closeButton
        '
        Me.closeButton.Location = New System.Drawing.Point(290, 134)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(75, 23)
        Me.closeButton.TabIndex = 7
        Me.closeButton.Text = "Close"
        Me.closeButton.UseVisualStyleBackColor = True
        '
        'checkForUpdatesButton
        '
        Me.checkForUpdatesButton.Location = New System.Drawing.Point(12, 134)
        Me.checkForUpdatesButton.Name = "checkForUpdatesButton"
        Me.checkForUpdatesButton.Size = New System.Drawing.Size(118, 23)
        Me.checkForUpdatesButton.TabIndex = 6
        Me.checkForUpdatesButton.Text = "Check for updates"
        Me.checkForUpdatesButton.UseVisualStyleBackColor = True
        '
        'updateController
        '
        Me.updateController.ApplicationId = New System.Guid("00000000-0000-0000-0000-000000000000")
        Me.updateController.BypassProxyOnLocal = True
        Me.updateController.PublicKeyToken = resources.GetString("updateController.PublicKeyToken")
        Me.updateController.UpdateLocation = "C:\RALBEVIO\Products\AppLife.Update\Main\QuickStarts\VB\Custom Forms\Custom Forms Update" & _
            "s"
        Me.updateController.UseHostAssemblyVersion = True
        '
        'versionLabel
        '
        Me.versionLabel.AutoSize = True
        Me.versionLabel.Location = New System.Drawing.Point(63, 9)
        Me.versionLabel.Name = "versionLabel"
        Me.versionLabel.Size = New System.Drawing.Size(40, 13)
        Me.versionLabel.TabIndex = 5
        Me.versionLabel.Text = "1.0.0.0"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(12, 9)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(45, 13)
        Me.label1.TabIndex = 4
        Me.label1.Text = "Version:"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(377, 169)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.checkForUpdatesButton)
        Me.Controls.Add(Me.versionLabel)
        Me.Controls.Add(Me.label1)
        Me.Name = "Form1"
        Me.Text = "AppLife Update Custom Forms Example"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents closeButton As System.Windows.Forms.Button
    Private WithEvents checkForUpdatesButton As System.Windows.Forms.Button
    Private WithEvents updateController As Ralbevio.AppLife.Update.Controller.UpdateController
    Private WithEvents versionLabel As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
End Class
