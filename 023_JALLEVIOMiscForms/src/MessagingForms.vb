' Icon and button choices for message forms; Information reuses Success, and OKButton and
' YesNoButtons reuse Close and YesNo.
#Region "Enums"

Public Enum IconType
  [Error] = 0
  [Success] = 1
  [Warning] = 2
  Information = Success
End Enum

Public Enum Buttons
  Close = 0
  YesNo = 1
  OKButton = Close
  YesNoButtons = YesNo
End Enum

#End Region
