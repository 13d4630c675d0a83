' Declares two private structures inside the partial ATVApp class, grouped under the error
' diagnostic report region, each holding a variable name with type information and element counts.
Imports System.Runtime.InteropServices
Imports ATVInterfacesVB
Imports ATVAcolProps
Imports ATVINTERFACESLib
Imports System.Windows.Threading
Imports ATVPlateFinProps
Imports ATVCoilWoundProps
Imports ATVPropertiesHelper
Imports DatabaseManager
Imports Aspenv8
Imports BelneLia.EDR.Resources

Partial Public Class ATVApp
    Implements ATVPersistence
    Implements IATVApp
    Implements ComponentModel.INotifyPropertyChanged

#Region "Error Diagnostic Report Integration"

    Private Structure ExcelVarType
        Public Name As String
        ''' <summary>
        ''' The attributes fix Type at four characters for unmanaged marshalling and VB file I/O, so
        ''' an array of another length will not match that layout.
        ''' </summary>
        <VBFixedString(4), MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Type As Char()
        Public nElem As Integer
        Public nElemStart As Integer
        Public nElemEnd As Integer
    End Structure

    Private Structure WordVarType
        Public Name As String
        Public Type As Short
        Public IsResult As Boolean
        Public nElem As Integer
    End Structure

#End Region

End Class
