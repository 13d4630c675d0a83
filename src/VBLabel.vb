' Binds a display control to one named variable and writes its value into the control as text.
' SetUp or Assign record the variable, array element and display options, then call Refresh.
' SetData turns the bound scalar mDat into text according to its Category: a language list entry,
' a unit-trimmed number, a fixed-decimal number, a vocabulary word or raw text. LoadLanguage
' repeats only the language-dependent cases, and SetValue writes edited text back into mDat.
' UnloadControl detaches the label from its scalar and drops every reference it holds.
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
<ProgId("ATVDataServer.VBLabel"), Guid("CA0E9479-F069-4F0C-8E94-AB680786DA3D"), ClassInterface(ClassInterfaceType.AutoDual)>
Partial Public Class VBLabel
    ''' <summary>
    ''' Every field is stored before Refresh runs, so Refresh sees the new binding; pApp must be an
    ''' ATVApp or the cast throws.
    ''' </summary>
    Sub SetUp(ByVal pApp As Object, ByVal Control As Object, ByVal VarName As String, ByVal Uom As String, Optional ByVal Element As Short = 0, Optional ByVal IsResult As Boolean = True, Optional ByVal DecimalPts As String = "")
        mApp = CType(pApp, ATVApp)
        mControl = Control
        mBrowser = mApp.ATVBrowser
        m_Variable = VarName

        m_UOM = Uom
        m_ElementInArray = Element
        m_IsResult = IsResult
        m_Decimal = DecimalPts
        Refresh()
    End Sub
    Public Sub Assign(ByVal VName As String, Optional ByVal Element As Integer = 0)

        ' An empty name is ignored, and the previous binding and text remain in place.
        If Len(VName) = 0 Then Exit Sub


        m_Variable = VName
        m_ElementInArray = Element
        Refresh()

    End Sub
    ''' <summary>
    ''' Only categories 1 and 5 depend on language, so text for every other category is left
    ''' untouched.
    ''' </summary>
    Public Sub LoadLanguage()
        Dim lst As ATVList, LangIndex As Integer
        If mDat Is Nothing Then Exit Sub
        Select Case mDat.Category
            Case 1
                If IsNum(mDat.szValue) Then
                    lst = CType(mService.GetList(mDat.VType, mApp.Language, True), ATVList)
                    If lst Is Nothing Then Exit Sub
                    LangIndex = lst.GetListIndex(mDat.szValue)
                    ' -30000 is the not-found result of GetListIndex; in that case the scalar's
                    ' own Text is shown instead.
                    If LangIndex <> -30000 Then
                        mControl.Text = lst.Item(LangIndex).Item
                    Else
                        mControl.Text = mDat.Text
                    End If
                Else
                    mControl.Text = ""
                End If
            Case 5
                mControl.Text = mService.GetVocab(mApp.Name, mDat.szValue, mApp.Language)
            Case Else

        End Select
        lst = Nothing
    End Sub
    Public Sub SetData()
        Dim lst As ATVList, LangIndex As Integer, UOMCls As ATVUOMCls, TempStr As String
        ' With no scalar bound, the control is blanked rather than left showing an old value.
        If mDat Is Nothing Then
            mControl.Text = ""
            Exit Sub
        End If
        Select Case mDat.Category
            Case 1
                If IsNum(mDat.szValue) Then
                    lst = CType(mService.GetList(mDat.VType, mApp.Language, True), ATVList)
                    ' When the service has no list, the method exits and keeps the current text.
                    If lst Is Nothing Then Exit Sub

                    LangIndex = lst.GetListIndex(mDat.szValue)
                    If LangIndex <> -30000 Then
                        mControl.Text = lst.Item(LangIndex).Item
                    Else
                        mControl.Text = mDat.Text
                    End If
                Else

                    mControl.Text = ""
                End If
            Case 0
                If IsNum(mDat.szValue) Then
                    ' A numeric m_Decimal overrides the unit table's trimming, giving a fixed
                    ' number of decimals.
                    If IsNum(m_Decimal) Then
                        TempStr = TrimDecimal(CDouble(mDat.szValue), m_Decimal)
                    Else
                        UOMCls = CType(mService.GetUom(mDat.VType), ATVUOMCls)
                        ' Trimming uses the unit table for the scalar's VType, indexed by the
                        ' scalar's current unit.
                        TempStr = UOMCls.Trim_Renamed(CDouble(mDat.szValue), UOMCls.GetUOMIndex(mDat.Uom), False)
                    End If
                    mControl.Text = TempStr
                Else
                    mControl.Text = ""
                End If


                ' Keeps the buddy unit control showing the same unit as the value.
                If mUomControl IsNot Nothing Then mUomControl.unit = mDat.Uom
            Case 2
                If IsNum(mDat.szValue) Then
                    If IsNum(m_Decimal) Then
                        TempStr = TrimDecimal(CDouble(mDat.szValue), m_Decimal)
                    Else
                        ' Category 2 falls back to 2 decimals when no decimal setting is given.
                        TempStr = TrimDecimal(CDouble(mDat.szValue), 2)
                    End If
                    mControl.Text = TempStr
                Else
                    mControl.Text = ""
                End If
            Case 5
                mControl.Text = mService.GetVocab(mApp.Name, mDat.szValue, mApp.Language)
            Case Else
                ' Any other category shows the stored text with trailing spaces removed.
                mControl.Text = RTrim(mDat.szValue)
        End Select
        lst = Nothing
        UOMCls = Nothing
    End Sub

#Disable Warning CA1822 ' Mark members as static
    Public Function GetDatObj() As Object
#Enable Warning CA1822 ' Mark members as static
        Return mDat
    End Function

    Public Function GetDatUnit() As String
        If mDat IsNot Nothing Then
            ' Without a scalar the function returns Nothing.
            GetDatUnit = mDat.Uom
        End If
    End Function

#Disable Warning CA1822 ' Mark members as static
    Public Function GetDatValue() As String
#Enable Warning CA1822 ' Mark members as static
        If mDat IsNot Nothing Then
            GetDatValue = mDat.szValue
        End If
    End Function

    Public Sub SetParent(ByVal MyParent As Object)
        mParent = MyParent
    End Sub

    Public Sub UnloadControl()
        ' The label unregisters from its scalar first, because mDat is cleared further down.
        If mDat IsNot Nothing Then mDat.RemoveControl(Me)
        mBrowser = Nothing
        mService = Nothing
        mApp = Nothing
        mDat = Nothing
        mUomControl = Nothing
        mControl = Nothing
        mParent = Nothing
        mContainer = Nothing
    End Sub
    Public Sub ShowDescription()
        If mApp Is Nothing Then
            Exit Sub
        End If
        If mBrowser IsNot Nothing Then
            mBrowser.ShowDescription(m_Variable, m_IsResult)
        End If
        ' Marks this label and its container as the active control on the service.
        mApp.ATVService.ActiveControl = mContainer
        mApp.ATVService.ActiveContainedControl = Me
    End Sub

    Public Sub SetContainer(ByVal MyContainer As Object)
        mContainer = MyContainer
    End Sub

    ''' <summary>
    ''' Category 1 values are never written; categories 0 and 2 accept only numbers and store "" for
    ''' anything else.
    ''' </summary>
    Public Sub SetValue(ByVal newValue As String)
        If mDat Is Nothing Then Exit Sub
        Select Case mDat.Category
            Case 1

            Case 0, 2
                If IsNum(newValue) Then
                    mDat.szValue = newValue

                Else
                    mDat.szValue = ""
                End If
            Case Else
                mDat.szValue = RTrim(newValue)
        End Select
    End Sub

#Disable Warning CA1822 ' Mark members as static
    Public Function GetInfo(ByVal nGetInfoID As Integer) As String
#Enable Warning CA1822 ' Mark members as static

        Select Case nGetInfoID
            ' Only ID 1 is answered, with the service's drag-and-drop string for this scalar and
            ' element; every other ID gives "".
            Case 1
                Return mService.GetDragDropString(mDat, m_ElementInArray, m_IsResult)
            Case Else
                Return ""
        End Select

    End Function

    Public Sub SetInfo(ByVal nSetInfoID As Integer, ByVal sInfo As String)
        Select Case nSetInfoID
            Case 1
                ' ID 1 opens the edit menu when a main form exists, and ID 2 connects Excel cells
                ' with no argument.
                If mApp.MainForm IsNot Nothing Then mApp.MainForm.DisplayPEditMenu()
            Case 2
                mApp.ConnectExcelCells(Nothing)
        End Select
    End Sub

    Public Function CopyForCxs(ByRef copyText As String) As Object
        ' copyText is filled before the mApp check, so the caller receives the value even when the
        ' result is Nothing; mDat must be set.
        copyText = mDat.szValue
        If mApp Is Nothing Then Return Nothing

        Dim TempString As String

        ' Names of zero or one character return Nothing. Otherwise, app "Tasc", variable "Temp"
        ' and element 3 give "!Tasc!Result!Temp! 3", because Str puts a leading space before
        ' positive numbers.
        If Len(m_Variable) > 1 Then
            If m_ElementInArray > 0 Then
                TempString = "!" & mApp.Name & "!Result!" & m_Variable & "!" & Str(m_ElementInArray)
            Else
                TempString = "!" & mApp.Name & "!Result!" & m_Variable
            End If
            CopyForCxs = New Object() {TempString}


        End If
    End Function


    ''' <summary>
    ''' Finds the first BUom control on the parent whose display name equals m_UOM, calling
    ''' GetDisplayName late-bound, and keeps it as the buddy unit control.
    ''' </summary>
    Private Sub GetUOMControl()
        If mParent Is Nothing Then Exit Sub
        Dim TempStr As String
        Dim cntrl As Control
        Dim objTemp As Object

        For Each cntrl In mParent.Controls

            TempStr = TypeName(cntrl)
            If TempStr = "BUom" Then
                objTemp = cntrl
                If Me.m_UOM = objTemp.GetDisplayName() Then
                    mUomControl = cntrl
                    Exit For
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sets the defaults that SetUp later overrides: no references, empty unit, result variable,
    ''' element 0.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mBrowser = Nothing
        mUomControl = Nothing

        mDat = Nothing
        mApp = Nothing
        mControl = Nothing
        mService = Nothing
        mParent = Nothing
        m_UOM = ""
        m_IsResult = True
        m_ElementInArray = 0
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        mParent = Nothing

        mApp = Nothing
        mDat = Nothing

        mUomControl = Nothing

        mControl = Nothing
        mService = Nothing
    End Sub

#Disable Warning CA1822 ' Mark members as static
    Public Sub ChangeColor(Optional ByVal Status As Short = 1)
#Enable Warning CA1822 ' Mark members as static

    End Sub

    Friend WriteOnly Property Uom() As String
        Set(ByVal Value As String)
            ' The buddy control is updated only when the unit actually changes.
            If Value = m_UOM Then


            Else
                m_UOM = Value
                If mUomControl IsNot Nothing Then mUomControl.unit = m_UOM
            End If

        End Set
    End Property

    ''' <summary>
    ''' Element 0 means no array element; CopyForCxs adds the element only when it is above 0.
    ''' </summary>
    Private m_ElementInArray As Integer
    Private m_IsResult As Boolean
    Private m_UOM As String
    Private m_Variable As String

    Private m_Decimal As String
    Private mService As ATVService
    Private mApp As ATVApp
    Private mDat As ATVScalar
    Private mUomControl As Object
    Private mControl As Object
    Private mListUomIndex As Integer
    Private mParent As Object
    ''' <summary>
    ''' Set by SetContainer and reported to the service as the active control by ShowDescription.
    ''' </summary>
    Private mContainer As Object
    Private mBrowser As Object
End Class
