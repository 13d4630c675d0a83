' Keeps a group of buddy controls on one shared unit for a single quantity type. The first Add
' fixes the type, loads that type's unit table from the service through RefillUOM and sets the
' unit control. A later buddy whose numeric value is in another unit makes ConvertPQ convert the
' whole group to that unit. SetUnit switches the group to the application's default unit set, and
' ConvertPQ rewrites each buddy's Text from its scalar. RefillUOM caches the unit table per type,
' and ReloadUOM forces a reload.
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.CompilerServices

<ProgId("ATVDataServer.VBUom"), Guid("1281E95D-9D73-4398-ABEE-07FE2E3126C5"), ClassInterface(ClassInterfaceType.AutoDual)>
Public Class VBUom
    Sub SetUnit()
        Dim objTemp As Object, pData As Object, i As Short
        If mControls.Count = 0 Then Exit Sub
        With mUOMTable
            ' UomSet is 1-based, so UomSet 2 reads DefaultUOM(1).
            i = .DefaultUOM(CShort(mApp.UomSet - 1))
            mUomControl.unit = .GetUom(i)

            ' Only the display text is re-trimmed for the new unit; the buddies' scalar values are
            ' not converted here.
            For Each objTemp In mControls
                pData = objTemp.Dat
                If pData Is Nothing Then Continue For
                If IsNum(pData.szValue) Then
                    objTemp.Text = .Trim_Renamed(CDouble(CStr(pData.szValue)), i, False)
                End If
            Next

        End With
    End Sub

    Public Sub Add(ByVal pApp As ATVApp, ByVal UomControl As Object, ByVal objBuddy As Object, ByVal ListUom As String, ByVal Dat As ATVScalar)
        ' A missing scalar is ignored and its buddy is not added.
        If Dat Is Nothing Then Exit Sub

        ' The buddy is added before the count check, so the first call sees Count = 1 and goes
        ' into the setup branch.
        mControls.Add(objBuddy)

        Dim TempStr As String
        TempStr = Dat.Uom

        If mControls.Count = 1 Then

            mUom = TempStr
            mType = Dat.VType

            ' SetUp must run first, because RefillUOM asks mService for the unit table.
            SetUp(pApp, UomControl)
            RefillUOM()

            If mUOMTable IsNot Nothing Then
                mListIndex = mUOMTable.GetUOMIndex(TempStr)
                mUomControl.unit = (TempStr)

            End If


        Else
            ' A numeric value in a different unit converts every buddy, including the new one
            ' already in the list, and that unit becomes the shared one.
            If IsNum(Dat.szValue) And (TempStr <> mUom) Then
                If mUOMTable IsNot Nothing Then

                    ConvertPQ(mUOMTable.GetUOMIndex(TempStr))
                    mListIndex = mUOMTable.GetUOMIndex(TempStr)
                    mUomControl.unit = TempStr
                    mUom = TempStr
                End If
            Else
                ' Otherwise the scalar is told the group's current unit through Uom0.
                Dat.Uom0 = mUom
            End If
        End If
    End Sub

    Public Sub Remove(ByVal Dat As ATVScalar)

    End Sub

    Public Sub Clear()
        ' Removes from the end and keeps the first buddy, the one that fixed the type.
        Do While mControls.Count > 1
            mControls.RemoveAt(mControls.Count - 1)
        Loop

    End Sub


    Public Sub ReloadUOM()
        RefillUOM(True)
    End Sub

    Public Function GetUomCount() As Integer
        ' Calling this also marks the container as the active control.
        If mApp IsNot Nothing Then mApp.ATVService.ActiveControl = mContainer

        ' An empty group reports 0 units without touching the unit table.
        If mControls.Count = 0 Then
            Return 0
        Else
            Return mUOMTable.Count
        End If

    End Function

    Public Function GetUomItem(ByVal indx As Integer) As String
        Return CStr(mUOMTable.Coef(1, indx))
    End Function

    Public Sub ConvertPQ(ByVal new_unit As Integer)

        ' A negative unit index is ignored, and so is an empty group.
        If new_unit < 0 Then Exit Sub
        If mControls.Count = 0 Then Exit Sub
        Dim objTemp As Object,
            pData As Object

        Dim TempStr As String

        Dim Converts As Boolean
        TempStr = mUOMTable.GetUomString(new_unit)

        For Each objTemp In mControls

            pData = objTemp.Dat
            ' The service-wide ConvertPQValue flag decides for each buddy, but BLabel buddies
            ' always convert.
            Converts = mService.ConvertPQValue

            If TypeName(objTemp) = "BLabel" Then
                Converts = True
            End If

            If pData Is Nothing Then
                Continue For
            Else

                If Converts Then

                    pData.ConvertUom(TempStr)

                End If
                ' Buddies that do not convert, or that hold non-numeric values, show the raw
                ' stored value.
                If IsNum(pData.szValue) And Converts Then
                    objTemp.Text = mUOMTable.Trim_Renamed(CDouble(CStr(pData.szValue)), CShort(new_unit), False)
                Else
                    objTemp.Text = pData.szValue
                End If
            End If

        Next

        pData = Nothing
        objTemp = Nothing
    End Sub
    Public Sub UnloadControl()

        mListIndex = 0
        mType = ""
        mPreType = ""
        ' Clear runs while mControls still exists; the list is then dropped.
        Me.Clear()
        mControls = Nothing
        mApp = Nothing
        mService = Nothing
        mUomControl = Nothing
        mUOMTable = Nothing
        mContainer = Nothing

    End Sub

    Public Sub SetContainer(ByVal MyContainer As Object)
        mContainer = MyContainer
    End Sub

    Public Function GetInfo(ByVal nGetInfoID As Integer) As String

    End Function

#Disable Warning CA1822 ' Mark members as static
    Public Sub SetInfo(ByVal nSetInfoID As Integer, ByVal sInfo As String)
#Enable Warning CA1822 ' Mark members as static

    End Sub

#Disable Warning CA1801 ' Review unused parameters
    Private Sub SetUp(ByVal vApp As ATVApp, ByVal UomControl As Object)
#Enable Warning CA1801 ' Review unused parameters
        mApp = vApp
        mUomControl = UomControl
        mService = CType(mApp.ATVService, ATVService)
    End Sub

    Private Sub RefillUOM(Optional ByVal ForceToRefill As Boolean = False)

        If mType = "" Then
            Exit Sub
        End If
        ' The table is reloaded only when the type has changed since the last load, or when
        ' forced.
        If ForceToRefill = False And mType = mPreType Then

            Exit Sub
        End If

        mUOMTable = CType(mService.GetUom(mType), ATVUOMCls)

        mPreType = mType

    End Sub

    Private Sub Class_Initialize_Renamed()
        mListIndex = 0
        mType = ""
        mPreType = ""
        mControls = New List(Of Object)
        mApp = Nothing
        mService = Nothing
        mUomControl = Nothing
        mUOMTable = Nothing

    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()

        mControls = Nothing
        mApp = Nothing
        mService = Nothing
        mUomControl = Nothing
        mUOMTable = Nothing
    End Sub

    ''' <summary>
    ''' mType is the group's quantity type; mPreType records the type of the cached table in
    ''' mUOMTable.
    ''' </summary>
    Private mType As String
    Private mListIndex As Short
    Private mControls As List(Of Object)

    Private mUomControl As Object
    Private mApp As ATVApp
    Private mService As ATVService
    Private mUOMTable As ATVUOMCls
    Private mPreType As String
    Private mContainer As Object    'handle to the form that this control is sitting on
    Private mUom As String
End Class
