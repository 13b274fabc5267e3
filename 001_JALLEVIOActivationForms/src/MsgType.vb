''' <summary>
''' Two message kinds numbered zero and one, stored as a Byte so each value fits in one byte.
''' </summary>
Public Enum MsgType As Byte
    REM_EXCEPTION = 0
    APP_EXCEPTION = 1
End Enum
