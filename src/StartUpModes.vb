Option Strict Off
Option Explicit On

''' <summary>
''' How a case comes about, as compared with the service's StartUpMode: the stand-alone start (0)
''' makes new cases; the other values lie outside the host kinds (1-4, 10, 13) that StartUpMode
''' also holds.
''' </summary>
Public Enum StartUpModes
    NewCase = 0
    CopyFromOldCase = 5
    SaveAs = 6
    Isolation = 7
End Enum
