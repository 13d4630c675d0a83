' Wraps one named value of an application data model and tracks whether it is complete, keeping
' bound UI controls and the app's tree node up to date. The Required, Enabled and Status setters
' go through GetFieldStatus or CheckStatus, which recolour the CControls set via ChangeColor and
' pass NodeIndex to the app's StatusNotify. AddControl and RemoveControl create and drop that set
' lazily. On save, persistence wraps the inner value's XML in an object element named by VName,
' and on load it hands the first child element back to the value. App must be set before status
' checks can run.
Option Strict Off
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ATVInterfacesVB

<ProgId("ATVDataServer.ATVObject"), ComDefaultInterface(GetType(IATVObjectVB)), Guid("445F50DB-D3FB-482F-B795-86BC5846BB47"), ClassInterface(ClassInterfaceType.None)> _
Public Class ATVObject
    Implements ATVINTERFACESLib.ATVPersistence
    Implements IATVObjectVB

    Private mVType As String
    Private mVName As String
    Private mRequired As Boolean
    Private m_clsID As String
    Private mEnabled As Boolean
    ''' <summary>
    ''' The wrapped value; completeness and persistence are both delegated to it, and Nothing means
    ''' the wrapper is empty.
    ''' </summary>
    Private mInp As ATVINTERFACESLib.ATVObject 'dependency
    ''' <summary>
    ''' Completeness code: 1 is complete and 0 is incomplete, as computed by GetFieldStatus; the
    ''' constructor starts it at 1.
    ''' </summary>
    Private mStatus As Short
    Private mText As String
    Private mApp As ATVApp
    Private mControl As CControls
    Private mHelpID As Short
    Private mNodeIndex As Short
    Private mExcelCells As clsExcelCells
    ''' <summary>
    ''' Backing store for Param, zero-based while Param is one-based; the constructor sizes it to
    ''' one slot.
    ''' </summary>
    Private mParam() As Integer
    Private mSource As ATVInterfacesVB.ATVDataSource
    Private mConvert As Boolean
    Private m_InitialValue As String 'can be used during drag and drop
    Private m_Type As String 'VB4+

    Public ReadOnly Property Parent() As Object Implements IATVObjectVB.Parent
        Get
            Parent = mApp
        End Get
    End Property

    Public ReadOnly Property IsComplete() As Boolean Implements IATVObjectVB.IsComplete
        Get
            ' Reading IsComplete can therefore load the form as a side effect before the status is
            ' computed.
            mApp.LoadMDIForm() 'make sure form loaded
            IsComplete = (GetFieldStatus() = 1)
        End Get
    End Property

    Public Property Param(Optional ByVal Index As Short = 1) As Integer Implements IATVObjectVB.Param
        Get
            ' Index is one-based, so Param(1) maps to mParam(0), the same slot GvalUom returns;
            ' any index past the end reads as 0 instead of failing.
            Index = Index - 1
            If UBound(mParam) < Index Then Return 0 Else Return mParam(Index)

        End Get
        Set(ByVal Value As Integer)
            Index = Index - 1
            ' Writes grow the array with ReDim Preserve, keeping earlier values; setting
            ' Param(3)=5 on a one-slot array resizes it to mParam(2) and stores 5 there, and
            ' Param(2) then reads 0.
            If UBound(mParam) < Index Then ReDim Preserve mParam(Index)
            mParam(Index) = Value
        End Set
    End Property

    Public Property HelpID() As Short Implements IATVObjectVB.HelpID
        Get
            HelpID = mHelpID
        End Get
        Set(ByVal Value As Short)
            mHelpID = Value
        End Set
    End Property

    Public Property NodeIndex() As Short Implements IATVObjectVB.NodeIndex
        Get
            NodeIndex = mNodeIndex
        End Get
        Set(ByVal Value As Short)
            mNodeIndex = Value
        End Set
    End Property

    Public Property Status() As Short Implements IATVObjectVB.Status
        Get
            Status = mStatus
        End Get
        Set(ByVal Value As Short)
            ' Only a real change notifies: controls get StatusNotify(-1) and are recoloured with
            ' the new code, then the app is told if a tree node is assigned (NodeIndex above 0);
            ' unlike CheckStatus this ignores DoCheck.
            If Value <> mStatus Then
                mStatus = Value
                If Not (mControl Is Nothing) Then
                    mControl.StatusNotify((-1))
                    mControl.ChangeColor(mStatus)
                End If
                If mNodeIndex > 0 Then mApp.StatusNotify((mNodeIndex))
            End If
        End Set
    End Property

    Public Property Value() As ATVINTERFACESLib.ATVObject Implements IATVObjectVB.Value
        Get
            Value = mInp
        End Get
        Set(ByVal Value As ATVINTERFACESLib.ATVObject)
            mInp = Value
        End Set
    End Property

    Public ReadOnly Property GvalUom() As Integer Implements IATVObjectVB.GvalUom
        Get
            ' Same slot as Param(1); it cannot go out of range because the constructor gives
            ' mParam at least one slot.
            GvalUom = mParam(0)
        End Get
    End Property

    Public Property Control() As Object Implements IATVObjectVB.Control
        Get
            Control = mControl
        End Get
        Set(ByVal Value As Object)
            ' The assigned value is discarded; controls are attached only through AddControl.
            MsgBox("Internal error: ATVScalar Control Property shouldn't be used", MsgBoxStyle.Critical, "Aspen EDR")
        End Set
    End Property

    Public Property App() As IATVApp Implements IATVObjectVB.App
        Get
            App = mApp
        End Get
        Set(ByVal Value As IATVApp)
            mApp = Value
        End Set
    End Property

    Public Property VType() As String Implements IATVObjectVB.VType
        Get
            VType = mVType
        End Get
        Set(ByVal Value As String)
            mVType = Value
        End Set
    End Property

    Public Property Required() As Boolean Implements IATVObjectVB.Required
        Get
            Required = mRequired
        End Get
        Set(ByVal Value As Boolean)
            ' On a real change with an app attached, controls are first painted with status 1,
            ' then CheckStatus recomputes and repaints only if the stored status differs or the
            ' source is fromInside.
            If mRequired <> Value Then
                mRequired = Value
                If Value = True Then
                    Dim i As Short
                    i = GetFieldStatus()
                End If
                ' With no app yet, as during ATVObjects.Add which sets Required before App, no
                ' colouring or check happens.
                If Not (mApp Is Nothing) Then
                    If Not (mControl Is Nothing) Then mControl.ChangeColor((1))
                    CheckStatus()
                End If
            End If
        End Set
    End Property

    Public Property VName() As String Implements IATVObjectVB.VName
        Get
            VName = mVName
        End Get
        Set(ByVal Value As String)
            mVName = Value
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements IATVObjectVB.Name
        Get
            Name = VName
        End Get
    End Property

    Public Property Enabled() As Boolean Implements IATVObjectVB.Enabled
        Get
            Enabled = mEnabled
        End Get
        Set(ByVal Value As Boolean)
            If mEnabled <> Value Then
                mEnabled = Value
                If Not (mControl Is Nothing) Then
                    mControl.EnableControl(Value, "", 0)
                End If
                ' Disabling makes the value count as complete, so the status is re-evaluated; any
                ' exception from the check, such as one from having no app attached, is ignored.
                Try
                    CheckStatus()
                Catch
                End Try
            End If
        End Set
    End Property

    Public Property Source() As ATVInterfacesVB.ATVDataSource Implements IATVObjectVB.Source
        Get
            Source = mSource
        End Get
        Set(ByVal Value As ATVInterfacesVB.ATVDataSource)
            ' A change of source leaves Status as it is and only repaints attached controls with
            ' the current status code.
            If mSource <> Value Then
                mSource = Value
                If Not (mControl Is Nothing) Then
                    mControl.ChangeColor(mStatus)
                End If
            End If
        End Set
    End Property

    Public Property ObjectType() As String Implements IATVObjectVB.ObjectType
        Get
            ObjectType = m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property

    Public Property ClassID() As String Implements IATVObjectVB.ClassID
        Get
            ClassID = m_clsID
        End Get
        Set(ByVal Value As String)
            m_clsID = Value
        End Set
    End Property

    Public Sub Clear() Implements IATVObjectVB.Clear
        ' Status is left untouched; the app is marked dirty through the control set only when an
        ' app is attached, its DoCheck flag is on and at least one control exists.
        mText = ""
        mInp = Nothing
        If mApp Is Nothing Then Exit Sub
        If mApp.DoCheck Then
            If Not (mControl Is Nothing) Then mControl.SetAppDirty(mApp)
        End If
    End Sub

    ''' <summary>
    ''' A value that is not required, or is disabled, always counts as complete (1). Only a
    ''' required, enabled value asks mInp, and counts as incomplete (0) while it has none.
    ''' UpdateStatus stores the result without telling controls or the tree.
    ''' </summary>
    Public Function GetFieldStatus(Optional ByVal UpdateStatus As Boolean = False) As Short Implements IATVObjectVB.GetFieldStatus
        'IS COMPLETE?
        If mRequired Then
            If mEnabled Then
                ' AndAlso short-circuits, so a missing value reads as incomplete without calling
                ' IsComplete on it.
                If mInp IsNot Nothing AndAlso mInp.IsComplete Then
                    GetFieldStatus = 1
                Else
                    GetFieldStatus = 0
                End If
            Else
                GetFieldStatus = 1
            End If
        Else
            GetFieldStatus = 1
        End If
        If UpdateStatus Then
            mStatus = GetFieldStatus
        End If
    End Function

    Private Sub CheckStatus()
        Dim s As Integer
        ' Nothing happens while the app's DoCheck is off, so status and colours can lag until a
        ' later check; mApp must be set because it is dereferenced here.
        If mApp.DoCheck = False Then Exit Sub
        s = GetFieldStatus()
        ' A changed result is stored, painted and reported to the tree node; an unchanged one is
        ' still repainted when the source is fromInside, which replaces the colour 1 painted by
        ' the Required setter in that case.
        If mStatus <> s Then
            mStatus = s
            If Not (mControl Is Nothing) Then mControl.ChangeColor((s))
            If mNodeIndex > 0 Then mApp.StatusNotify((mNodeIndex))
        ElseIf (mSource = ATVInterfacesVB.ATVDataSource.ATVDataSource_fromInside) Then
            If Not (mControl Is Nothing) Then mControl.ChangeColor((s))
        End If
    End Sub

    Public Sub AddControl(ByVal MyControl As Object) Implements IATVObjectVB.AddControl
        ' The control set is created on first use, so mControl being Nothing means no controls are
        ' attached, and every notifier here tests for that.
        If mControl Is Nothing Then
            mControl = New CControls
        End If
        mControl.Add(MyControl)
    End Sub
    
    Public Sub RemoveControl(ByVal MyControl As Object) Implements IATVObjectVB.RemoveControl
        If Not mControl Is Nothing Then
            mControl.Remove((MyControl))
            ' Dropping the empty set restores that Nothing state so later updates skip the
            ' controls.
            If mControl.Count = 0 Then
                mControl = Nothing
            End If
        End If
    End Sub

    Public Function IsEmpty() As Boolean Implements IATVObjectVB.IsEmpty
        ' Only the wrapped value is tested, so Clear makes this true.
        If mInp Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub LoadFromXMLString(ByVal XMLString As String) Implements ATVINTERFACESLib.IATVPersistence.LoadFromXMLString
        Dim e As XElement
        Dim ao As ATVINTERFACESLib.ATVPersistence

        ' An empty or null string leaves the value unchanged; malformed XML makes XElement.Parse
        ' throw rather than return Nothing.
        If String.IsNullOrEmpty(XMLString) = True Then
            Exit Sub
        Else
            e = XElement.Parse(XMLString)
            If e Is Nothing Then Exit Sub
        End If

        ' Expects the wrapper written by SaveToXMLString, e.g. <object name="X"><child/></object>,
        ' and passes only the first child's XML to the value; a missing value or an element with
        ' no child loads nothing.
        ao = mInp
        If ao IsNot Nothing Then
            If e.FirstNode IsNot Nothing Then
                ao.LoadFromXMLString(e.FirstNode.ToString)
                ' For the TubeLayout value under one app name, a completed load marks the engine's
                ' tube layout as past its first run, which lets SaveToXMLString write it again,
                ' and sets its root group from the value's DBS2Exchanger property; failure to get
                ' that property is ignored.
                If mVName = "TubeLayout" And mApp.Name = "Tasc" Then
                    Dim TubeLayout As ATVInterfacesVB.IEDRTubeLayout = mApp.Engine.TubeLayout
                    If TubeLayout IsNot Nothing Then
                        TubeLayout.FirstRun = False
                        Try
                            TubeLayout.RootGroup = mInp.GetProperty("DBS2Exchanger")
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        End If
    End Sub

    Public Function SaveToXMLString() As String Implements ATVINTERFACESLib.IATVPersistence.SaveToXMLString
        Dim s As String
        Dim ao As ATVINTERFACESLib.ATVPersistence

        ' While the engine's tube layout is still on its first run, the TubeLayout value is left
        ' out of the saved XML.
        If mVName = "TubeLayout" AndAlso mApp IsNot Nothing AndAlso mApp.Name = "Tasc" Then
            Dim TubeLayout As ATVInterfacesVB.IEDRTubeLayout = mApp.Engine.TubeLayout
            If TubeLayout IsNot Nothing AndAlso TubeLayout.FirstRun = True Then
                Return ""
            End If
        End If
        ' Plots whose Default property is true are omitted, and recap values are always omitted.
        If mVType = "ATVPlotObject.ATVPlot" Then
            Dim defPlot As ATVINTERFACESLib.ATVObject = mInp
            If CBool(defPlot.GetProperty("Default")) = True Then Return ""
        End If

        If mVType = "ATVRecapProfile.ATVRecap" Then
            Return ""
        End If

        ' For VName X and a value saving <a/>, the result is <object name="X"><a/></object>; with
        ' no value the function ends without a return and yields Nothing, which the collection's
        ' string concatenation treats as empty.
        s = "<object name=" & Chr(34) & mVName & Chr(34) & ">"
        If Not (mInp Is Nothing) Then
            ao = mInp
            s = (s & ao.SaveToXMLString)
            s = s & "</object>"
            Return s
        End If
    End Function

    Private Sub Class_Initialize_Renamed()
        ' Defaults: enabled, complete status 1, source fromInside, conversion on, and a one-slot
        ' mParam so Param(1) and GvalUom read 0.
        mControl = Nothing
        mEnabled = True
        mStatus = 1
        mApp = Nothing
        mText = ""
        mNodeIndex = 0
        mExcelCells = New clsExcelCells
        ReDim mParam(0)
        mSource = ATVInterfacesVB.ATVDataSource.ATVDataSource_fromInside
        mConvert = True
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub


    Private Sub Class_Terminate_Renamed()
        ' Runs from Finalize and only drops references; it neither clears controls nor notifies
        ' the app.
        mControl = Nothing
        mApp = Nothing
        mExcelCells = Nothing
        mInp = Nothing
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
End Class
