''' <summary>
''' Three sending choices, plus fixed Y positions and heights for two layouts, suffixed 1 and 2, of
''' the sending form's labels, progress bar, grids and cancel button.
''' </summary>
Public Enum SendingMode
    CregOnly
    WebOnly
    Both
End Enum

Public Enum SendingFormControlPosition
    Height1 = 430
    Height2 = 430

    LabelFirstProgress1Y = 5
    LabelFirstProgress2Y = 38

    LabelSecondProgress1Y = 106
    LabelSecondProgress2Y = 124

    ProgressBar1Y = 67
    ProgressBar2Y = 143

    GridReport1Y = 128
    GridReport2Y = 201

    GridProgress1Height = 258
    GridProgress2Height = 180

    ButtonCancel1Y = 99
    ButtonCancel2Y = 172

    LblReportHeight = 60
End Enum
