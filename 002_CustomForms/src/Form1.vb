' Main window that shows the assembly version and points the update controller at a local updates
' folder. It then opens CheckForUpdatesForm as a modal dialog that shares this controller.
Imports Ralbevio.AppLife.Update
Imports Ralbevio.AppLife.Update.Controller

Public Class Form1

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        versionLabel.Text = Me.GetType().Assembly.GetName.Version.ToString

        ' For illustration purposes only.
        updateController.UpdateLocation = System.IO.Path.Combine(Application.StartupPath, "..\..\..\Custom Forms Updates")
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles closeButton.Click
        Close()
    End Sub

    Private Sub checkForUpdatesButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles checkForUpdatesButton.Click
        ' Using disposes the dialog after ShowDialog returns, because closing a modal form hides
        ' it rather than disposing it.
        Using form As New CheckForUpdatesForm(updateController)
            form.ShowDialog(Me)
        End Using
    End Sub

End Class
