''' <summary>
''' Progress window that follows rows being added to a shared DataTable. A 100 ms timer reads the
''' table's row count and shows it on the bar and label against the bar's maximum. CurrentTable and
''' SetBoundaries must be set before ProgressTimer is started.
''' </summary>
Public Class frmProgress

  Private Delegate Sub DelSetBoundaries(ByVal Min As Integer, ByVal Max As Integer)
  Private Delegate Sub DelSetProgress(ByVal Value As Integer)

  Public WithEvents ProgressTimer As System.Windows.Forms.Timer

  Private pTable As DataTable

#Region "Constructor"


  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    ProgressTimer = New Timer
    ProgressTimer.Interval = 100

  End Sub

 
#End Region

  Property ProgressType() As ProgressBarStyle
    Set(ByVal Value As ProgressBarStyle)
      pbProgress.Style = Value
    End Set
    Get
      Return pbProgress.Style
    End Get
  End Property

  Property CurrentTable() As DataTable
    Get
      Return pTable
    End Get
    Set(ByVal value As DataTable)
      pTable = value
    End Set
  End Property

#Region "P-Methods"

  Private Sub pSetProgress(ByVal Value As Integer)
    Me.pbProgress.Value = Value
  End Sub

#End Region

#Region "V-Methods"

  Public Sub SetBoundaries(ByVal Min As Integer, ByVal Max As Integer)
    pbProgress.Minimum = Min
    pbProgress.Maximum = Max
  End Sub

#End Region

#Region "Utils"
 
  Private Sub TimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgressTimer.Tick

    ' Stopping during the update and restarting afterwards spaces each reading 100 ms after the
    ' previous one finished.
    ProgressTimer.Stop()

    ' The lock only coordinates with code that locks this same table object. A Nothing table
    ' throws here.
    SyncLock pTable
      ' Value must stay within Minimum..Maximum. For example, 150 rows with Maximum 100 throws.
      ' With 40 rows of 100, the label reads "Loaded 40/100".
      pbProgress.Value = pTable.Rows.Count
      Me.lblLoading.Text = "Loaded " & pTable.Rows.Count.ToString & "/" & pbProgress.Maximum.ToString
    End SyncLock

    ProgressTimer.Start()
  End Sub

#End Region

End Class
