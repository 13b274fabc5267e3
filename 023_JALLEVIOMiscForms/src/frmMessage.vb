''' <summary>
''' Message dialog where callers set the caption, main text and details, then pick an icon and a
''' button set. The ShowDetails setter shows or hides the details link. Setting it to false also
''' collapses the form to its short layout. Clicking the link expands or collapses the details box,
''' depending on whether that box is currently visible. SetIcon puts the same image-list entry into
''' the picture box and the form's title-bar icon.
''' </summary>
Public Class frmMessage

  Private pShowDetails As Boolean
  Private pButtons As Buttons

  Property ShowDetails() As Boolean
    Get
      Return pShowDetails
    End Get
    Set(ByVal value As Boolean)
      pShowDetails = value
      lnkShow.Visible = value
      If Not value Then
        ' Only false forces a collapse; true reveals the link but leaves the layout as it is until
        ' the link is clicked.
        ShowDescription(pShowDetails)
      End If
    End Set
  End Property


  Property ShowButtons() As Buttons
    Get
      Return pButtons
    End Get
    Set(ByVal value As Buttons)
      pButtons = value
      SetButtons()
    End Set
  End Property


  Public Sub New()
    InitializeComponent()
    ' Starts with the link hidden and the form at its short height.
    ShowDetails = False
  End Sub

  Public Sub SetIcon(ByVal Type As IconType)
    ' Information equals Success, so it shows image 1. A value outside 0 to 2 matches no case and
    ' leaves the current icon as it is.
    Select Case Type
      Case MiscForms.IconType.Error
        pbError.Image = Me.imgIconList.Images(0)
        Me.Icon = ImageToIcon(imgIconList.Images(0))
      Case MiscForms.IconType.Success
        pbError.Image = Me.imgIconList.Images(1)
        Me.Icon = ImageToIcon(imgIconList.Images(1))
      Case MiscForms.IconType.Warning
        pbError.Image = Me.imgIconList.Images(2)
        Me.Icon = ImageToIcon(imgIconList.Images(2))
    End Select
  End Sub


  Public Sub SetText(ByVal Caption As String, ByVal ErrorText As String, ByVal Details As String)
    Me.Text = Caption
    Me.txtError.Text = ErrorText
    Me.txtErrorText.Text = Details
  End Sub

  Public Sub ShowDescription(ByVal Status As Boolean)
    If Status Then
      ' Expanded layout is 322 high with Close at y 256; collapsed is 128 high with Close at 68.
      ' Only btnClose is moved.
      Me.Height = 322
      Me.btnClose.Location = New Point(btnClose.Location.X, 256)
    Else
      Me.Height = 128
      Me.btnClose.Location = New Point(btnClose.Location.X, 68)
    End If
    txtErrorText.Visible = Status
  End Sub

  Private Declare Function DestroyIcon Lib "User32.dll" (ByVal hIcon As IntPtr) As Boolean

  Private Function ImageToIcon(ByVal Img As Image) As Drawing.Icon
    ' GetHicon creates an unmanaged icon handle, and FromHandle does not own it. Cloning gives an
    ' independent icon, so the handle can be destroyed at once without leaking.
    Dim hIcon As IntPtr = CType(Img, Bitmap).GetHicon
    Dim Ico As Drawing.Icon = CType(Drawing.Icon.FromHandle(hIcon).Clone, Drawing.Icon)
    DestroyIcon(hIcon)

    Return Ico
  End Function

  Private Sub SetButtons()
    ' OKButton and YesNoButtons land in these same cases.
    Select Case pButtons
      Case MiscForms.Buttons.Close
        btnClose.Visible = True
        btnYes.Visible = False
        btnNo.Visible = False
      Case MiscForms.Buttons.YesNo
        btnClose.Visible = False
        btnYes.Visible = True
        btnNo.Visible = True
    End Select
  End Sub

  Private Sub lnkShow_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkShow.LinkClicked
    ' Toggles based on the details box's current visibility rather than on a stored flag.
    ShowDescription(Not txtErrorText.Visible)
  End Sub

End Class
