Imports System.Threading
Imports Xunit
Imports JALLEVIO.MiscForms
Imports JALLEVIO.Common.Max.FormThreadsFinish

Public Class MiscFormsTests
    ''' <summary>
    ''' Looks only at the form's direct children, unlike the recursive Find in the other tests, and
    ''' gives Nothing when the name is missing.
    ''' </summary>
    Private Shared Function Ctl(ByVal f As Form, ByVal sName As String) As Control
        Return f.Controls(sName)
    End Function

    <Fact>
    Public Sub MessageShowsTextAndReturnsTheButtonPressed()
        Using f As New frmMessage
            f.SetIcon(IconType.Information)
            f.SetText("Caption", "The period is longer than 30 days.", "")
            f.ShowButtons = Buttons.YesNoButtons
            ' bCloseShown starts True, so the later False proves the handler ran and saw Close
            ' hidden.
            Dim bYesShown As Boolean, bCloseShown As Boolean = True
            ' Shown fires inside ShowDialog, so the handler checks the buttons and then clicks
            ' Yes, which ends the dialog with Yes.
            AddHandler f.Shown, Sub()
                                    bYesShown = Ctl(f, "btnYes").Visible
                                    bCloseShown = Ctl(f, "btnClose").Visible
                                    CType(Ctl(f, "btnYes"), Button).PerformClick()
                                End Sub
            Assert.Equal(DialogResult.Yes, f.ShowDialog())
            Assert.Equal("Caption", f.Text)
            Assert.Equal("The period is longer than 30 days.", Ctl(f, "txtError").Text)
            Assert.True(bYesShown)
            Assert.False(bCloseShown)
            Assert.NotNull(CType(Ctl(f, "pbError"), PictureBox).Image)
        End Using
    End Sub

    <Fact>
    Public Sub MessageWithoutButtonChoiceOffersCloseAndDetailsToggle()
        Using f As New frmMessage
            f.SetIcon(IconType.Error)
            f.SetText("Caption", "Sending failed.", "Terminal 3 did not answer.")
            f.ShowDetails = True
            Dim bDetails As Boolean
            AddHandler f.Shown, Sub()
                                    Assert.False(Ctl(f, "btnYes").Visible)
                                    ' Asking for the description makes the details box visible,
                                    ' and that is recorded before Close ends the dialog with OK.
                                    f.ShowDescription(True)
                                    bDetails = Ctl(f, "txtErrorText").Visible
                                    CType(Ctl(f, "btnClose"), Button).PerformClick()
                                End Sub
            Assert.Equal(DialogResult.OK, f.ShowDialog())
            Assert.True(bDetails)
        End Using
    End Sub

    <Fact>
    Public Sub FinishThreadsWaitsForRunningThreads()
        ' The worker ends after 1.5 seconds, well within the 30-second limit, so the dialog closes
        ' with OK by itself.
        Dim Worker As New Thread(Sub() Thread.Sleep(1500))
        Worker.Start()
        Using f As New frmFinishThreads(New List(Of Thread) From {Worker}, 30)
            Assert.Equal(DialogResult.OK, f.ShowDialog())
        End Using
        Assert.False(Worker.IsAlive)
    End Sub

    <Fact>
    Public Sub FinishThreadsOffersAbortAfterTheTimeOut()
        ' An endless sleep that only an abort can end; as a background thread it cannot keep the
        ' process alive.
        Dim Worker As New Thread(Sub() Thread.Sleep(Timeout.Infinite))
        Worker.IsBackground = True
        Worker.Start()
        Using f As New frmFinishThreads(New List(Of Thread) From {Worker}, 1)
            Dim Abort As Button = CType(Ctl(f, "btnAbortThread"), Button)
            ' Checks every 200 ms and clicks Abort once it becomes enabled after the one-second
            ' timeout, stopping the timer first so it clicks only once.
            Dim Poll As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler Poll.Tick, Sub()
                                      If Abort.Enabled Then Poll.Stop() : Abort.PerformClick()
                                  End Sub
            Poll.Start()
            Assert.Equal(DialogResult.OK, f.ShowDialog())
        End Using
        ' The thread must finish within two seconds of the dialog closing.
        Assert.True(Worker.Join(2000))
    End Sub
End Class
