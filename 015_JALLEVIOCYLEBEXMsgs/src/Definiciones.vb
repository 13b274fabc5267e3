''' <summary>
''' Declares three sets of numeric codes, for kinds of message, table and database object, with no
''' logic of their own.
''' </summary>
Public Enum MessageType As UShort
    Welcome = 1
    ''' <summary>
    ''' Each variant is its base kind times 100 plus 0, 1 or 2, so Personal 2 gives 200, 201 and
    ''' 202.
    ''' </summary>
    WelcomeDefault = 100
    WelcomeWithTime = 101
    WelcomeWithoutTime = 102

    Personal = 2
    PersonalDefault = 200
    PersonalWithTime = 201
    PersonalWithoutTime = 202

    Department = 3
    DepartmentDefault = 300
    DepartmentWithTime = 301
    DepartmentWithoutTime = 302
End Enum

Public Enum TableType As Byte
    Message = 1
    Receiver = 2
    DefaultMessage = 3
End Enum

Public Enum DBObjectType As Byte
    ''' <summary>
    ''' Unlike the other two sets, these codes start at zero and run without gaps to 10.
    ''' </summary>
    MessageTable = 0
    'If the given time belong to a given time interval.
    InTimeInterval = 1
    IsOverlap = 2
    CheckDateTime = 3
    CheckMessage = 4

    ExtractDate = 5
    ExtractTime = 6

    Insert = 7
    InsertDefault = 8

    Update = 9
    UpdateDefault = 10
End Enum
