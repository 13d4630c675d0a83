' Measures elapsed milliseconds between calls: Start sets the reference tick from
' Environment.TickCount, and each Count appends the ticks since the last Start or Count to a
' private list, then moves the reference to now.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ATVInterfacesVB

<ProgId("ATVDataServer.clsWatch")> _
<ClassInterface(ClassInterfaceType.AutoDual), Guid("AC08E7D7-AE86-44F9-ABE8-D3862F683FE7")>
Public Class clsWatch
    Private mSpans As List(Of Integer)
    Private mPre As Integer


    Public Sub Start()
        mPre = Environment.TickCount
    End Sub

    Public Sub Count()
        Dim cur As Integer = Environment.TickCount
        mSpans.Add(cur - mPre)
        mPre = cur
    End Sub


    Private Sub Class_Initialize_Renamed()
        mSpans = New List(Of Integer)
        mPre = 0
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        mSpans = Nothing
    End Sub
End Class
