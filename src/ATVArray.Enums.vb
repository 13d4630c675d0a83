Option Strict Off
Option Explicit On

' Indexes and category values of ATVArray that the BJI reader names.
Partial Public Class ATVArray

    ''' <summary>Param index of the display unit (GvalUom is Param(1)).</summary>
    Public Enum dispInx
        dispIn = 1
    End Enum

    ''' <summary>Category values: input fields carry a unit (adPQ), parameters are plain numbers.</summary>
    Public Enum AppCategory
        input = modCommon.AtvDataType.adPQ
        parameter = modCommon.AtvDataType.adNumeric
    End Enum

End Class
