' Shows the progress of an update download that starts as soon as the form is built, and lets the
' user install or cancel it. The constructor attaches the controller's progress and completion
' handlers before starting the asynchronous download, and OnClosed detaches them. A close
' requested while the controller is busy is put off: OnFormClosing cancels it and sets a pending
' flag, and the completion handler then closes the form.
Imports System.ComponentModel
Imports Ralbevio.AppLife.Update
Imports Ralbevio.AppLife.Update.Controller

Public Class DownloadUpdateForm
    Inherits Form

    Private mUpdateController As UpdateController
    ''' <summary>
    ''' Set when a close was refused during a download, so that the completion handler can finish
    ''' that close.
    ''' </summary>
    Private mClosePending As Boolean

    Public Sub New(ByVal updateController As UpdateController)
        InitializeComponent()

        mUpdateController = updateController
        ' Handlers are attached before DownloadUpdateAsync is called, so that no progress or
        ' completion event is missed.
        AddHandler mUpdateController.DownloadUpdateProgressChanged, AddressOf mUpdateController_DownloadUpdateProgressChanged
        AddHandler mUpdateController.DownloadUpdateCompleted, AddressOf mUpdateController_DownloadUpdateCompleted
        mUpdateController.DownloadUpdateAsync()
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        MyBase.OnClosed(e)

        ' Detaching stops the controller from raising events into this form after it has closed.
        RemoveHandler mUpdateController.DownloadUpdateProgressChanged, AddressOf mUpdateController_DownloadUpdateProgressChanged
        RemoveHandler mUpdateController.DownloadUpdateCompleted, AddressOf mUpdateController_DownloadUpdateCompleted
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        If mUpdateController.IsBusy Then
            mClosePending = True
            e.Cancel = True
        End If
    End Sub

    Private Sub mUpdateController_DownloadUpdateProgressChanged(ByVal sender As Object, ByVal e As DownloadUpdateProgressChangedEventArgs)
        informationLabel.Text = "Downloading: " + e.ProgressPercentage.ToString() + "%"
    End Sub

    Private Sub mUpdateController_DownloadUpdateCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        ' A close that was put off finishes here, and the status label and install button are not
        ' updated.
        If mClosePending Then
            Close()
            Return
        End If

        ' A cancelled download leaves the label as it is, and only a download without an error
        ' enables installButton.
        If Not e.Cancelled Then
            If e.Error Is Nothing Then
                installButton.Enabled = True
                informationLabel.Text = "Downloaded"
            Else
                informationLabel.Text = "Error"
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        If mUpdateController.IsBusy Then
            ' If the controller is still busy after this, OnFormClosing puts off the Close below
            ' until the completion event arrives.
            mUpdateController.CancelAsync()
        End If

        Close()
    End Sub

    Private Sub installButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles installButton.Click
        ' An update that fails validation is reported and is never passed to ApplyUpdate.
        If Not mUpdateController.ValidateUpdate() Then
            MessageBox.Show(Me, "The update is invalid.")
            Return
        End If

        Try
            mUpdateController.ApplyUpdate()
        Catch exception As UpdateException
            MessageBox.Show(Me, "The update could not be applied.")
        End Try
    End Sub

End Class
