''' <summary>
''' Holds one department record as private fields behind plain properties, and turns them into the
''' 17 SQL parameters that CreateParams returns for a stored procedure or command. Sentinel values
''' stand for "no value": -1 on KLOKKE_AVD, FARGE and KOMMUNE_NR, an empty string on EKSPORT_AVD and
''' KORT_BESKRIVELSE, and an unset date are sent as DBNull, while -1 on OVER_AVD is sent as 0. Equal
''' compares two instances field by field through the public properties, so the typed views of the
''' fields decide what counts as equal.
''' </summary>
Public Class clsDepartment
    Private pAVD_NR As Integer
    Private pFIRMA_NR As Integer
    Private pAVDELING As Integer
    Private pTEKST As String
    ''' <summary>
    ''' A value of -1 marks "no clock department"; CreateParams sends it as DBNull.
    ''' </summary>
    Private pKLOKKE_AVD As Integer
    ''' <summary>
    ''' A value of -1 is sent to the database as 0, not as DBNull.
    ''' </summary>
    Private pOVER_AVD As Integer
    Private pAKTIV As Boolean
    Private pFARGE As Integer
    ''' <summary>
    ''' Kept as text although the property exposes an Integer, so an empty string can mean "no
    ''' export department".
    ''' </summary>
    Private pEKSPORT_AVD As String
    Private pAVD_TYPE As Integer
    Private pKORT_BESKRIVELSE As String
    Private pAVD_GRUPPE1 As Integer
    Private pAVD_GRUPPE2 As Integer
    Private pAVD_GRUPPE3 As Integer
    Private pAVD_GRUPPE4 As Integer
    Private pKOMMUNE_NR As Integer
    ''' <summary>
    ''' The default Date value, whose Ticks are 0, means "no end date" and is sent as DBNull.
    ''' </summary>
    Private pSLUTT_DATO As Date

    Public Property AVD_NR() As Integer
        Get
            Return pAVD_NR
        End Get
        Set(ByVal Value As Integer)
            pAVD_NR = Value
        End Set
    End Property
    Public Property FIRMA_NR() As Integer
        Get
            Return pFIRMA_NR
        End Get
        Set(ByVal Value As Integer)
            pFIRMA_NR = Value
        End Set
    End Property
    Public Property AVDELING() As Integer
        Get
            Return pAVDELING
        End Get
        Set(ByVal Value As Integer)
            pAVDELING = Value
        End Set
    End Property
    Public Property TEKST() As String
        Get
            Return pTEKST
        End Get
        Set(ByVal Value As String)
            pTEKST = Value
        End Set
    End Property
    Public Property KLOKKE_AVD() As Integer
        Get
            Return pKLOKKE_AVD
        End Get
        Set(ByVal Value As Integer)
            pKLOKKE_AVD = Value
        End Set
    End Property
    Public Property OVER_AVD() As Integer
        Get
            Return pOVER_AVD
        End Get
        Set(ByVal Value As Integer)
            pOVER_AVD = Value
        End Set
    End Property
    Public Property AKTIV() As Boolean
        Get
            Return pAKTIV
        End Get
        Set(ByVal Value As Boolean)
            pAKTIV = Value
        End Set
    End Property
    Public Property FARGE() As Integer
        Get
            Return pFARGE
        End Get
        Set(ByVal Value As Integer)
            pFARGE = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads the text as a number and returns -1 when it is empty or not numeric. For example, "12"
    ''' gives 12 and "AB" gives -1. Setting -1 stores an empty string, so the -1 survives a round
    ''' trip.
    ''' </summary>
    Public Property EKSPORT_AVD() As Integer
        Get
            If String.IsNullOrEmpty(pEKSPORT_AVD) Then
                Return -1
            Else
                Dim int As Integer
                If Not Integer.TryParse(pEKSPORT_AVD, int) Then
                    Return -1
                End If
                ' TryParse has already succeeded here, so this conversion gives the same number as
                ' int.
                Return CInt(pEKSPORT_AVD)
            End If
        End Get
        Set(ByVal Value As Integer)
            If Value = -1 Then
                pEKSPORT_AVD = ""
            Else
                pEKSPORT_AVD = Value.ToString
            End If
        End Set
    End Property
    Public Property AVD_TYPE() As Integer
        Get
            Return pAVD_TYPE
        End Get
        Set(ByVal Value As Integer)
            pAVD_TYPE = Value
        End Set
    End Property
    Public Property KORT_BESKRIVELSE() As String
        Get
            Return pKORT_BESKRIVELSE
        End Get
        Set(ByVal Value As String)
            pKORT_BESKRIVELSE = Value
        End Set
    End Property
    Public Property AVD_GRUPPE1() As Integer
        Get
            Return pAVD_GRUPPE1
        End Get
        Set(ByVal Value As Integer)
            pAVD_GRUPPE1 = Value
        End Set
    End Property
    Public Property AVD_GRUPPE2() As Integer
        Get
            Return pAVD_GRUPPE2
        End Get
        Set(ByVal Value As Integer)
            pAVD_GRUPPE2 = Value
        End Set
    End Property
    Public Property AVD_GRUPPE3() As Integer
        Get
            Return pAVD_GRUPPE3
        End Get
        Set(ByVal Value As Integer)
            pAVD_GRUPPE3 = Value
        End Set
    End Property
    Public Property AVD_GRUPPE4() As Integer
        Get
            Return pAVD_GRUPPE4
        End Get
        Set(ByVal Value As Integer)
            pAVD_GRUPPE4 = Value
        End Set
    End Property
    Public Property KOMMUNE_NR() As Integer
        Get
            Return pKOMMUNE_NR
        End Get
        Set(ByVal Value As Integer)
            pKOMMUNE_NR = Value
        End Set
    End Property
    Public Property SLUTT_DATO() As Date
        Get
            Return pSLUTT_DATO
        End Get
        Set(ByVal Value As Date)
            pSLUTT_DATO = Value
        End Set
    End Property
    ''' <summary>
    ''' All fields keep their type defaults: numbers are 0, AKTIV is False, strings are Nothing and
    ''' the date is unset. A fresh instance therefore sends 0, not DBNull, for KLOKKE_AVD, FARGE and
    ''' KOMMUNE_NR.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds one parameter for each field in a fixed order, so index n always maps to the same
    ''' column name. Callers that read the array by position depend on that order.
    ''' </summary>
    Public Function CreateParams() As System.Data.SqlClient.SqlParameter()
        ' The upper bound is 16, which gives 17 slots (0 to 16), one for each field.
        Dim params(16) As System.Data.SqlClient.SqlParameter
        params(0) = New System.Data.SqlClient.SqlParameter("@AVD_NR", SqlDbType.Int)
        params(0).Value = pAVD_NR
        params(1) = New System.Data.SqlClient.SqlParameter("@FIRMA_NR", SqlDbType.Int)
        params(1).Value = pFIRMA_NR
        params(2) = New System.Data.SqlClient.SqlParameter("@AVDELING", SqlDbType.Int)
        params(2).Value = pAVDELING
        ' The declared size of 20 matches the database column width for the text.
        params(3) = New System.Data.SqlClient.SqlParameter("@TEKST", SqlDbType.VarChar, 20)
        params(3).Value = pTEKST
        params(4) = New System.Data.SqlClient.SqlParameter("@KLOKKE_AVD", SqlDbType.Int)
        ' -1 becomes DBNull. For example, KLOKKE_AVD = 5 sends 5, and KLOKKE_AVD = -1 sends NULL.
        If pKLOKKE_AVD = -1 Then
            params(4).Value = DBNull.Value
        Else
            params(4).Value = pKLOKKE_AVD
        End If
        params(5) = New System.Data.SqlClient.SqlParameter("@OVER_AVD", SqlDbType.Int)
        ' Unlike the other -1 checks, this one writes 0, so the column never receives NULL from
        ' this parameter.
        If pOVER_AVD = -1 Then
            params(5).Value = 0
        Else
            params(5).Value = pOVER_AVD
        End If
        params(6) = New System.Data.SqlClient.SqlParameter("@AKTIV", SqlDbType.Bit)
        params(6).Value = pAKTIV
        params(7) = New System.Data.SqlClient.SqlParameter("@FARGE", SqlDbType.Int)
        If pFARGE = -1 Then
            params(7).Value = DBNull.Value
        Else
            params(7).Value = pFARGE
        End If
        params(8) = New System.Data.SqlClient.SqlParameter("@EKSPORT_AVD", SqlDbType.VarChar, 8)
        ' An EKSPORT_AVD set to -1 was stored as "", so it arrives here as empty and is sent as
        ' DBNull.
        If String.IsNullOrEmpty(pEKSPORT_AVD) Then
            params(8).Value = DBNull.Value
        Else
            params(8).Value = pEKSPORT_AVD
        End If
        params(9) = New System.Data.SqlClient.SqlParameter("@AVD_TYPE", SqlDbType.Int)
        params(9).Value = pAVD_TYPE
        ' The size is 3, so the short description is limited to three characters.
        params(10) = New System.Data.SqlClient.SqlParameter("@KORT_BESKRIVELSE", SqlDbType.VarChar, 3)
        If String.IsNullOrEmpty(pKORT_BESKRIVELSE) Then
            params(10).Value = DBNull.Value
        Else
            ' Reads through the property, which returns the same field value.
            params(10).Value = KORT_BESKRIVELSE
        End If
        params(11) = New System.Data.SqlClient.SqlParameter("@AVD_GRUPPE1", SqlDbType.Int)
        params(11).Value = pAVD_GRUPPE1
        params(12) = New System.Data.SqlClient.SqlParameter("@AVD_GRUPPE2", SqlDbType.Int)
        params(12).Value = pAVD_GRUPPE2
        params(13) = New System.Data.SqlClient.SqlParameter("@AVD_GRUPPE3", SqlDbType.Int)
        params(13).Value = pAVD_GRUPPE3
        params(14) = New System.Data.SqlClient.SqlParameter("@AVD_GRUPPE4", SqlDbType.Int)
        params(14).Value = pAVD_GRUPPE4
        params(15) = New System.Data.SqlClient.SqlParameter("@KOMMUNE_NR", SqlDbType.Int)
        ' -1 marks "no municipality" and is sent as DBNull.
        If pKOMMUNE_NR = -1 Then
            params(15).Value = DBNull.Value
        Else
            params(15).Value = pKOMMUNE_NR
        End If

        params(16) = New System.Data.SqlClient.SqlParameter("@SLUTT_DATO", SqlDbType.DateTime)
        ' A Date that was never assigned has 0 ticks, which is 0001-01-01 00:00. It becomes NULL
        ' instead of that date.
        If pSLUTT_DATO.Ticks = 0 Then
            params(16).Value = DBNull.Value
        Else
            params(16).Value = pSLUTT_DATO
        End If

        Return params
    End Function

    ''' <summary>
    ''' NewDep must not be Nothing, because its properties are read directly. EKSPORT_AVD is
    ''' compared in its Integer form, so "007" and "7" both read as 7 and count as equal, and so do
    ''' "" and "AB", which both read as -1. The Visual Basic string operator also treats Nothing and
    ''' "" as equal for TEKST and KORT_BESKRIVELSE.
    ''' </summary>
    Public Function Equal(ByVal NewDep As clsDepartment) As Boolean
        Dim dep As clsDepartment = NewDep
        ' --- Check ---
        If Me.AVD_NR <> dep.AVD_NR OrElse _
            Me.FIRMA_NR <> dep.FIRMA_NR OrElse _
            Me.AVDELING <> dep.AVDELING OrElse _
            Me.TEKST <> dep.TEKST OrElse _
            Me.KLOKKE_AVD <> dep.KLOKKE_AVD OrElse _
            Me.OVER_AVD <> dep.OVER_AVD OrElse _
            Me.AKTIV <> dep.AKTIV OrElse _
            Me.FARGE <> dep.FARGE OrElse _
            Me.EKSPORT_AVD <> dep.EKSPORT_AVD OrElse _
            Me.AVD_TYPE <> dep.AVD_TYPE OrElse _
            Me.KORT_BESKRIVELSE <> dep.KORT_BESKRIVELSE OrElse _
            Me.AVD_GRUPPE1 <> dep.AVD_GRUPPE1 OrElse _
            Me.AVD_GRUPPE2 <> dep.AVD_GRUPPE2 OrElse _
            Me.AVD_GRUPPE3 <> dep.AVD_GRUPPE3 OrElse _
            Me.AVD_GRUPPE4 <> dep.AVD_GRUPPE4 OrElse _
            Me.KOMMUNE_NR <> dep.KOMMUNE_NR OrElse _
            Me.SLUTT_DATO <> dep.SLUTT_DATO Then Return False
        ' This is reached only when all 17 compared properties match.
        Return True
    End Function
End Class
