''' <summary>
''' Shows a notification label, a step label and a bar whose maximum equals the number of step
''' texts. PerformStep adds one, applies any notification queued by SetNotificationText, and shows
''' the text at the new value. With four texts, three steps show text 3; a fourth step fills the bar
''' but keeps that text. Steps past the maximum are ignored, and errors are swallowed.
''' </summary>
Public Class frmPrgBar
    Private Const iTimeout As Integer = 300
    Private ProgressText() As String
    Private newNotification As String = ""

    Public Sub New(ByVal sNotification As String, ByVal ProgressStepsText() As String)
        InitializeComponent()
        lblWaitNotification.Text = sNotification
        ProgressText = ProgressStepsText
    End Sub

    Private Sub frmProgressBar_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        prgUpdate.Maximum = ProgressText.Length
        prgUpdate.Minimum = 0
        prgUpdate.Value = 0
        prgUpdate.Step = 1
        lblProgress.Text = ProgressText(0)
    End Sub

    Public WriteOnly Property SetNotificationText() As String
        Set(ByVal Value As String)
            newNotification = Value
        End Set
    End Property

    Public Sub PerformStep()
        Try
            If prgUpdate.Value < prgUpdate.Maximum Then
                prgUpdate.PerformStep()
                If newNotification <> "" Then
                    lblWaitNotification.Text = newNotification
                    newNotification = ""
                End If

                If prgUpdate.Value < ProgressText.Length Then
                    lblProgress.Text = ProgressText(prgUpdate.Value)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ClosePrgBar()
        Me.Close()
    End Sub

End Class
