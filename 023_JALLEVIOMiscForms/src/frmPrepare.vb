''' <summary>
''' Form with no behaviour beyond the designer-built layout.
''' </summary>
Public Class frmPrepare

  Public Sub New()
    InitializeComponent()
  End Sub

End Class
