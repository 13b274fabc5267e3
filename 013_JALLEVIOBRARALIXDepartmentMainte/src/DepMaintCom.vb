' Exposes a COM-callable class whose StartMM method opens frmMain with a user id, an adjusted
' connection string and a UI culture.
Imports System.Windows.Forms

Imports JALLEVIO.AA.DepartmentMaintenance
Imports JALLEVIO.Common.Max

''' <summary>
''' The three GUID constants below supply the fixed COM class, interface and events identities.
''' </summary>
<ComClass(DepMaintCom.ClassId, DepMaintCom.InterfaceId, DepMaintCom.EventsId)> _
Public Class DepMaintCom
    Public Const ClassId As String = "dfe2fcda-3761-4547-aa5a-455e9b04324c"
    Public Const InterfaceId As String = "3d675e28-43ae-4722-8e22-aa875a8d78e5"
    Public Const EventsId As String = "cb4a2660-dd45-4aa9-9e46-b9877882d8f3"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub StartMM(ByVal UsrID As Integer, ByVal ConnStr As String, ByVal UICulture As String)
        ' The "Provider" subsection is passed to Sql.RemoveConnStrSubSection before frmMain
        ' receives the string.
        Dim constr As String = Sql.RemoveConnStrSubSection(ConnStr, "Provider")
        Dim frm As frmMain
        frm = New frmMain(UsrID, constr, UICulture)
        ' Show is non-modal, so StartMM returns while the form stays open.
        frm.Show()
    End Sub
End Class
