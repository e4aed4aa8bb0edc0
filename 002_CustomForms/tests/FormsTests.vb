Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports Ralbevio.AppLife.Update.Controller

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The forms of CustomForms against the example update location that MakeUpdateCmd published.
''' </summary>
Public Class FormsTests

    ''' <summary>
    ''' Folder next to the test binaries that holds the published example updates; tests that alter
    ''' the updates work on copies made by CopyOfUpdates, so this folder stays unchanged.
    ''' </summary>
    Private Shared ReadOnly Updates As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Custom Forms Updates")
    Private Const ReadMe As String = "CustomFormsReadMe.txt"

    Public Sub New()
        ' Installs a Windows Forms synchronization context on the test thread, so work posted to
        ' the current context runs on this thread when ShownWhenDone and ClickAndReadMessage pump
        ' messages with Application.DoEvents.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
    End Sub

    <Fact>
    Public Sub StartShowsTheProgramsVersion()
        Using form As New CustomForms.Form1()
            form.Show()
            Assert.Equal("1.0.0.0", form.Controls("versionLabel").Text)
        End Using
    End Sub

    <Theory>
    <InlineData("Custom Forms Updates", "1.0.0.0", "Update to version 1.1.0.0 was found.", True, True)>
    <InlineData("Custom Forms Updates", "1.1.0.0", "No update was found.", False, True)>
    <InlineData("Custom Forms Updates", "1.0.0.5", "No update was found.", False, True)>
    <InlineData("empty", "1.0.0.0", "No update was found.", False, True)>
    <InlineData("missing", "1.0.0.0", "An error occurred.", False, False)>
    Public Sub CheckForUpdatesShowsWhatItFound(folder As String, version As String, text As String, download As Boolean, details As Boolean)
        ' Created on every run so the "empty" row checks a location that exists but holds nothing,
        ' while "missing" is never created.
        Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "empty"))
        Dim controller = NewController(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder), version)
        Using form = Check(controller)
            Assert.Equal(text, form.Controls("informationLabel").Text)
            Assert.Equal(download, form.Controls("downloadButton").Enabled)
            Assert.Equal(details, form.Controls("detailsButton").Enabled)
            Click(form, "btnCancel")
            Assert.True(form.IsDisposed)
        End Using
        ' CurrentUpdate is only checked for the row where an update was found.
        If download Then Assert.Equal("1.1.0.0: Adds a read-me file to the program folder.", controller.CurrentUpdate.HistoricalSummary)
    End Sub

    <Fact>
    Public Sub DownloadedUpdateIsInstalled()
        Dim controller = NewController(Updates, "1.0.0.0")
        ' Removing the read-me first means the assertion below only passes if this install wrote
        ' it, not an earlier run.
        File.Delete(Path.Combine(controller.ApplicationDirectory, ReadMe))
        ' A check always runs before a download, so the controller already holds the update that
        ' the download form works on.
        Check(controller).Dispose()
        Using form = Download(controller)
            Assert.Equal("Downloaded", form.Controls("informationLabel").Text)
            ' Nothing comes back when a successful install shows no message box.
            Assert.Null(ClickAndReadMessage(form, "installButton"))
        End Using
        Assert.StartsWith("Custom Forms 1.1.0.0", File.ReadAllText(Path.Combine(controller.ApplicationDirectory, ReadMe)))
    End Sub

    <Fact>
    Public Sub AlteredUpdateIsRefused()
        Dim location = CopyOfUpdates()
        ' Appending one byte after publishing changes the package's contents while leaving its
        ' name and the update's description as they were.
        Using package As New FileStream(Path.Combine(location, "1.1.0.0.zip"), FileMode.Append)
            package.WriteByte(0)
        End Using
        Dim controller = NewController(location, "1.0.0.0")
        ' A fresh, empty program folder, so the final assertion shows the refused update wrote
        ' nothing.
        controller.ApplicationDirectory = Directory.CreateDirectory(Path.Combine(location, "app")).FullName
        Check(controller).Dispose()
        Using form = Download(controller)
            Assert.Equal("The update is invalid.", ClickAndReadMessage(form, "installButton"))
        End Using
        Assert.False(File.Exists(Path.Combine(controller.ApplicationDirectory, ReadMe)))
    End Sub

    <Fact>
    Public Sub UpdateThatCannotBeAppliedIsReported()
        Dim location = CopyOfUpdates()
        Dim controller = NewController(location, "1.0.0.0")
        controller.ApplicationDirectory = location
        ' A directory with the read-me's name takes the file's path, so writing the file during
        ' install fails.
        Directory.CreateDirectory(Path.Combine(location, ReadMe))
        Check(controller).Dispose()
        Using form = Download(controller)
            Assert.Equal("The update could not be applied.", ClickAndReadMessage(form, "installButton"))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadWithoutItsPackageIsAnError()
        Dim location = CopyOfUpdates()
        Dim controller = NewController(location, "1.0.0.0")
        Check(controller).Dispose()
        ' The package is removed after the check, so the check still finds the update but the
        ' download cannot fetch it.
        File.Delete(Path.Combine(location, "1.1.0.0.zip"))
        Using form = Download(controller)
            Assert.Equal("Error", form.Controls("informationLabel").Text)
            Assert.False(form.Controls("installButton").Enabled)
        End Using
    End Sub

    Private Shared Function NewController(location As String, version As String) As UpdateController
        ' The token comes from the resources stored for Form1's own updateController, so test
        ' controllers use the same value as the form.
        Return New UpdateController() With {
            .UpdateLocation = location,
            .Version = New Version(version),
            .PublicKeyToken = New ComponentResourceManager(GetType(CustomForms.Form1)).GetString("updateController.PublicKeyToken")}
    End Function

    Private Shared Function CopyOfUpdates() As String
        ' A new GUID-named temp folder per call keeps tests that alter their copy apart from each
        ' other.
        Dim location = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        For Each file In Directory.GetFiles(Updates)
            IO.File.Copy(file, Path.Combine(location, Path.GetFileName(file)))
        Next
        Return location
    End Function

    Private Shared Function Check(controller As UpdateController) As Form
        Return ShownWhenDone(New CustomForms.CheckForUpdatesForm(controller), controller)
    End Function

    Private Shared Function Download(controller As UpdateController) As Form
        Return ShownWhenDone(New CustomForms.DownloadUpdateForm(controller), controller)
    End Function

    ''' <summary>Shows the form, which has started the controller's work, and returns once that work has ended.</summary>
    Private Shared Function ShownWhenDone(form As Form, controller As UpdateController) As Form
        form.Show()
        ' The loop has no time limit: if IsBusy never turns false, the test hangs.
        Do While controller.IsBusy
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return form
    End Function

    Private Shared Sub Click(form As Form, button As String)
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    ''' <summary>Clicks the button and closes the message box it shows; the message's text, or Nothing when none was shown.</summary>
    Private Shared Function ClickAndReadMessage(form As Form, button As String) As String
        Dim message As String = Nothing
        ' The timer is started before the click because showing a message box blocks the click
        ' until the box closes, while its modal loop still raises Tick on this thread.
        Using timer As New Windows.Forms.Timer() With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' ToList takes a snapshot first, because closing a box changes
                    ' Application.OpenForms during the loop.
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name.Contains("MessageBox")).ToList()
                        message = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                        box.Close()
                    Next
                End Sub
            timer.Start()
            Click(form, button)
            ' Pumps for about 250 ms, long enough for the 100 ms timer to tick, so that message
            ' stays Nothing when the click showed no box.
            For i = 1 To 5
                Application.DoEvents()
                Thread.Sleep(50)
            Next
        End Using
        Return message
    End Function

End Class
