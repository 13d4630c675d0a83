' Fills default values into the named arrays of an application data set, and also holds
' unit-of-measure helpers for the service. Each public default routine runs only when the app's
' Name is "Teams" and exits quietly if its target array is missing. A slot is filled only when it
' is blank, or when it holds "0" and its Source is not SOURCE_USER_CALC. Every slot written that
' way is marked SOURCE_AUTO. Pressure and temperature slots fall back through a chain of scalars,
' some scaled by fixed factors. SetDefaultTSTemp copies slot 3 of "TempOperSS", so
' SetDefaultSSTemp should run before it.
Imports System.Runtime.InteropServices
Imports ATVDataServer.ModServCommon
Imports ATVInterfaces
Imports ATVInterfacesVB
Imports BelneLia.ErrorsAndWarnings

Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService

    ''' <summary>
    ''' Builds drawing numbers as a base name, a space and a two-digit slot index, where the base is
    ''' a filename without its last four characters. With PreFilename it renames only the slots that
    ''' still carry the old base. Without it, it rewrites all 20 slots from mFileName. Example:
    ''' mFileName "Unit7.abc" puts "Unit7 01" in slot 1 and "Unit7 20" in slot 20.
    ''' </summary>
    Private Sub GetDefaultDrawingNumber(ByRef pApp As ATVApp, Optional ByRef PreFilename As String = "", Optional ByRef NewFilename As String = "")
        'EDR uses only Teams table for drawing numbers default value, this should be removed
        If pApp.Name <> "Teams" Then Exit Sub

        Dim szTemp, szTemp1 As String
        Dim pArray As ATVArray
        pArray = pApp.Arrays("dwgNumber")

        If pArray Is Nothing Then
            Exit Sub
        End If

        Dim IndexNo As Short
        Dim Length As Short

        'change the initial  vaules based on the new filename
        If PreFilename <> "" Then
            ' Both names are expected to have at least four characters, because Left rejects a
            ' negative length.
            szTemp = Left(NewFilename, Len(NewFilename) - 4)
            Length = Len(PreFilename) - 4
            szTemp1 = Left(PreFilename, Length)
            For IndexNo = 1 To 20
                ' The match is a prefix test on the old base only, so the " NN" suffix is ignored.
                ' Each matching slot gets the new base plus its own index. Slots the user renamed
                ' to something else keep their values.
                If Left(pArray.szValues(IndexNo), Length) = szTemp1 Then
                    ' Format pads the index to two digits, so slot 3 gives "03" and slot 12 gives
                    ' "12".
                    pArray.SetField(szTemp & " " & Format(IndexNo, "00"), IndexNo)
                End If
            Next IndexNo
        Else
            ' With no current file name there is nothing to derive the base from, so the array is
            ' left as it is.
            If mFileName = "" Then
                Exit Sub
            Else
                szTemp = Left(mFileName, Len(mFileName) - 4)
                For IndexNo = 1 To 20
                    ' Unlike the rename branch, this overwrites all 20 slots whatever they hold.
                    pArray.SetField(szTemp & " " & Format(IndexNo, "00"), IndexNo)
                Next IndexNo
            End If
        End If
    End Sub

    '--------------------------------------------------------------------------------
    '   This routine sets the default values for design load, 
    '   it checks the arrangment and only adds the loads exist in the arrangement 
    ' ------------------------------------------------------------------------------
    Public Sub GetDefaultDesignLoad(ByRef pApp As ATVInterfacesVB.IATVApp) Implements ATVInterfacesVB.IATVService.GetDefaultDesignLoad
        Dim i As Integer
        ' Names are placed by position: LoadName(i - 1) goes to slot i. So slot 1 gets "Dead
        ' Weight" and slot 6 gets "Deflagration Load".
        Dim LoadName() As String = {"Dead Weight",
            "Live Load", "Earthquake Load", "Wind Load", "Snow Load", "Deflagration Load"}
        'EDR uses only Teams table for default design loads values, this should be removed
        If pApp.Name <> "Teams" Then Exit Sub

        Dim pArrayLoad As ATVArray
        pArrayLoad = pApp.Arrays("DesignLoadNames")
        If pArrayLoad Is Nothing Then
            Exit Sub
        End If

        For i = 1 To LoadName.Length
            ' Only blank slots are filled, so any name already entered stays. Unlike the
            ' operating-load routine, the Source flag is not changed here.
            If pArrayLoad.GetField(i) = "" Then
                pArrayLoad.SetField(LoadName(i - 1), i)
            End If
        Next


    End Sub

    '--------------------------------------------------------------------------------
    '   This routine sets the default values for operating load, 
    '   it checks the arrangment and only adds the loads exist in the arrangement 
    ' ------------------------------------------------------------------------------
    Public Sub GetDefaultOperatingLoad(ByRef pApp As ATVInterfacesVB.IATVApp) Implements ATVInterfacesVB.IATVService.GetDefaultOperatingLoad
        Dim i As Integer
        Dim LoadName() As String = {"Ambient", "Loss of SS flow", "Loss of TS flow", "Steady State"}
        'EDR uses only Teams table for default operating loads values, this should be removed
        If pApp.Name <> "Teams" Then Exit Sub

        Dim pArrayLoad As ATVArray
        pArrayLoad = pApp.Arrays("Loads")
        If pArrayLoad Is Nothing Then
            Exit Sub
        End If

        For i = 1 To LoadName.Length
            If pArrayLoad.GetField(i) = "" Then
                pArrayLoad.SetField(LoadName(i - 1), i)
                ' Marking the slot SOURCE_AUTO records that the name was generated rather than
                ' entered.
                pArrayLoad.Source(i) = ATVDataSource.SOURCE_AUTO
            End If
        Next

    End Sub
    Public Sub SetDefaultSSPress(ByRef pApp As ATVInterfacesVB.IATVApp) Implements ATVInterfacesVB.IATVService.SetDefaultSSPress
        Dim pArrayTemp As ATVArray

        'EDR uses only Teams table for default  pressure values, this should be removed
        If pApp.Name <> "Teams" Then Exit Sub

        pArrayTemp = pApp.Arrays("PressOperSS")
        If pArrayTemp Is Nothing Then
            Exit Sub
        End If
        ' A slot is replaced when it is blank, or when it holds "0" and its Source is not
        ' SOURCE_USER_CALC. A "0" with that source is kept as a real value. Slot 1 always defaults
        ' to "0".
        If pArrayTemp.GetField(1) = "" Or (pArrayTemp.GetField(1) = "0" And pArrayTemp.Source(1) <> ATVDataSource.SOURCE_USER_CALC) Then
            pArrayTemp.SetField("0", 1)
            pArrayTemp.Source(1) = ATVDataSource.SOURCE_AUTO
        End If
        If pArrayTemp.GetField(2) = "" Or (pArrayTemp.GetField(2) = "0" And pArrayTemp.Source(2) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 2 takes PresOperInSS times 0.8, otherwise DesPressSS times 0.6, otherwise "0".
            ' Example: PresOperInSS "10" gives 8. If it is blank and DesPressSS is "10", the
            ' result is 6. CDbl raises InvalidCastException on non-numeric scalar text.
            If pApp.Scalars("PresOperInSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("PresOperInSS").szValue) * 0.8, 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesPressSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesPressSS").szValue) * 0.6, 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            End If
        End If


        If pArrayTemp.GetField(3) = "" Or (pArrayTemp.GetField(3) = "0" And pArrayTemp.Source(3) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 3 takes PresOperInSS unscaled, otherwise DesPressSS times 0.8, so DesPressSS
            ' "10" gives 8.
            If pApp.Scalars("PresOperInSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("PresOperInSS").szValue), 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesPressSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesPressSS").szValue) * 0.8, 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            End If
        End If


        If pArrayTemp.GetField(4) = "" Or (pArrayTemp.GetField(4) = "0" And pArrayTemp.Source(4) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 4 follows the same rule as slot 3.
            If pApp.Scalars("PresOperInSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("PresOperInSS").szValue), 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesPressSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesPressSS").szValue) * 0.8, 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            End If
        End If

    End Sub
    Public Sub SetDefaultSSTemp(ByRef pApp As ATVInterfacesVB.IATVApp) Implements ATVInterfacesVB.IATVService.SetDefaultSSTemp
        Dim pArrayTemp As ATVArray
        Dim szAmbTemp As String

        'EDR uses only Teams table for default  temperature values, this should be removed
        If pApp.Name <> "Teams" Then Exit Sub

        'Set default ambient temperature depends on the unit set.
        If pApp.UomSet = 1 Then
            szAmbTemp = "70"
        Else
            szAmbTemp = "20"
        End If
        ' TempAmbient overrides the unit-set default only when it is neither empty nor "0". So a
        ' stored "0" falls back to "70" for UomSet 1 and "20" for any other set.
        If Not (pApp.Scalars("TempAmbient").szValue.Equals("")) Then
            If Not (pApp.Scalars("TempAmbient").szValue.Equals("0")) Then szAmbTemp = pApp.Scalars("TempAmbient").szValue
        End If

        pArrayTemp = pApp.Arrays("TempOperSS")
        If pArrayTemp Is Nothing Then
            Exit Sub
        End If
        ' Slot 1 receives the ambient text as it is, without numeric conversion.
        If pArrayTemp.GetField(1) = "" Or (pArrayTemp.GetField(1) = "0" And pArrayTemp.Source(1) <> ATVDataSource.SOURCE_USER_CALC) Then
            pArrayTemp.SetField(szAmbTemp, 1)
            pArrayTemp.Source(1) = ATVDataSource.SOURCE_AUTO
        End If
        If pArrayTemp.GetField(2) = "" Or (pArrayTemp.GetField(2) = "0" And pArrayTemp.Source(2) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 2 takes ShlMeanMetalTemp unscaled, otherwise DesTempSS times 0.8, otherwise
            ' "0". Example: DesTempSS "200" with no mean metal temperature gives 160.
            If pApp.Scalars("ShlMeanMetalTemp").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("ShlMeanMetalTemp").szValue), 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesTempSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesTempSS").szValue) * 0.8, 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            End If
        End If

        If pArrayTemp.GetField(3) = "" Or (pArrayTemp.GetField(3) = "0" And pArrayTemp.Source(3) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 3 prefers TempInSS, then ShlMeanMetalTemp, then DesTempSS times 0.8, then "0".
            If pApp.Scalars("TempInSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("TempInSS").szValue), 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("ShlMeanMetalTemp").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("ShlMeanMetalTemp").szValue), 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesTempSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesTempSS").szValue) * 0.8, 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            End If
        End If

        ' Slot 4 uses the same chain as slot 2, without TempInSS.
        If pArrayTemp.GetField(4) = "" Or (pArrayTemp.GetField(4) = "0" And pArrayTemp.Source(4) <> ATVDataSource.SOURCE_USER_CALC) Then
            If pApp.Scalars("ShlMeanMetalTemp").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("ShlMeanMetalTemp").szValue), 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesTempSS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesTempSS").szValue) * 0.8, 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            End If
        End If

    End Sub
    Public Sub SetDefaultTSPress(ByRef pApp As ATVInterfacesVB.IATVApp) Implements ATVInterfacesVB.IATVService.SetDefaultTSPress
        Dim pArrayTemp As ATVArray

        'EDR uses only Teams table for default  pressure values, this should be removed
        If pApp.Name <> "Teams" Then Exit Sub

        pArrayTemp = pApp.Arrays("PressOperTS")
        If pArrayTemp Is Nothing Then
            Exit Sub
        End If
        ' Same replacement rule as the shell-side pressure routine: slot 1 defaults to "0" when
        ' blank or an unprotected "0".
        If pArrayTemp.GetField(1) = "" Or (pArrayTemp.GetField(1) = "0" And pArrayTemp.Source(1) <> ATVDataSource.SOURCE_USER_CALC) Then
            pArrayTemp.SetField("0", 1)
            pArrayTemp.Source(1) = ATVDataSource.SOURCE_AUTO
        End If
        If pArrayTemp.GetField(2) = "" Or (pArrayTemp.GetField(2) = "0" And pArrayTemp.Source(2) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' The tube-side factors are swapped relative to SetDefaultSSPress. Slot 2 takes
            ' PresOperInTS unscaled, or DesPressTS times 0.8. Example: DesPressTS "10" gives 8
            ' here, whereas shell slot 2 would give 6.
            If pApp.Scalars("PresOperInTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("PresOperInTS").szValue), 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesPressTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesPressTS").szValue) * 0.8, 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            End If
        End If

        If pArrayTemp.GetField(3) = "" Or (pArrayTemp.GetField(3) = "0" And pArrayTemp.Source(3) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 3 takes PresOperInTS times 0.8, or DesPressTS times 0.6. Example: PresOperInTS
            ' "10" gives 8.
            If pApp.Scalars("PresOperInTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("PresOperInTS").szValue) * 0.8, 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesPressTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesPressTS").szValue) * 0.6, 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 3)
                pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
            End If
        End If

        If pArrayTemp.GetField(4) = "" Or (pArrayTemp.GetField(4) = "0" And pArrayTemp.Source(4) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 4 takes PresOperInTS unscaled, or DesPressTS times 0.8, matching the shell-side
            ' slot 4.
            If pApp.Scalars("PresOperInTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("PresOperInTS").szValue), 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesPressTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesPressTS").szValue) * 0.8, 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            End If
        End If

    End Sub
    Public Sub SetDefaultTSTemp(ByRef pApp As ATVInterfacesVB.IATVApp) Implements ATVInterfacesVB.IATVService.SetDefaultTSTemp
        Dim pArrayTemp As ATVArray
        Dim szAmbTemp As String

        'EDR uses only Teams table for default  temperature values, this should be removed
        If pApp.Name <> "Teams" Then Exit Sub

        'Set default ambient temperature depends on the unit set.
        If pApp.UomSet = 1 Then
            szAmbTemp = "70"
        Else
            szAmbTemp = "20"
        End If
        ' Same ambient rule as the shell side: a TempAmbient of "" or "0" keeps the unit-set
        ' default.
        If Not (pApp.Scalars("TempAmbient").szValue.Equals("")) Then
            If Not (pApp.Scalars("TempAmbient").szValue.Equals("0")) Then szAmbTemp = pApp.Scalars("TempAmbient").szValue
        End If
        pArrayTemp = pApp.Arrays("TempOperTS")
        If pArrayTemp Is Nothing Then
            Exit Sub
        End If

        If pArrayTemp.GetField(1) = "" Or (pArrayTemp.GetField(1) = "0" And pArrayTemp.Source(1) <> ATVDataSource.SOURCE_USER_CALC) Then
            pArrayTemp.SetField(szAmbTemp, 1)
            pArrayTemp.Source(1) = ATVDataSource.SOURCE_AUTO
        End If
        If pArrayTemp.GetField(2) = "" Or (pArrayTemp.GetField(2) = "0" And pArrayTemp.Source(2) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 2 prefers TempInTS, then TubeMeanMetalTemp, then DesTempTS times 0.8, then "0".
            If pApp.Scalars("TempInTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("TempInTS").szValue), 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("TubeMeanMetalTemp").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("TubeMeanMetalTemp").szValue), 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesTempTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesTempTS").szValue) * 0.8, 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 2)
                pArrayTemp.Source(2) = ATVDataSource.SOURCE_AUTO
            End If
        End If

        If pArrayTemp.GetField(3) = "" Or (pArrayTemp.GetField(3) = "0" And pArrayTemp.Source(3) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Copies shell-side slot 3 as text, so it depends on SetDefaultSSTemp having filled
            ' that slot. If that slot is still blank, a blank is written but marked SOURCE_AUTO.
            ' The slot is then filled again on the next call.
            pArrayTemp.SetField(pApp.Arrays("TempOperSS").GetField(3), 3)
            pArrayTemp.Source(3) = ATVDataSource.SOURCE_AUTO
        End If


        If pArrayTemp.GetField(4) = "" Or (pArrayTemp.GetField(4) = "0" And pArrayTemp.Source(4) <> ATVDataSource.SOURCE_USER_CALC) Then
            ' Slot 4 takes TubeMeanMetalTemp unscaled, otherwise DesTempTS times 0.8, otherwise
            ' "0".
            If pApp.Scalars("TubeMeanMetalTemp").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("TubeMeanMetalTemp").szValue), 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            ElseIf pApp.Scalars("DesTempTS").szValue <> "" Then
                pArrayTemp.SetField(CDbl(pApp.Scalars("DesTempTS").szValue) * 0.8, 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            Else
                pArrayTemp.SetField("0", 4)
                pArrayTemp.Source(4) = ATVDataSource.SOURCE_AUTO
            End If
        End If


    End Sub

    '****************************************************************************
    '*   Routine Name : SetInitialValue
    '*   Function     : sets the inital value for the scalars 
    '*
    '*   Parameters   : ATVApp
    '*                : Data
    '*                : Uom
    '*                : VariableType
    '*                : uomInit (default="")
    '*   Returns      : None
    '*   Last Mod     : 8/27/96
    '****************************************************************************
    Private Sub SetInitialValue(ByVal App As ATVApp, ByRef Dat As String, ByRef Uom As String, ByRef vt As String, Optional ByRef uomInit As String = "")
        ' Sets Uom to the app's default unit for variable type vt. It converts Dat from the unit
        ' named by uomInit into that unit when the two differ. A blank vt returns with Dat and Uom
        ' untouched. An unknown vt shows a critical message box and leaves both untouched.
        Dim pUom As ATVUOMCls
        Dim indexUom As Short
        Dim IndexUom2 As Short

        If Len(Trim(vt)) < 1 Then Exit Sub
        pUom = GetUom(vt)
        If pUom Is Nothing Then
            MsgBox("Internal error: no such UOM <" & vt & ">.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Aspen EDR")
            Exit Sub
        End If

        With pUom
            ' UomSet counts from 1 while DefaultUOM is indexed from 0, so UomSet 1 reads entry 0.
            indexUom = .DefaultUOM(App.UomSet - 1)
            Uom = .GetUom(indexUom)
            ' Uom is already set at this point, so leaving early only skips the conversion of Dat.
            If IsNothing(uomInit) Then Exit Sub
            IndexUom2 = .GetUOMIndex(uomInit)
            ' When the initial unit is already the default unit, no conversion is needed.
            If indexUom = IndexUom2 Then Exit Sub
            ' Non-numeric Dat is left as text and not converted. A numeric value is converted from
            ' index IndexUom2 to indexUom and written back through the ByRef parameter.
            If IsNum(Dat) Then
                Dat = .ConvertUnit(CDouble(Dat), IndexUom2, indexUom)
            End If
        End With
        pUom = Nothing
    End Sub
    Public Sub ReloadUOM()
        ' If clearing the collection fails, the existing tables stay in place and no reload
        ' happens. Otherwise the tables are read again from mPathName.
        If Not mUomTables.ClearCollection() Then Exit Sub
        LoadUOMTable(mPathName)
    End Sub

    ''' <summary>
    ''' Copies a DataTable into a two-dimensional array indexed as (column, row), transposing the
    ''' table's layout. Example: 3 rows and 2 columns give bounds (1, 2), and row 2, column 1 lands
    ''' in xValues(1, 2). A table with no rows gives an empty second dimension and the loops do not
    ''' run.
    ''' </summary>
    Private Function ConvertDataTableToArray(dt As DataTable) As Object
        Dim xValues As Object(,)
        Dim i, j As Integer
        ReDim xValues(dt.Columns.Count - 1, dt.Rows.Count - 1)
        For i = 0 To dt.Rows.Count - 1
            For j = 0 To dt.Columns.Count - 1
                xValues(j, i) = dt.Rows(i).Item(j)
            Next
        Next
        Return xValues
    End Function

End Class
