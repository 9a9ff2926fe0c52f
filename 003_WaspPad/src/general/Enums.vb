' Shared enums for image destination, general result codes, render destination (Screen or Printer)
' and occupied-list flag.
Option Explicit On
Option Strict On
Namespace general
  Enum EImgDest
    Stream
    Store
  End Enum
  Enum EGeneralResult
    OK
    Failled
    Desaster
    CancelledByUser
  End Enum
  Enum ERenderDest
    Screen
    Printer
  End Enum
  Enum EOccupiedList
    Yes
    No
  End Enum
End Namespace
