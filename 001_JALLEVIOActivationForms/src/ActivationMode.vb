''' <summary>
''' Four states numbered zero to three, ordered from key entry through checking to a bad-key or OK
''' result.
''' </summary>
Public Enum ActivationMode
    ENTER_KEY = 0
    CHECKING = 1
    RESULT_BAD_KEY = 2
    RESULT_OK = 3
End Enum
