Option Explicit On
Option Infer Off
Option Strict On

Public Enum DIR_CHANGE_MODE As Integer  ' The enum values are hard coded in several scripts and command lines!
    DCM_SYSTEM = 0
    DCM_SETUP = 1
    DCM_LOCAL = 2  ' Local in a way, that the caller's work does not depend on the corresponding mapped path!
    ''' <summary>
    ''' New modes need new numbers, and existing ones must not shift.
    ''' </summary>
    DCM_FREE = 3
End Enum

Public Enum FileEventType As Integer
    Created = 0
    Changed = 1
    Deleted = 2
    Error_BufferOverflow = 3
End Enum
