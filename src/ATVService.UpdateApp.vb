' Switches an application object into a different run mode once its data has been carried over,
' then refreshes its controls. UpdateApp picks a branch by the object's name, calls TransferData,
' rewrites mode scalars and clears or resets inputs. It then calls CheckData and refreshes the
' controls bound to scalars and arrays. Because Option Strict is Off and pApp is typed Object,
' every member such as Scalars, Arrays and ATVBrowser is resolved at run time, so a wrong name
' fails only when that line runs. The shared _updatingApp field is True from the first step until
' the controls are refreshed.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Data.OleDb

Imports ATVInterfacesVB
Imports ATVInterfaces
Imports HTFSSPSFGENERATORLib
Imports ATVBEXStructure
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System

Imports DataMigration.DataMigration

Partial Public Class ATVService
    Implements IATVService
    
    ''' <summary>
    ''' Sets _updatingApp for the length of the update and clears it only after the final control
    ''' refresh. pApp is ByRef, but only its members are changed.
    ''' </summary>
    Public Sub UpdateApp(ByRef pApp As Object) Implements IATVService.UpdateApp
        _updatingApp = True
        Dim strAppName As String = pApp.Name
        ' Each recognised name calls TransferData with the name twice and True. A name not listed
        ' does no transfer or scalar changes but still runs CheckData and the control refresh
        ' below.
        Select Case strAppName
            Case "Hetran"
                TransferData(strAppName, "Hetran", True)
                ' Contran uses the same HetrProgMode scalar as Hetran, and both browser calls
                ' follow the mode change.
                pApp.Scalars("HetrProgMode").Value = 2
                pApp.ATVBrowser.CCCheck()
                pApp.ATVBrowser.SetData()
            Case "Contran"
                TransferData(strAppName, "Contran", True)
                pApp.Scalars("HetrProgMode").Value = 2
                pApp.ATVBrowser.CCCheck()
                pApp.ATVBrowser.SetData()
            Case "Tasc"
                TransferData(strAppName, "Tasc", True)
                pApp.Scalars("TascProgMode").Value = 2
                pApp.Scalars("TubeLayoutOption").Value = 2
                pApp.Scalars("BafSpcOut").Value = ""
                ' BafType 4 clears both BafNum and BafOrie, while BafType 5 clears only BafOrie.
                ' Any other type keeps both.
                If pApp.Scalars("BafType").Value = 4 Then
                    pApp.Scalars("BafNum").Value = ""
                    pApp.Scalars("BafOrie").Value = ""
                End If
                If pApp.Scalars("BafType").Value = 5 Then
                    pApp.Scalars("BafOrie").Value = ""
                End If

                ' The computed shell thickness result becomes the front tubesheet input, and
                ' marking it atvDSInput makes it count as a user-entered value.
                pApp.Scalars("TshFrThk").szValuePureSI = pApp.ResultScalars("TshThk").szValuePureSI
                pApp.Scalars("TshFrThk").Source = ATVInterfacesVB.ATVDataSource.atvDSInput
                ' The rear tubesheet gets the same value except when HdReType is 7. In that case
                ' it is set to 0 and marked atvDSNotSet.
                If pApp.Scalars("HdReType").Value <> 7 Then
                    pApp.Scalars("TshReThk").szValuePureSI = pApp.ResultScalars("TshThk").szValuePureSI
                    pApp.Scalars("TshReThk").Source = ATVInterfacesVB.ATVDataSource.atvDSInput
                Else
                    pApp.Scalars("TshReThk").szValuePureSI = 0
                    pApp.Scalars("TshReThk").Source = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                End If

                ' Clears entries 1 to 3 of each nozzle array. Each array is looked up and checked
                ' for Nothing on its own, so an app without one of these arrays just skips it.
                For iNoz As Short = 1 To 3
                    If pApp.Arrays("NozNomSizeTS") IsNot Nothing Then
                        Dim pArr As ATVArray = pApp.Arrays("NozNomSizeTS")
                        pArr.Values(iNoz) = ""
                    End If
                    If pApp.Arrays("NozActualIDTS") IsNot Nothing Then
                        Dim pArr As ATVArray = pApp.Arrays("NozActualIDTS")
                        pArr.Values(iNoz) = ""
                    End If
                    If pApp.Arrays("NozWallThkTS") IsNot Nothing Then
                        Dim pArr As ATVArray = pApp.Arrays("NozWallThkTS")
                        pArr.Values(iNoz) = ""
                    End If

                    If pApp.Arrays("NozNomSizeSS") IsNot Nothing Then
                        Dim pArr As ATVArray = pApp.Arrays("NozNomSizeSS")
                        pArr.Values(iNoz) = ""
                    End If
                    If pApp.Arrays("NozNomDiamSS") IsNot Nothing Then
                        Dim pArr As ATVArray = pApp.Arrays("NozNomDiamSS")
                        pArr.Values(iNoz) = ""
                    End If
                    If pApp.Arrays("NozActualIDSS") IsNot Nothing Then
                        Dim pArr As ATVArray = pApp.Arrays("NozActualIDSS")
                        pArr.Values(iNoz) = ""
                    End If
                    If pApp.Arrays("NozWallThkSS") IsNot Nothing Then
                        Dim pArr As ATVArray = pApp.Arrays("NozWallThkSS")
                        pArr.Values(iNoz) = ""
                    End If
                    ' Once the values are blanked, each entry's source is also reset to
                    ' atvDSNotSet, so the cleared nozzles read as not entered rather than as blank
                    ' inputs.
                    If pApp.Arrays("NozNomSizeTS") IsNot Nothing Then pApp.Arrays("NozNomSizeTS").Source(iNoz) = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                    If pApp.Arrays("NozActualIDTS") IsNot Nothing Then pApp.Arrays("NozActualIDTS").Source(iNoz) = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                    If pApp.Arrays("NozWallThkTS") IsNot Nothing Then pApp.Arrays("NozWallThkTS").Source(iNoz) = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                    If pApp.Arrays("NozNomSizeSS") IsNot Nothing Then pApp.Arrays("NozNomSizeSS").Source(iNoz) = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                    If pApp.Arrays("NozNomDiamSS") IsNot Nothing Then pApp.Arrays("NozNomDiamSS").Source(iNoz) = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                    If pApp.Arrays("NozActualIDSS") IsNot Nothing Then pApp.Arrays("NozActualIDSS").Source(iNoz) = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                    If pApp.Arrays("NozWallThkSS") IsNot Nothing Then pApp.Arrays("NozWallThkSS").Source(iNoz) = ATVInterfacesVB.ATVDataSource.atvDSNotSet
                Next iNoz
            Case "Aerotran"
                TransferData(strAppName, "Aerotran", True)
                pApp.Scalars("AeroProgMode").Value = 2
            Case "Acol"
                TransferData(strAppName, "Acol", True)
                ' this part of script about FlRaOT and FlRaAirSide is just to remove Error from conditional formating!
                If pApp.Scalars("AcolProgMode").Value = 4 Then
                    ' This check must come before AcolProgMode is overwritten with 2 below. Only
                    ' in mode 4 is the FlRaOT result and its source copied into FlRaAirSide.
                    pApp.Scalars("FlRaAirSide").szValuePureSI = pApp.ResultScalars("FlRaOT").szValuePureSI
                    pApp.Scalars("FlRaAirSide").Source = pApp.ResultScalars("FlRaOT").Source
                End If
                ' ends here
                pApp.Scalars("AcolProgMode").Value = 2
                ' Forces a single tube type and layout 1, then blanks the two row-count inputs
                ' through szValue.
                pApp.Scalars("NumTubeTypes").Value = 1
                pApp.Scalars("TypeTubeLayout").Value = 1

                pApp.Scalars("MaxTubesPerRowPerPass").szValue = ""
                pApp.Scalars("RowsPerPass").szValue = ""
            Case "Aple"
                TransferData(strAppName, "Aple", True)
                pApp.Scalars("PlateProgMode").Value = 2
                pApp.Scalars("NumberOfPlatesForArea").Value = 1
            Case "Fire"
                TransferData(strAppName, "Fire", True)
                pApp.Scalars("FireProgMode").Value = 2
            Case "PlateFin"
                TransferData(strAppName, "PlateFin", True)
                ' PlateFin sets Calc_Mode to 1, unlike most branches, which set their mode scalar
                ' to 2.
                pApp.Scalars("Calc_Mode").Value = 1
            Case "Teams"
                ' Teams only transfers data and changes no scalars.
                TransferData(strAppName, "Teams", True)
            Case "Ensea"
                TransferData(strAppName, "Ensea", True)
                ' Ensea switches through ApplType rather than a ProgMode scalar.
                pApp.Scalars("ApplType").Value = 2
            Case Else
                ' nothing to do
        End Select
        
        ' update controls
        pApp.CheckData()
        ' Control refresh runs after CheckData, scalars first and then arrays, each using the
        ' app's own collections.
        pApp.UpdateControlsInScalars(pApp.Scalars)
        pApp.UpdateControlsInArrays(pApp.Arrays)
        _updatingApp = False
    End Sub

    Private Function CheckAppPath() As Integer
        ' Reads the PATH environment variable into a local string.
        Dim strPath As String = Environment.GetEnvironmentVariable("PATH")
    End Function
End Class
