' Lets an array hold more data sets than a Short can index by splitting them across two arrays.
' Sets 1 to MaxSets stay in the base ATVArray storage. Any higher set number is forwarded,
' renumbered, to a companion array named after this one with "Contd" appended, looked up in the
' owning app's result arrays. Each per-set accessor, flag and edit member repeats the same test,
' DataSet > MaxSets, so callers see one numbered run of sets, while GetField and GetValueByComment
' make the same split on flat element indexes against MaxIndex. CurrentSet and Sets are capped at
' MaxSets, ShiftSetsLeft pulls the continuation's first set back across the boundary, and
' UpgradeArray sends an oversize old-layout array to UpgradeSplitArray.
Imports ATVInterfacesVB
Imports System.Collections.Generic
Imports System.Linq

Public Class ATVSplitArray
    Inherits ATVArray

#Region "Split Array"
    'A Trick
    Public ReadOnly Property ContdArray() As ATVArray
        Get
            ' The continuation is looked up by name on every access rather than kept in a field,
            ' so whichever array the app holds under Name & "Contd" at the time of the call is the
            ' one read or written.
            Return mApp.ResultArrays(Name & "Contd")
        End Get
    End Property

    ''' <summary>
    ''' MaxSets is both the highest set number stored locally and the offset subtracted from a set
    ''' number to find it in the continuation.
    ''' </summary>
    Public ReadOnly Property MaxSets() As Short
        Get
            ' VB's \ divides whole numbers and drops the remainder, so MaxSets * SizePerSet never
            ' passes 32767. For example, SizePerSet 5 gives 6553 and SizePerSet 2 gives 16383.
            MaxSets = CShort(32767 \ SizePerSet)
        End Get
    End Property

    Public ReadOnly Property MaxIndex() As Short
        Get
            ' Last flat element index held locally: with SizePerSet 5 it is 6553 * 5 = 32765, so
            ' flat index 32766 is element 1 of the continuation; with SizePerSet 2 it is 16383 * 2
            ' = 32766.
            MaxIndex = CShort(MaxSets * SizePerSet)
        End Get
    End Property

    Private Function GetSetInContdArray(ByVal DataSetInSplitArray As Short) As Short
        ' Subtracts MaxSets, so with MaxSets 6553, set 6554 becomes continuation set 1 and set
        ' 6560 becomes set 7. The floor of 1 maps any set at or below MaxSets to the
        ' continuation's first set, which ShiftSetsLeft relies on when it passes MaxSets itself.
        GetSetInContdArray = CShort(Math.Max(DataSetInSplitArray - MaxSets, 1))
    End Function

    Private Function GetIndexInContdArray(ByVal IndexInSplitArray As Integer) As Integer
        ' Flat-index version of the same mapping: with MaxIndex 32765, index 32770 becomes 5, and
        ' any index at or below MaxIndex becomes 1.
        GetIndexInContdArray = Math.Max(IndexInSplitArray - MaxIndex, 1)
    End Function

    Public Overrides Property CurrentSet() As Short
        Get
            Return MyBase.CurrentSet
        End Get
        Set(value As Short)
            ' A value above MaxSets is stored as MaxSets, so the base's current set never points
            ' past its own storage and continuation sets are reached only by passing DataSet
            ' explicitly.
            MyBase.CurrentSet = Math.Min(value, MaxSets)
        End Set
    End Property

    Public Overrides Property Sets() As Short
        Get
            Return MyBase.Sets
        End Get
        Set(value As Short)
            ' Assigning 7000 with MaxSets 6553 records 6553 in the base; the continuation's own
            ' Sets is not changed here.
            MyBase.Sets = Math.Min(value, MaxSets)
        End Set
    End Property

    Public Overrides Property Values3(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal UomString As String = "", Optional ByVal Stream As Short = 0) As Object
        Get
            ' Every per-set member below routes this way: a DataSet of MaxSets or less, including
            ' the default 0, goes to MyBase unchanged, and a larger one goes to ContdArray under
            ' GetSetInContdArray's number, while Index, UomString and Stream pass through as
            ' given.
            If DataSet > MaxSets Then
                Values3 = ContdArray.Values3(Index, GetSetInContdArray(DataSet), UomString, Stream)
            Else
                Values3 = MyBase.Values3(Index, DataSet, UomString, Stream)
            End If
        End Get
        Set(value As Object)
            If DataSet > MaxSets Then
                ContdArray.Values3(Index, GetSetInContdArray(DataSet), UomString, Stream) = value
            Else
                MyBase.Values3(Index, DataSet, UomString, Stream) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The two-argument forms route by DataSet exactly as the three-argument forms do, just without
    ''' a Stream.
    ''' </summary>
    Public Overrides Property Values2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal UomString As String = "") As Object
        Get
            If DataSet > MaxSets Then
                Values2 = ContdArray.Values2(Index, GetSetInContdArray(DataSet), UomString)
            Else
                Values2 = MyBase.Values2(Index, DataSet, UomString)
            End If
        End Get
        Set(value As Object)
            If DataSet > MaxSets Then
                ContdArray.Values2(Index, GetSetInContdArray(DataSet), UomString) = value
            Else
                MyBase.Values2(Index, DataSet, UomString) = value
            End If
        End Set
    End Property

    Public Overrides Property szValues3(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As String
        Get
            If DataSet > MaxSets Then
                szValues3 = ContdArray.szValues3(Index, GetSetInContdArray(DataSet), Stream)
            Else
                szValues3 = MyBase.szValues3(Index, DataSet, Stream)
            End If
        End Get
        Set(value As String)
            If DataSet > MaxSets Then
                ContdArray.szValues3(Index, GetSetInContdArray(DataSet), Stream) = value
            Else
                MyBase.szValues3(Index, DataSet, Stream) = value
            End If
        End Set
    End Property

    Public Overrides Property szValues2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As String
        Get
            If DataSet > MaxSets Then
                szValues2 = ContdArray.szValues2(Index, GetSetInContdArray(DataSet))
            Else
                szValues2 = MyBase.szValues2(Index, DataSet)
            End If
        End Get
        Set(value As String)
            If DataSet > MaxSets Then
                ContdArray.szValues2(Index, GetSetInContdArray(DataSet)) = value
            Else
                MyBase.szValues2(Index, DataSet) = value
            End If
        End Set
    End Property

    Public Overrides Property Text3(Optional ByVal Index As Short = 0, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As String
        Get
            If DataSet > MaxSets Then
                Text3 = ContdArray.Text3(Index, GetSetInContdArray(DataSet), Stream)
            Else
                Text3 = MyBase.Text3(Index, DataSet, Stream)
            End If
        End Get
        Set(Value As String)
            If DataSet > MaxSets Then
                ContdArray.Text3(Index, GetSetInContdArray(DataSet), Stream) = Value
            Else
                MyBase.Text3(Index, DataSet, Stream) = Value
            End If
        End Set
    End Property

    Public Overrides Property Text2(Optional ByVal Index As Short = 0, Optional ByVal DataSet As Short = 0) As String
        Get
            If DataSet > MaxSets Then
                Text2 = ContdArray.Text2(Index, GetSetInContdArray(DataSet))
            Else
                Text2 = MyBase.Text2(Index, DataSet)
            End If
        End Get
        Set(Value As String)
            If DataSet > MaxSets Then
                ContdArray.Text2(Index, GetSetInContdArray(DataSet)) = Value
            Else
                MyBase.Text2(Index, DataSet) = Value
            End If
        End Set
    End Property

    Public Overrides Property szValues3PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As String
        Get
            If DataSet > MaxSets Then
                szValues3PureSI = ContdArray.szValues3PureSI(Index, GetSetInContdArray(DataSet), Stream)
            Else
                szValues3PureSI = MyBase.szValues3PureSI(Index, DataSet, Stream)
            End If
        End Get
        Set(value As String)
            If DataSet > MaxSets Then
                ContdArray.szValues3PureSI(Index, GetSetInContdArray(DataSet), Stream) = value
            Else
                MyBase.szValues3PureSI(Index, DataSet, Stream) = value
            End If
        End Set
    End Property

    Public Overrides Property szValues2PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As String
        Get
            If DataSet > MaxSets Then
                szValues2PureSI = ContdArray.szValues2PureSI(Index, GetSetInContdArray(DataSet))
            Else
                szValues2PureSI = MyBase.szValues2PureSI(Index, DataSet)
            End If
        End Get
        Set(value As String)
            If DataSet > MaxSets Then
                ContdArray.szValues2PureSI(Index, GetSetInContdArray(DataSet)) = value
            Else
                MyBase.szValues2PureSI(Index, DataSet) = value
            End If
        End Set
    End Property

    Public Overrides Property Values2PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As Object
        Get
            If DataSet > MaxSets Then
                Values2PureSI = ContdArray.Values2PureSI(Index, GetSetInContdArray(DataSet))
            Else
                Values2PureSI = MyBase.Values2PureSI(Index, DataSet)
            End If
        End Get
        Set(value As Object)
            If DataSet > MaxSets Then
                ContdArray.Values2PureSI(Index, GetSetInContdArray(DataSet)) = value
            Else
                MyBase.Values2PureSI(Index, DataSet) = value
            End If
        End Set
    End Property

    Public Overrides Property Source2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As ATVInterfacesVB.ATVDataSource
        Get
            If DataSet > MaxSets Then
                Source2 = ContdArray.Source2(Index, GetSetInContdArray(DataSet))
            Else
                Source2 = MyBase.Source2(Index, DataSet)
            End If
        End Get
        Set(value As ATVInterfacesVB.ATVDataSource)
            If DataSet > MaxSets Then
                ContdArray.Source2(Index, GetSetInContdArray(DataSet)) = value
            Else
                MyBase.Source2(Index, DataSet) = value
            End If
        End Set
    End Property

    Public Overrides Property Source3(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As ATVInterfacesVB.ATVDataSource
        Get
            If DataSet > MaxSets Then
                Source3 = ContdArray.Source3(Index, GetSetInContdArray(DataSet), Stream)
            Else
                Source3 = MyBase.Source3(Index, DataSet, Stream)
            End If
        End Get
        Set(value As ATVInterfacesVB.ATVDataSource)
            If DataSet > MaxSets Then
                ContdArray.Source3(Index, GetSetInContdArray(DataSet), Stream) = value
            Else
                MyBase.Source3(Index, DataSet, Stream) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' For the error, warning and enabled flags only the set number is remapped; iElement is the
    ''' position within the set and keeps the same value in either array.
    ''' </summary>
    Public Overrides Property ErrorElement3(iElement As Short, Optional DataSet As Short = 0, Optional Stream As Short = 0) As Boolean
        Get
            If DataSet > MaxSets Then
                ErrorElement3 = ContdArray.ErrorElement3(iElement, GetSetInContdArray(DataSet), Stream)
            Else
                ErrorElement3 = MyBase.ErrorElement3(iElement, DataSet, Stream)
            End If
        End Get
        Set(value As Boolean)
            If DataSet > MaxSets Then
                ContdArray.ErrorElement3(iElement, GetSetInContdArray(DataSet), Stream) = value
            Else
                MyBase.ErrorElement3(iElement, DataSet, Stream) = value
            End If
        End Set
    End Property

    Public Overrides Property ErrorElement2(iElement As Short, Optional DataSet As Short = 0) As Boolean
        Get
            If DataSet > MaxSets Then
                ErrorElement2 = ContdArray.ErrorElement2(iElement, GetSetInContdArray(DataSet))
            Else
                ErrorElement2 = MyBase.ErrorElement2(iElement, DataSet)
            End If
        End Get
        Set(value As Boolean)
            If DataSet > MaxSets Then
                ContdArray.ErrorElement2(iElement, GetSetInContdArray(DataSet)) = value
            Else
                MyBase.ErrorElement2(iElement, DataSet) = value
            End If
        End Set
    End Property

    Public Overrides Property WarningElement2(iElement As Short, Optional DataSet As Short = 0) As Boolean
        Get
            If DataSet > MaxSets Then
                WarningElement2 = ContdArray.WarningElement2(iElement, GetSetInContdArray(DataSet))
            Else
                WarningElement2 = MyBase.WarningElement2(iElement, DataSet)
            End If
        End Get
        Set(value As Boolean)
            If DataSet > MaxSets Then
                ContdArray.WarningElement2(iElement, GetSetInContdArray(DataSet)) = value
            Else
                MyBase.WarningElement2(iElement, DataSet) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only, so it needs only the getter half of the routing, keyed on nDataSet.
    ''' </summary>
    Public Overrides ReadOnly Property VTypes(Optional ByVal nDataSet As Short = 0) As String
        Get
            If nDataSet > MaxSets Then
                VTypes = ContdArray.VTypes(GetSetInContdArray(nDataSet))
            Else
                VTypes = MyBase.VTypes(nDataSet)
            End If

        End Get
    End Property

    Public Overrides Property EnabledElement4(iElement As Short, Optional DataSet As Short = 0, Optional Stream As Short = 0) As Boolean
        Get
            If DataSet > MaxSets Then
                EnabledElement4 = ContdArray.EnabledElement4(iElement, GetSetInContdArray(DataSet), Stream)
            Else
                EnabledElement4 = MyBase.EnabledElement4(iElement, DataSet, Stream)
            End If
        End Get
        Set(value As Boolean)
            If DataSet > MaxSets Then
                ContdArray.EnabledElement4(iElement, GetSetInContdArray(DataSet), Stream) = value
            Else
                MyBase.EnabledElement4(iElement, DataSet, Stream) = value
            End If
        End Set
    End Property

    Public Overrides Property EnabledElement3(iElement As Short, Optional DataSet As Short = 0) As Boolean
        Get
            If DataSet > MaxSets Then
                EnabledElement3 = ContdArray.EnabledElement3(iElement, GetSetInContdArray(DataSet))
            Else
                EnabledElement3 = MyBase.EnabledElement3(iElement, DataSet)
            End If
        End Get
        Set(value As Boolean)
            If DataSet > MaxSets Then
                ContdArray.EnabledElement3(iElement, GetSetInContdArray(DataSet)) = value
            Else
                MyBase.EnabledElement3(iElement, DataSet) = value
            End If
        End Set
    End Property

    Public Overrides Property Values3PureSI(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0, Optional ByVal Stream As Short = 0) As Object
        Get
            If DataSet > MaxSets Then
                Values3PureSI = ContdArray.Values3PureSI(Index, GetSetInContdArray(DataSet), Stream)
            Else
                Values3PureSI = MyBase.Values3PureSI(Index, DataSet, Stream)
            End If
        End Get
        Set(value As Object)
            If DataSet > MaxSets Then
                ContdArray.Values3PureSI(Index, GetSetInContdArray(DataSet), Stream) = value
            Else
                MyBase.Values3PureSI(Index, DataSet, Stream) = value
            End If
        End Set
    End Property

    Public Overrides Function GetField(ByVal Index As Integer) As Object
        ' Compared against MaxIndex rather than MaxSets because Index here is a flat element
        ' position; with MaxIndex 32765, index 32766 reads field 1 of the continuation.
        If Index > MaxIndex Then
            GetField = ContdArray.GetField(GetIndexInContdArray(Index))
        Else
            GetField = MyBase.GetField(Index)
        End If
    End Function

    Public Overrides Sub Remove(Optional ByVal Index As Short = 0, Optional ByVal nDataSet As Short = 0)
        ' Routing is by set alone, so Index keeps its meaning as the element position within
        ' whichever set is chosen.
        If nDataSet > MaxSets Then
            ContdArray.Remove(Index, GetSetInContdArray(nDataSet))
        Else
            MyBase.Remove(Index, nDataSet)
        End If
    End Sub

    Public Overrides Function TrimMe2(Optional ByVal Index As Short = 1, Optional ByVal DataSet As Short = 0) As String
        If DataSet > MaxSets Then
            TrimMe2 = ContdArray.TrimMe2(Index, GetSetInContdArray(DataSet))
        Else
            TrimMe2 = MyBase.TrimMe2(Index, DataSet)
        End If
    End Function

    Public Overrides Function GetValueByComment(nType As Integer, elem As Integer, elemStart As Integer, elemEnd As Integer) As System.Collections.Generic.List(Of String)
        ' A range (elem 0) that crosses MaxIndex reads its local part here and the rest from index
        ' 1 of the continuation array. A part of one element is read as a single element, since
        ' the base reads a range only when its end passes its start. Otherwise, if any of the
        ' three indexes passes MaxIndex, the indexes are remapped and a range keeps elem 0.
        If elem = 0 And elemStart > 0 And elemStart <= MaxIndex And elemEnd > MaxIndex Then
            ' With MaxIndex 32765, elemStart 32760 and elemEnd 32770, the base reads 32760 to
            ' 32765 as a range, and the continuation then reads 1 to 5; if elemStart were 32765,
            ' the base would be asked for that single element.
            GetValueByComment = MyBase.GetValueByComment(nType, If(elemStart = MaxIndex, elemStart, 0), elemStart, MaxIndex)
            ' AddRange appends the continuation's values after the local ones, keeping index
            ' order; an elemEnd of 32766 asks the continuation for element 1 alone.
            GetValueByComment.AddRange(ContdArray.GetValueByComment(nType, If(elemEnd = MaxIndex + 1, 1, 0), 1, GetIndexInContdArray(elemEnd)))
        ElseIf Math.Max(Math.Max(elem, elemEnd), elemStart) > MaxIndex Then
            ' With elem 0, start 32770 and end 32780, the continuation reads 5 to 15. Any of the
            ' three indexes at or below MaxIndex is floored to 1 by GetIndexInContdArray.
            GetValueByComment = ContdArray.GetValueByComment(nType, If(elem = 0, 0, GetIndexInContdArray(elem)), GetIndexInContdArray(elemStart), GetIndexInContdArray(elemEnd))
        Else
            GetValueByComment = MyBase.GetValueByComment(nType, elem, elemStart, elemEnd)
        End If
    End Function

    Public Overrides Sub ClearSet(ByRef iSet As Short, Optional ByVal ZeroSize As Boolean = True)
        If iSet > MaxSets Then
            ' The remapped set number is a computed value, so any ByRef change the callee makes to
            ' it does not reach the caller's iSet; only the local branch passes iSet through by
            ' reference.
            ContdArray.ClearSet(GetSetInContdArray(iSet), ZeroSize)
        Else
            MyBase.ClearSet(iSet, ZeroSize)
        End If
    End Sub

    Public Overrides Function GetValidStreamSetSize(Optional ByRef DataStream As Short = 0, Optional ByRef DataSet As Short = 0) As Short
        If DataSet > MaxSets Then
            ' DataStream is passed through by reference in both branches, but DataSet is passed by
            ' reference only when it stays local.
            GetValidStreamSetSize = ContdArray.GetValidStreamSetSize(DataStream, GetSetInContdArray(DataSet))
        Else
            GetValidStreamSetSize = MyBase.GetValidStreamSetSize(DataStream, DataSet)
        End If
    End Function

    Public Overrides Sub EnabledDataset(ByRef iSet As Short, vData As Boolean)
        If iSet > MaxSets Then
            ' As in ClearSet, the continuation receives a computed set number, so the caller's
            ' iSet is never written back from this branch.
            ContdArray.EnabledDataset(GetSetInContdArray(iSet), vData)
        Else
            MyBase.EnabledDataset(iSet, vData)
        End If
    End Sub

    Public Overrides Sub Insert2(Dat As Object, Index As Short, DataSet As Short, Optional ChangeMovedSource As Boolean = False, Optional InitVal As Object = "")
        If DataSet > MaxSets Then
            ' ChangeMovedSource and InitVal are passed unchanged to whichever array holds the set.
            ContdArray.Insert2(Dat, Index, GetSetInContdArray(DataSet), ChangeMovedSource, InitVal)
        Else
            MyBase.Insert2(Dat, Index, DataSet, ChangeMovedSource, InitVal)
        End If
    End Sub

    Public Overrides Sub Remove2(Optional Index As Short = 0, Optional nDataSet As Short = 0, Optional lastEnabled As Boolean = True, Optional ChangeMovedSource As Boolean = False)
        If nDataSet > MaxSets Then
            ContdArray.Remove2(Index, GetSetInContdArray(nDataSet), lastEnabled, ChangeMovedSource)
        Else
            MyBase.Remove2(Index, nDataSet, lastEnabled, ChangeMovedSource)
        End If
    End Sub

    Public Overrides Sub ShiftSetsLeft(setNum As Short, Stream As Short)
        If setNum > MaxSets Then
            ContdArray.ShiftSetsLeft(GetSetInContdArray(setNum), Stream)
        Else
            ' For setNum below MaxSets only the base is shifted, and the continuation is left as
            ' it is.
            MyBase.ShiftSetsLeft(setNum, Stream)
            ' When the shifted set is the last local one, slot MaxSets is refilled from
            ' continuation set 1, element by element for SizePerSet elements, and then the
            ' continuation is shifted at its set 1, the value GetSetInContdArray(MaxSets) gives by
            ' its floor.
            If setNum = MaxSets Then
                For I As Short = 1 To SizePerSet
                    ' These writes go through this class's overrides, but setNum equals MaxSets,
                    ' so they land in the base array; only source and pure SI text are carried
                    ' over, with source set first.
                    Source2(I, setNum) = ContdArray.Source2(I, 1)
                    szValues2PureSI(I, setNum) = ContdArray.szValues2PureSI(I, 1)
                Next
                ContdArray.ShiftSetsLeft(GetSetInContdArray(setNum), Stream)
            End If
        End If
    End Sub

    Protected Overrides Sub UpgradeArray()
        Dim nNeedSets As Object
        ' Sets needed under the old set size, rounded up: 40000 non-empty values with
        ' mOldSizePerSet 4 need 10000 sets.
        nNeedSets = Math.Ceiling(GetNonEmptySize() / mOldSizePerSet)
        ' With SizePerSet 4, MaxSets is 8191, so 10000 sets pass the limit and UpgradeSplitArray
        ' handles the upgrade if IsSplitArray is true for mApp and Name; otherwise the base
        ' upgrade runs.
        If (nNeedSets > MaxSets AndAlso IsSplitArray(mApp, Name)) Then
            UpgradeSplitArray(mApp, Name, CShort(mOldSizePerSet), nNeedSets)
        Else
            MyBase.UpgradeArray()
        End If

    End Sub

#End Region
End Class
