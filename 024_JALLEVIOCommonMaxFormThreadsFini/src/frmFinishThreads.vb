Imports System.Threading
''' <summary>
''' Modal shutdown dialog that polls the given threads once per second and offers to abort them
''' after the timeout. It can only close itself, once every thread has ended.
''' </summary>
Public Class frmFinishThreads
    Private m_Theads As IList(Of Thread)
    Private m_iTimeOut As Integer
    Private m_iTicks As Integer
    Private m_Status As CloseStatus

#Region " Auto-Generated constructors "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub New(ByVal Threads As IList(Of Thread), _
                   ByVal iTimeOut As Integer)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        'I do suppose intializing this way is not the best way, but 
        'will serve the purpose
        Me.m_iTimeOut = iTimeOut
        Me.m_Theads = Threads
        'Set time out related controls
        InitTimers()
    End Sub

#End Region

#Region " Auto-generated form stuff "

    Private Enum CloseStatus As Integer
        GentleClosing = 0
        'Bare timeout exceeded, abort possible
        AbortPossible
        AbortPending
        Closing
        Status_Min = GentleClosing
        Status_Max = Closing
    End Enum

#End Region

    Private ReadOnly Property TimeOutExceeded() As Boolean
        Get
            ' Strictly greater: with a timeout of 10, abort is offered on the 11th tick.
            Return Me.m_iTicks > Me.m_iTimeOut
        End Get
    End Property

    ''' <summary>
    ''' Setting the status through here also refreshes the label text.
    ''' </summary>
    Private Property ClosingStatus() As CloseStatus
        Get
            Return m_Status
        End Get
        Set(ByVal value As CloseStatus)
            m_Status = value
            ShowInformation()
        End Set
    End Property

    Private Sub DrawIcon()
        'Sure, it *CAN* be doubtful - but it gives the right touch
        Dim dc As Graphics = Me.CreateGraphics
        dc.DrawIcon(SystemIcons.Exclamation, 20, 20)
        dc.Dispose()
    End Sub

    Private Sub DrawBorder()
        'I have frameless window & I like to have some border
        Dim iWidth As Integer = 1
        Dim pen As New System.Drawing.Pen(Color.Black, iWidth)
        'Left to right are not inclusive - otherwise will not draw line
        'on the very right (0 based, you know)
        Dim rect As Rectangle = New Rectangle(0, 0, _
                                              Me.Width - iWidth, _
                                              Me.Height - iWidth)
        With Me.CreateGraphics
            .DrawRectangle(pen, rect)
            .Dispose()
        End With
        pen.Dispose()
    End Sub

    Private Sub InitTimers()
        'Initialize progress bar
        m_iTicks = 0
        prgTimer.Minimum = 0
        ' The bar starts full and drains one step per tick.
        prgTimer.Maximum = Me.m_iTimeOut
        prgTimer.Value = prgTimer.Maximum
        prgTimer.Visible = True
    End Sub

    Private Sub DisplayTimeout(ByVal iTicks As Integer)
        If Not Me.TimeOutExceeded Then
            ' Timeout 10 and tick 3 give 7. The guard keeps the value from going below zero.
            Me.prgTimer.Value = prgTimer.Maximum - iTicks
        End If
    End Sub

    Private Function IsThreadAlive(ByVal t As Thread) As Boolean
        Return Not t Is Nothing AndAlso t.IsAlive()
    End Function

    Private Function HaveWorkingThreads() As Boolean
        ' The Count converts to Boolean, so an empty or Nothing list counts as no working threads.
        If Not Me.m_Theads Is Nothing AndAlso Me.m_Theads.Count Then
            For Each _thread As Thread In Me.m_Theads
                If IsThreadAlive(_thread) Then Return True
            Next
        End If
        Return False
    End Function

    Private Sub AbortThreads()
        ' The list is not checked for Nothing here. The button is only enabled after a live thread
        ' was found in it.
        For Each _thread As Thread In Me.m_Theads
            If IsThreadAlive(_thread) Then
                _thread.Abort()
            End If
        Next
    End Sub

    Private Sub MonitorThreadStatus()
    End Sub

    Private Sub frmFinishThreads_Load(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bHaveThreads As Boolean = HaveWorkingThreads()
        If Not bHaveThreads Then
            ThreadsAreFinished()
        Else
            ' This sets the field, not the property, so the label keeps its designer text until
            ' the status changes.
            m_Status = CloseStatus.GentleClosing
            tmrCheckThreads.Start()
        End If
    End Sub

    Private Sub btnAbortThread_Click(ByVal sender As System.Object, _
                                     ByVal e As System.EventArgs) Handles btnAbortThread.Click
        Me.AbortThreads()
        Me.ClosingStatus = CloseStatus.AbortPending
        Me.btnAbortThread.Enabled = False
    End Sub

    Private Sub ShowInformation()
        Dim strMessage As String
        Select Case Me.m_Status
            Case CloseStatus.GentleClosing
                strMessage = My.Resources.Messages.InfoJobsAreRunning
            Case CloseStatus.AbortPossible
                strMessage = My.Resources.Messages.InfoFinishTimedOut
            Case CloseStatus.AbortPending
                strMessage = My.Resources.Messages.InfoAbortPending
            Case CloseStatus.Closing
                strMessage = My.Resources.Messages.InfoBeforeClosing
            Case Else
                strMessage = String.Empty
        End Select
        Me.lblMessage.Text = strMessage
    End Sub

    Private Sub tmrCheckThreads_Tick(ByVal sender As System.Object, _
                                     ByVal e As System.EventArgs) Handles tmrCheckThreads.Tick
        Me.HandleTick()
    End Sub

    Private Sub frmFinishThreads_Paint(ByVal sender As System.Object, _
                                       ByVal e As System.Windows.Forms.PaintEventArgs) _
               Handles MyBase.Paint
        Me.DrawIcon()
        Me.DrawBorder()
    End Sub

    Private Sub HandleTick()
        If Not HaveWorkingThreads() Then
            ThreadsAreFinished()
            Return
        End If
        m_iTicks += 1
        ' Once abort is offered or pending, the bar and EnableAbort are skipped, so EnableAbort
        ' runs only once.
        If Me.ClosingStatus <> CloseStatus.GentleClosing Then Return
        Me.DisplayTimeout(m_iTicks)
        If Me.TimeOutExceeded Then EnableAbort()
    End Sub

    Private Sub ThreadsAreFinished()
        Me.ClosingStatus = CloseStatus.Closing
        Me.btnAbortThread.Enabled = False
        Me.prgTimer.Visible = False
        Me.tmrCheckThreads.Stop()
        If Me.prgTimer.Value Then Me.prgTimer.Value = 0
        'This is, sure, not elegent solution,
        'but we do sort of fast close hence
        'we want some delay to 'polish' its view
        Dim iWait As Integer = 0
        ' 21 passes of 100 ms, about 2.1 s, while DoEvents keeps painting the closing message.
        Do
            'We do not want to get ThreadInterrupted error here
            Try
                Thread.Sleep(100)
            Catch oError As ThreadInterruptedException
            End Try
            Application.DoEvents()
            iWait += 1
        Loop While iWait <= 20
        'Do not need it anymore
        RemoveHandler Me.FormClosing, AddressOf Me.frmFinishThreads_FormClosing
        ' This closes the dialog only because the handler that cancels closing was removed just
        ' before.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub EnableAbort()
        Me.ClosingStatus = CloseStatus.AbortPossible
        Me.btnAbortThread.Enabled = True
        Me.prgTimer.Visible = False
    End Sub

    Private Sub frmFinishThreads_FormClosing(ByVal sender _
                                                        As System.Object, _
            ByVal e As System.Windows.Forms.FormClosingEventArgs) _
            Handles MyBase.FormClosing
        ' Blocks every close request, including Alt+F4, until the threads have finished.
        e.Cancel = True
    End Sub

End Class
