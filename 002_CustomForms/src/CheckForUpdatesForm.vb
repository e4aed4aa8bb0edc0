' Shows a dialog that starts an asynchronous update check when it is built and reports the
' outcome. The completion handler picks the icon, message and enabled buttons from the cancelled,
' error and result fields. A close attempt made while the controller is busy is refused and
' remembered, and the completion handler then closes the form. The details and download buttons
' reuse the same controller and its current update.
Imports Ralbevio.AppLife.Update.Controller

Public Class CheckForUpdatesForm

#Region " Fields "

    Private mUpdateController As UpdateController
    ''' <summary>
    ''' Set when a close is refused during a busy check, so that the completion handler closes the
    ''' form instead of updating it.
    ''' </summary>
    Private mClosePending As Boolean

#End Region

#Region " Constructors "

    Public Sub New(ByVal updateController As UpdateController)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        mUpdateController = updateController
        ' Subscribing before starting the check ensures that a quick completion is not missed.
        AddHandler mUpdateController.CheckForUpdateCompleted, AddressOf mUpdateController_CheckForUpdateCompleted
        mUpdateController.CheckForUpdateAsync()
    End Sub

#End Region

#Region " Event Handlers Internal "

    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        MyBase.OnClosed(e)

        ' Remove the event handler for the update completed event.
        RemoveHandler mUpdateController.CheckForUpdateCompleted, AddressOf mUpdateController_CheckForUpdateCompleted
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        MyBase.OnFormClosing(e)

        ' Do not allow this form to close while the update check is still in progress.
        If mUpdateController.IsBusy Then
            mClosePending = True
            e.Cancel = True
            Return
        End If
    End Sub

    ''' <summary>
    ''' A close that was deferred takes priority over showing any result.
    ''' </summary>
    Private Sub mUpdateController_CheckForUpdateCompleted(ByVal sender As Object, ByVal e As CheckForUpdateCompletedEventArgs)
        ' Just get outta Dodge if we're in the process of closing...
        If mClosePending Then
            Close()
            Return
        End If

        waitingPictureBox.Visible = False
        ' A cancelled check only hides the waiting image and leaves every button disabled.
        If Not e.Cancelled Then
            If e.Error Is Nothing Then
                If e.Result Then
                    foundPictureBox.Visible = True
                    downloadButton.Enabled = True
                    informationLabel.Text = "Update to version " & mUpdateController.CurrentUpdate.Version.ToString & " was found."
                Else
                    notFoundPictureBox.Visible = True
                    informationLabel.Text = "No update was found."
                End If
                detailsButton.Enabled = True
            Else
                notFoundPictureBox.Visible = True
                informationLabel.Text = "An error occurred."
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        If mUpdateController.IsBusy Then
            mUpdateController.CancelAsync()
        End If
        ' If the check is still busy, OnFormClosing refuses this close and sets the pending flag,
        ' so the form closes when completion arrives.
        Close()
    End Sub

    Private Sub detailsButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles detailsButton.Click
        ' With no current update, the text for the no-update case is shown instead.
        If mUpdateController.CurrentUpdate IsNot Nothing Then
            MessageBox.Show(Me, mUpdateController.CurrentUpdate.HistoricalSummary, "Update information")
        Else
            MessageBox.Show(Me, mUpdateController.NoUpdateDisplayText, "Update information")
        End If
    End Sub

    Private Sub downloadButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles downloadButton.Click
        ' The download dialog is shown modally and is disposed once it returns.
        Using updateForm As New DownloadUpdateForm(mUpdateController)
            updateForm.ShowDialog(Me)
        End Using
    End Sub

#End Region

End Class
