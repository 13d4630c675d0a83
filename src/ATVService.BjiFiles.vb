Option Strict Off
Option Explicit On

Imports System.IO

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility
Imports ATVInterfacesVB
Imports Microsoft.VisualBasic.Logging
Imports ATVAcpProps
Imports ATVTrnProps
Imports AtvVCDll
Imports DataImportHelper
Imports ATVPropertiesHelper
Imports ATVPropertiesHelper.SharedClasses
Imports ATVAcolProps
Imports ATVHtriProps
Imports ATVDB2Exchanger
Imports ATVQchProps
Imports ATVEnsProps
Imports System.Collections.ObjectModel
Imports ATVThermoInfo
Imports HetranAero.NET
Imports System.Windows
Partial Public Class ATVService
Implements IATVService

    '--------------------------------------------------------------------------------
    'This subroutine is used to build the application collection
    Public Sub LoadAppFromBjiFile(ByVal Filename As String, ByVal Lang As Integer, Optional ByVal AppName As String = "") Implements ATVInterfacesVB.IATVService.LoadAppFromBjiFile
        If Not mMainForm Is Nothing Then System.Windows.Forms.Application.DoEvents()

        Dim fhandle, key As Object
        Dim i As Short
        Dim app As ATVApp
        Dim scalarKey As ATVScalar
        Dim arrayKey As ATVArray
        Dim collapp As List(Of String)
        Dim Unum As Integer
        Dim nset As Short

        'NOTE in BJI files:  XMEASURE key is not present.  However all property specs 
        'contain useful info regarding app. Also, BJI contains LNGUNIT and UNITDSC,
        'but units are inconsistent with standard units.  We DO want to set the 
        'current data units, obviously.  We can set the default units for the app,
        'as well.

        fhandle = MyDir(Filename)
        ' An empty result from MyDir ends the load before the file is opened and before any loaded
        ' program is touched.
        If Len(fhandle) = 0 Then Exit Sub

        fhandle = FreeFile()
        FileOpen(fhandle, Filename, OpenMode.Input)

        collapp = New List(Of String)
        i = 0
        ' A zero length means no program filter, so every program flagged in the file is
        ' collected.
        Unum = Len(AppName)

        While Not EOF(fhandle)

            key = LineInput(fhandle)

            ' Keys are matched as whole lines, so a flag is seen only when written exactly with
            ' "=1". Both TEAMSEXX and TEAMSVXX add Teams, so a file carrying both lists Teams
            ' twice.
            Select Case key
                Case "HETRANXX=1"
                    If Unum = 0 Or AppName = "Hetran" Then collapp.Add("Hetran")
                Case "TEAMSEXX=1", "TEAMSVXX=1"
                    If Unum = 0 Or AppName = "Teams" Then collapp.Add("Teams")
                Case "TEAMSCXX=1"
                    If Unum = 0 Or AppName = "Teamsc" Then collapp.Add("Teamsc")
                Case "AEROTRAN=1"
                    If Unum = 0 Or AppName = "Aerotran" Then collapp.Add("Aerotran")
                Case "ENSEAXXX=1"
                    If Unum = 0 Or AppName = "Ensea" Then collapp.Add("Ensea")
                Case "CHEXXXXX=1"
                    If Unum = 0 Or AppName = "Qchex" Then collapp.Add("Qchex")
                Case Else
                    ' The unit set is the key's last character, e.g. "XMEASURE=2" gives 2. The
                    ' last such line wins, and nset stays 0 if none is found.
                    If Left(key, 8) = "XMEASURE" Then nset = Right(key, 1)
            End Select

            If i = 15 Then Exit While
        End While

        FileClose(fhandle)

        ' When no program is flagged, the programs already loaded are kept.
        If collapp.Count < 1 Then
            Exit Sub
        End If

        mcolApp.Clear()

        For i = 1 To collapp.Count

            ' collapp is zero-based while the loop counts from 1.
            Call Me.LoadNewApp(collapp(i - 1), Lang, nset)

        Next i

        'get bja current unit set
        Dim bjaunits = GetBJACUOM()
        ' Every program gets the same unit set, read once above.
        For Each app In mcolApp.Values
            Call LoadSingleAppFromBjiFile(Filename, nset, app, bjaunits)

            ' GalileoCache -- OPTIONAL: probably need to set this up
            ' if an .SPPX file is not present in the cache since BuildCompStream
            ' adds dependence on the steam property tables...
            ' --- Not sure I need to do this here.

            Select Case app.Name
                ' Only these programs get pressure curves, set for both "HS" and "CS".
                Case "Hetran", "Aerotran", "Tasc", "Acol"
                    Call SetPresInCurve(app, "HS")
                    Call SetPresInCurve(app, "CS")
            End Select

        Next
    End Sub

End Class
