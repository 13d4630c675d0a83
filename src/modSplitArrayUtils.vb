' Recognises PlateFin result arrays that are split by set and moves their old flat data into the
' split layout. UpgradeSplitArray first copies the sets above MaxSets into the array's ContdArray,
' then moves sets 2 to MaxSets into the split array's two-index storage; in both, item i of old
' set s is read from flat index (s - 1) * oldSizePerSet + i.
Imports ATVInterfacesVB
Module modSplitArrayUtils

    Private ReadOnly plateFinSplitResultArrays As String() = {"StreamPoint_Conductance", "StreamPoint_CrossflowPass", _
"StreamPoint_DistanceFromA", "StreamPoint_FinEfficiency", "StreamPoint_FrictionPressureGadient", "StreamPoint_GravityPressureGadient", _
"StreamPoint_HeatFlux", "StreamPoint_HeatLoad", "StreamPoint_HeatTransferCoefficient", "StreamPoint_HeatTransferCoefficientEffective", _
"StreamPoint_PointNumber", "StreamPoint_Pressure", "StreamPoint_PressureChange", "StreamPoint_Quality", "StreamPoint_ReynoldsLiquid", _
"StreamPoint_ReynoldsVapor", "StreamPoint_Temperature", "StreamPoint_TotalPressureGradient", "StreamPoint_VoidFraction", _
"StreamPoint_WallTemperature", "StreamX_Distance", "StreamX_FractionalPressureChange", "StreamX_MassFlux", "StreamX_MassFluxBalanced", _
"StreamX_OutletMassQuality", "StreamX_OutletPressure", "StreamX_OutletTemperature", "StreamX_PointNumber", "StreamX_PressureChange", "StreamX_XpassNumber"}

    ''' <summary>
    ''' True only when the application name is exactly PlateFin and VarName matches a listed name
    ''' exactly; every other application returns False.
    ''' </summary>
    Function IsSplitArray(ByVal mApp As ATVApp, ByVal VarName As String) As Boolean
        If mApp.Name = "PlateFin" AndAlso plateFinSplitResultArrays.Contains(VarName) Then
            Return True
        End If
        Return False
    End Function

    Sub UpgradeSplitArray(ByVal App As IATVApp, ByVal splitArrayName As String, ByVal oldSizePerSet As Short, ByVal newNumberOfSets As Short)
        Dim splitArray = CType(App.ResultArrays(splitArrayName), ATVSplitArray)

        ' Example: oldSizePerSet 10, MaxSets 3, newNumberOfSets 5 sends old sets 4 and 5 (flat 31
        ' to 50) to contd sets 1 and 2, then keeps sets 1 to 3 in the split array. The contd copy
        ' runs first, so the higher sets are read before the split array is resized.
        UpgradeOldDataToContdArray(splitArray, splitArray.MaxSets + 1, newNumberOfSets, oldSizePerSet)
        UpgradeOldDataToSplitArray(splitArray, splitArray.MaxSets, oldSizePerSet)
    End Sub

    Private Sub UpgradeOldDataToSplitArray(ByVal splitArray As IATVArray, ByVal setsToMove As Short, ByVal oldSizePerSet As Short)
        splitArray.SetSize(setsToMove * splitArray.SizePerSet)
        ' Runs down to set 2 only: set 1 keeps its flat indexes 1 to oldSizePerSet and is neither
        ' copied nor cleared.
        For set1 As Short = setsToMove To 2 Step -1
            For item As Short = oldSizePerSet To 1 Step -1
                Dim oldIndex As Short = (set1 - 1) * oldSizePerSet + item
                ' Indexes past the current flat size are skipped, so a shorter old array leaves
                ' those targets unset.
                If oldIndex <= splitArray.GetSize Then
                    splitArray.Source2(item, set1) = splitArray.Source(oldIndex)
                    splitArray.szValues2PureSI(item, set1) = splitArray.szInputsPureSI(oldIndex)
                    'this deletes the  original values
                    splitArray.szValuesPureSI(oldIndex) = ""
                    splitArray.Source(oldIndex) = ATVInterfacesVB.ATVDataSource.ATVConstructor
                End If
            Next
        Next
    End Sub

    Private Sub UpgradeOldDataToContdArray(ByVal splitArray As ATVSplitArray, ByVal firstSet As Short, ByVal lastSet As Short, ByVal oldSizePerSet As Short)
        Dim contdArray = splitArray.ContdArray
        Dim setsToMove As Short = CType(lastSet - firstSet + 1, Short)
        contdArray.SetSize(setsToMove * splitArray.SizePerSet)
        For set1 As Short = lastSet To firstSet Step -1
            Dim targetSet As Short = CType(set1 - firstSet + 1, Short)
            For item As Short = oldSizePerSet To 1 Step -1
                Dim oldIndex As Short = (set1 - 1) * oldSizePerSet + item
                If oldIndex <= splitArray.GetSize Then
                    contdArray.Source2(item, targetSet) = splitArray.Source(oldIndex)
                    contdArray.szValues2PureSI(item, targetSet) = splitArray.szInputsPureSI(oldIndex)
                    'this deletes the  original values
                    If set1 > 1 Then
                        splitArray.szValuesPureSI(oldIndex) = ""
                        splitArray.Source(oldIndex) = ATVInterfacesVB.ATVDataSource.ATVConstructor
                    End If
                End If
            Next
        Next
    End Sub
End Module
