' Picture enums for parts of a handle, storage level, and thread commands.
Option Strict On
Option Explicit On

Imports WaspPad.general

Namespace Picture
  Enum EPicHndlBit
    Outside
    Body
    Right
    Bottom
  End Enum

  Enum EPicStorage
    None
    Temp
    Full
  End Enum

  Enum EThreadCmd
    QueueClosing
    NewAvatar
    Cancel
  End Enum

End Namespace
