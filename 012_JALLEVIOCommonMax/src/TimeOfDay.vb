''' <summary>
''' Wraps a TimeSpan limited to 00:00:00–23:59:59. The constructor and every setter pass through
''' TryToAssignNewValue, which throws ArgumentException outside that range. Setters rebuild the span
''' from the other current parts with days fixed at 0. So at 10:00:00, setting Minutes to 75 gives
''' 11:15:00, while setting Hours to 24 spills into a day and throws. Operators and CompareTo
''' compare Value. ToString adds the value to Date.MinValue and uses the current culture's short
''' time pattern, which may omit seconds. ReadFromDateTime keeps only hour, minute and second.
''' </summary>
Public Class TimeOfDay
    Implements IComparable
    Private Shared ReadOnly VALUE_Min As TimeSpan = New TimeSpan(0, 0, 0, 0)
    Private Shared ReadOnly VALUE_Max As TimeSpan = New TimeSpan(0, 23, 59, 59)
    Private Const DAYS As Integer = 0                   'Time of day cannot have days, always 0 for CTOR
    Private m_value As TimeSpan
    Public Sub New(ByVal Hours As Integer, ByVal Minutes As Integer, ByVal Seconds As Integer)
        TryToAssignNewValue(New TimeSpan(Hours, Minutes, Seconds))
    End Sub
    Public Shared Function ReadFromDateTime(ByVal Input As DateTime) As TimeOfDay
        Return New TimeOfDay(Input.Hour, Input.Minute, Input.Second)
    End Function
    Public Property Hours() As Integer
        Get
            Return m_value.Hours
        End Get
        Set(ByVal Value As Integer)
            TryToAssignNewValue(New TimeSpan(DAYS, Value, m_value.Minutes, m_value.Seconds, m_value.Milliseconds))
        End Set
    End Property
    Public Property Minutes() As Integer
        Get
            Return m_value.Minutes
        End Get
        Set(ByVal Value As Integer)            'Minutes can be Negative or Positive or 0
            TryToAssignNewValue(New TimeSpan(DAYS, m_value.Hours, Value, m_value.Seconds, m_value.Milliseconds))
        End Set
    End Property
    Public Property Seconds() As Integer
        Get
            Return m_value.Seconds
        End Get
        Set(ByVal Value As Integer)
            TryToAssignNewValue(New TimeSpan(DAYS, m_value.Hours, m_value.Minutes, Value, m_value.Milliseconds))
        End Set
    End Property
    Public ReadOnly Property Value() As System.TimeSpan
        Get
            Return m_value
        End Get
    End Property
    Public Shared Operator >(ByVal Left As TimeOfDay, ByVal Right As TimeOfDay) As Boolean
        Return (Left.Value > Right.Value)
    End Operator
    Public Shared Operator <(ByVal Left As TimeOfDay, ByVal Right As TimeOfDay) As Boolean
        Return (Left.Value < Right.Value)
    End Operator
    Public Shared Operator <=(ByVal Left As TimeOfDay, ByVal Right As TimeOfDay) As Boolean
        Return (Left.Value <= Right.Value)
    End Operator
    Public Shared Operator >=(ByVal Left As TimeOfDay, ByVal Right As TimeOfDay) As Boolean
        Return (Left.Value >= Right.Value)
    End Operator
    Public Shared Operator =(ByVal Left As TimeOfDay, ByVal Right As TimeOfDay) As Boolean
        Return (Left.Value = Right.Value)
    End Operator
    Public Shared Operator <>(ByVal Left As TimeOfDay, ByVal Right As TimeOfDay) As Boolean
        Return (Left.Value <> Right.Value)
    End Operator
    Private Function CheckNewValue(ByVal Value As TimeSpan) As Boolean
        If (VALUE_Min <= Value) AndAlso (Value <= VALUE_Max) Then Return True
        Return False
    End Function
    Private Sub TryToAssignNewValue(ByVal Value As TimeSpan)
        If Not CheckNewValue(Value) Then
            Throw New System.ArgumentException("New value is too large or too small for a time of day")
        End If
        m_value = Value
    End Sub
    Public Overrides Function ToString() As String
        Dim strTime As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern

        Return Date.MinValue.Add(m_value).ToString(strTime)
    End Function
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim ToCompareWith As TimeOfDay = CType(obj, TimeOfDay)

        If m_value = ToCompareWith.Value Then
            Return 0
        ElseIf m_value > ToCompareWith.Value Then
            Return 1
        Else
            Return -1
        End If

    End Function

End Class
