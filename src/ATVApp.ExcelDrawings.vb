' Places program drawings into Excel cells and runs the application's calculation. Both drawing
' routines build a shape name from the cell name, the sheet, the column and the row. They delete
' any shape that already has that name, place a new picture at the cell and give the new shape
' that name, so the next refresh can find and replace it. The caption, label and description
' functions pass this app's mName and mLanguage to the service. Run chooses whether Run2 runs on
' the WPF dispatcher or directly, and each of Run2's three return paths turns mEnableExcelChange
' back on.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Security.AccessControl
Imports System.Windows
Imports ATVInterfacesVB

Imports ATVService2VB.ATV.ExcelUtilities

Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVApp
    Implements INotifyPropertyChanged

    Private Sub DisplayDrawingForExecel(ByRef myCell As clsExcelCell)
        Dim drawingMetafile As MetaFile = Nothing
        ' The sheet is the cell's Parent. Its Shapes collection is searched and renamed, and its
        ' Paste places the new picture.
        Dim myExcelSheet As Object = myCell.xlCell.Parent

        Dim piccell As String
        With myCell.xlCell
            If myCell.DisplayType = 4 Then
                ' Example: name "frmA-Hot_Tube", sheet index 3, column 5, row 12 gives
                ' "Tube0300050012". If there is no "_", InStr returns 0 and Mid keeps the whole
                ' name.
                piccell = Mid(myCell.Name, InStr(myCell.Name, "_") + 1) & Format(.Parent.Index, "00") & Format(.Column, "0000") & Format(.Row, "0000")
            Else
                piccell = myCell.Name & Format(.Parent.Index, "00") & Format(.Column, "0000") & Format(.Row, "0000")
            End If
        End With
        Dim drawingshape As Object
        ' Any exception in the steps below is discarded. The caller sees no error even when the
        ' old shape has been deleted and no new one placed.
        Try
            Dim shapes As Object
            shapes = myExcelSheet.Shapes
            ' Only the first shape with the exact name is deleted, so a redraw replaces the old
            ' picture instead of stacking a new one on top.
            For Each shape As Object In shapes
                If shape.Name.Equals(piccell) Then
                    drawingshape = shape
                    Exit For
                End If
            Next
            If Not drawingshape Is Nothing Then
                drawingshape.Delete() 'delete cell
            End If
            drawingshape = Nothing
            shapes = Nothing

            Select Case myCell.DisplayType
                Case 4  'PictureFromMetaFile
                    Dim scale As Single = 1 'increase or descrease picture size
                    ' The name must hold a "-" before a "_", or Substring throws and nothing
                    ' is drawn. For "frmA-Hot_Tube": dashPos = 4, underscorePos = 8, DrawName = "frmA", phase
                    ' = "Hot".
                    Dim dashPos As Short = InStr(myCell.Name, "-") - 1
                    Dim underscorePos As Short = InStr(myCell.Name, "_") - 1
                    Dim DrawName As String = myCell.Name.Substring(0, dashPos)
                    Dim phase As String = myCell.Name.Substring(dashPos + 1, underscorePos - dashPos - 1)
                    Dim width As Double
                    Dim height As Double
                    If Name = "Tasc" Then
                        width = myCell.Element Mod 1000
                        height = myCell.Element / 1000
                        If DrawName = "frmTasOutTema" Then  'Writing graphic into TemaXcelDataDrawing has larger font and so needs to be reduced
                            width = width * 0.5
                            height = height * 0.5
                        End If
                    ElseIf Name = "Aple" OrElse Name = "Teams" Then
                        ' Only this branch changes scale. The pasted shape's width is multiplied
                        ' by 0.54 for these app names and left unchanged for the others.
                        scale = 0.54
                        width = (myCell.Element Mod 1000) * 1.5
                        height = (myCell.Element / 1000) * 1.5
                    Else
                        width = (myCell.Element Mod 1000) * 1.5
                        height = (myCell.Element / 1000) * 1.5
                    End If
                    ' VB lambdas cannot capture a ByRef parameter, so the cell is copied into a
                    ' local before the dispatcher lambda uses it.
                    Dim cell As clsExcelCell = myCell
                    Try
                        If Application.Current IsNot Nothing Then
                            ' Clipboard work runs on the WPF dispatcher thread. Clearing the
                            ' clipboard first means the later Paste does not reuse content left
                            ' from an earlier cell.
                            Application.Current.Dispatcher.Invoke(
                                New System.Action(Sub()
                                                      Clipboard.Clear()
                                                      drawingMetafile = Me.ATVService.GetProgDrawingForExecel(DrawName, "", currentUnit:=0, metaDataType:=3, orientation:=0, leg:=cell.DrawingColor, parms:=phase & "#" & DrawName)
                                                  End Sub))
                        End If
                    Catch ex As Exception
                        ' A failure while fetching the drawing is logged, and the method still
                        ' goes on to paste.
                        ExceptionHelper.Log(ex, "Aspen EDR", "ATVApp::DisplayDrawingForExcel", True)
                    End Try

                    shapes = myExcelSheet.Shapes
                    ' The shape names are recorded before pasting, so the pasted shape can be
                    ' found as the one whose name is not in this list.
                    Dim shapeNames As New List(Of String)
                    For Each s In shapes
                        shapeNames.Add(s.Name)
                    Next
                    myExcelSheet.Paste(myCell.xlCell)
                    If Application.Current IsNot Nothing Then
                        ' The clipboard is cleared again after the paste, so its content does not
                        ' carry over to the next cell.
                        Application.Current.Dispatcher.Invoke(New System.Action(AddressOf Clipboard.Clear))
                    End If

                    ' Only the first new shape is renamed to piccell and rescaled. If the paste
                    ' added nothing, nothing is renamed.
                    For Each s In shapes
                        If Not shapeNames.Contains(s.Name) Then
                            s.Name = piccell
                            s.Width = s.Width * scale
                            Exit For
                        End If
                    Next

                Case Else  'User Defined
                    ' Without mBFDDoc nothing is drawn, although the old shape has already been
                    ' deleted.
                    If Not mBFDDoc Is Nothing Then
                        If Application.Current IsNot Nothing Then
                            Application.Current.Dispatcher.Invoke(New System.Action(AddressOf System.Windows.Forms.Clipboard.Clear))
                        End If

                        Dim WMF_width, WMF_height As Integer
                        ' The export size is ten times the size encoded in Element. With
                        ' Element 300450 this gives width 4500 and height 3000. 300450 \ 1000
                        ' * 10 = 3000.
                        WMF_width = (myCell.Element Mod 1000) * 10
                        ' Integer division (\) drops the remainder, so the low three digits never
                        ' leak into the height.
                        WMF_height = (myCell.Element \ 1000) * 10
                        ' GetDrawingForExcel is called late-bound, so these four arguments must
                        ' keep this order and count: this app, the cell name, the width and the
                        ' height.
                        Dim args(3) As Object
                        args(0) = Me
                        args(1) = myCell.Name
                        args(2) = WMF_width
                        args(3) = WMF_height

                        Dim arg_ExcelExportHelperString As String = "AspenTech.EDR.Components.ExcelExport.ExcelExportHelper"
                        Dim path As String = mService.GetPath
                        ' The path is plain string concatenation, so GetPath must end in a path
                        ' separator.
                        Dim arg_ExcelExportHelperPath As String = path + "XEQ\ExcelExport.dll"

                        Dim _ExcelExportHelperAssembly As Assembly = Assembly.LoadFrom(arg_ExcelExportHelperPath)

                        If Application.Current IsNot Nothing Then
                            ' Reflection creates two instances of the helper type: one only to
                            ' read its type and one as the call target. The call runs on the
                            ' dispatcher thread, and its result is cast to MetaFile.
                            Application.Current.Dispatcher.Invoke(New System.Action(Sub() drawingMetafile = DirectCast(
                                _ExcelExportHelperAssembly.CreateInstance(arg_ExcelExportHelperString).GetType().InvokeMember(
                                    "GetDrawingForExcel", BindingFlags.InvokeMethod, Nothing,
                                    _ExcelExportHelperAssembly.CreateInstance(arg_ExcelExportHelperString), args), MetaFile)))
                        End If

                        shapes = myExcelSheet.Shapes
                        Dim shapeNames As New List(Of String)
                        For Each s In shapes
                            shapeNames.Add(s.Name)
                        Next

                        myExcelSheet.Paste(myCell.xlCell)

                        For Each s In shapes
                            If Not shapeNames.Contains(s.Name) Then
                                s.Name = piccell
                                ' User-defined drawings always get a fixed width of 350, whatever
                                ' Element encodes.
                                s.Width = 350
                                Exit For
                            End If
                        Next
                    End If
            End Select
        Catch
        End Try
    End Sub

    Private Sub DisplayDrawingForExecelGear(ByRef myCell As clsExcelCell)
        Dim drawingMetafile As MetaFile = Nothing
        Dim myExcelSheet As Object = myCell.xlCell.Sheet
        Dim shapepic As Object = Nothing
        Dim drawingOriginal As Object
        Dim piccell As String

        'myCell.DisplayType(=4) = Cam, Worm, Bull, Bevel Gear
        With myCell.xlCell
            If myCell.DisplayType = 4 Then
                ' Here the sheet's name is used instead of its index. Example: "frmA-Hot_Tube" on
                ' sheet "Data" at column 5, row 12 gives "TubeData00050012".
                piccell = Mid(myCell.Name, InStr(myCell.Name, "_") + 1) & .Sheet.Name & Format(.Column, "0000") & Format(.Row, "0000")
            Else
                piccell = myCell.Name & .Sheet.Name & Format(.Column, "0000") & Format(.Row, "0000")
            End If
        End With
        ' BeginUpdate is paired with EndUpdate in the Finally block, so the sheets leave update
        ' mode even when an exception is swallowed.
        myExcelSheet.Sheets.BeginUpdate()
        Try
            Dim shapes As Object
            shapes = myExcelSheet.Shapes
            ' Shapes.Item is indexed from zero here, so the loop runs from 0 to Count - 1.
            For i As Integer = 0 To shapes.Count - 1
                If shapes.Item(i).Name = piccell Then
                    shapepic = shapes.Item(i)
                    Exit For
                End If
            Next
            If Not shapepic Is Nothing Then
                shapepic.Delete() 'delete cell
            End If
            shapepic = Nothing
            shapes = Nothing

            Select Case myCell.DisplayType
                Case 4
                    shapes = myExcelSheet.Shapes
                    ' The gear case uses no clipboard. The drawing comes from mExcelSheetHelper by
                    ' cell name and is added as a PNG that is named piccell and anchored at the
                    ' cell.
                    drawingOriginal = mExcelSheetHelper.GetDrawing(myCell.Name)
                    shapes.AddPngImage(piccell, drawingOriginal, myCell.xlCell)
                Case Else  'metaDrawing: wmf, emf
                    If Not mBFDDoc Is Nothing Then
                        If System.Windows.Application.Current IsNot Nothing Then
                            System.Windows.Application.Current.Dispatcher.Invoke(New System.Action(AddressOf System.Windows.Forms.Clipboard.Clear))
                        End If

                        Dim WMF_width, WMF_height As Integer
                        ' Unlike the non-gear routine, the size is not multiplied by ten. Element
                        ' 300450 gives width 450 and height 300.
                        WMF_width = myCell.Element Mod 1000
                        WMF_height = myCell.Element \ 1000

                        Dim args(3) As Object
                        args(0) = Me
                        args(1) = myCell.Name
                        args(2) = WMF_width
                        args(3) = WMF_height

                        Dim arg_ExcelExportHelperString As String = "AspenTech.EDR.Components.ExcelExport.ExcelExportHelper"
                        Dim path As String = mService.GetPath
                        Dim arg_ExcelExportHelperPath As String = path + "XEQ\ExcelExport.dll"

                        Dim _ExcelExportHelperAssembly As Assembly = Assembly.LoadFrom(arg_ExcelExportHelperPath)

                        If System.Windows.Application.Current IsNot Nothing Then
                            ' The return value of GetDrawingForExcel is not kept. What ends up on
                            ' the sheet is whatever the following Paste inserts.
                            System.Windows.Application.Current.Dispatcher.Invoke(New System.Action(Sub() _ExcelExportHelperAssembly.CreateInstance(arg_ExcelExportHelperString).GetType().InvokeMember(
                                "GetDrawingForExcel", BindingFlags.InvokeMethod, Nothing,
                                _ExcelExportHelperAssembly.CreateInstance(arg_ExcelExportHelperString), args)))
                        End If

                        myExcelSheet.Paste(myCell.xlCell)

                        shapes = myExcelSheet.Shapes
                        ' The pasted picture is taken to be the last shape in the collection. It
                        ' is renamed to piccell and set to width 350.
                        Dim i As Short = shapes.Count - 1
                        shapepic = shapes.Item(i)
                        shapepic.Name = piccell
                        shapepic.Width = 350
                    End If
            End Select
        Catch
        Finally
            myExcelSheet.Sheets.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' The ByValue overloads implement IATVApp. They make the same service call as the ByRef or
    ''' plain overloads that follow them.
    ''' </summary>
    Public Overloads Function GetCaptionByValue(ByVal VarName As String, Optional ByVal bIsResult As Boolean = False) Implements IATVApp.GetCaption
        Return mService.GetCaption(mName, VarName, mLanguage, bIsResult)
    End Function
    ''' <summary>
    ''' VarName and bIsResult are passed to the service unchanged. The result is late-bound because
    ''' no return type is declared.
    ''' </summary>
    Public Overloads Function GetCaption(ByRef VarName As String, Optional ByRef bIsResult As Boolean = False)
        Return mService.GetCaption(mName, VarName, mLanguage, bIsResult)
    End Function

    Public Overloads Function GetLabelByValue(ByVal LabelName As String) Implements IATVApp.GetLabel
        Return mService.GetLabel(mName, LabelName, mLanguage)
    End Function
    Public Overloads Function GetLabel(ByVal LabelName As String) As String
        Return mService.GetLabel(mName, LabelName, mLanguage)
    End Function

    Public Overloads Function GetDescriptionByValue(ByVal VarName As String, Optional ByVal bIsResult As Boolean = False) Implements IATVApp.GetDescription
        Return mService.GetDescription(mName, VarName, mLanguage, bIsResult)
    End Function
    Public Overloads Function GetDescription(ByRef VarName As String, Optional ByVal bIsResult As Boolean = False)
        Return mService.GetDescription(mName, VarName, mLanguage, bIsResult)
    End Function

    Public Overloads Function Run() As Integer Implements IATVApp.Run
        ' bHasExecuted records whether Run2 was started on the dispatcher, so the fallback below
        ' cannot run it a second time.
        Dim bHasExecuted As Boolean = False
        Dim ReturnValue As Integer
        Try
            ' In start-up mode 1, Run2 runs on the WPF UI thread. The flag is set before Run2,
            ' so if Run2 throws there, Excel change handling is turned back on, the exception is
            ' passed on and the fallback below does not run it again.
            If Not Me.ATVService Is Nothing AndAlso Me.ATVService.StartUpMode = 1 Then  '1-ATVModal
                ' If mode 1 has no WPF Application, nothing runs here and the direct call below
                ' handles the run.
                If Not System.Windows.Application.Current Is Nothing Then
                    System.Windows.Application.Current.Dispatcher.Invoke(
                                New System.Action(Sub()
                                                      bHasExecuted = True
                                                      ReturnValue = Me.Run2(1)
                                                  End Sub))
                End If
            End If
        Catch ex As System.Exception
            ' An exception thrown before the flag is set is swallowed, and the direct call below
            ' then runs Run2.
            If bHasExecuted Then
                mEnableExcelChange = True
                Throw
            End If
        End Try

        ' This direct path covers the other start-up modes and mode 1 without a WPF Application.
        If Not bHasExecuted Then
            ReturnValue = Run2(1)
            ' FireForeignAction(1) is raised only in start-up mode 0 and only when an Excel
            ' application is attached.
            If ((Not Me.ATVService Is Nothing) AndAlso (Me.ATVService.StartUpMode = 0) AndAlso (Not (mExcelApp Is Nothing))) Then FireForeignAction(1)
        End If

        Return ReturnValue
    End Function

    ' Type of Process (1-SIM 2-EXEC 3-SIZE 4-EVAL 5-MTA 6-PLOT)
    Public Function Run2(Optional ByVal RunType As Integer = 1) As Integer Implements IATVApp.Run2
        ' Excel change handling stays off for the whole run.
        mEnableExcelChange = False
        Dim ProcessType As Integer
        Dim oldShow As Boolean

        ' A missing app returns -2 at once, before any form is loaded or license checked out.
        If Not mService.DoesAppExist(mName) Then
            Run2 = -2
            mEnableExcelChange = True
            Exit Function
        End If

        ' Only "Teams" maps RunType to a process type: 2→100, 3→300, 4→200 and anything else →0.
        ' For example, Teams with RunType 3 gets 300. Every other app runs with 0.
        Select Case mName
            Case "Teams"
                Select Case RunType
                    Case 2
                        ProcessType = 100
                    Case 3
                        ProcessType = 300
                    Case 4
                        ProcessType = 200
                    Case Else
                        ProcessType = 0
                End Select
            Case Else
                ProcessType = 0
        End Select
        ' The MDI form is loaded before the license check, so it is loaded even when checkout
        ' fails.
        Call LoadMDIForm()

        With mService
            ' When checkout fails, the service's error number is returned without running the app
            ' or calling SecurityLogout.
            If Not .CheckOutAppLicense(Me) Then
                mEnableExcelChange = True
                Return .GetExecErrorNum
            End If
            ' The status window setting is saved, turned off for RunApp and then restored.
            oldShow = .ShowStatusWindow
            .ShowStatusWindow = False
            .RunApp(mName, CType(ProcessType, Short))
            ' The result is the service's error number after the run, not a value returned by
            ' RunApp.
            Run2 = .GetExecErrorNum
            .ShowStatusWindow = oldShow
        End With
        ' SecurityLogout is called only after a completed run. The two early returns skip it.
        SecurityLogout()
        mEnableExcelChange = True
    End Function

End Class
