' Collects run messages from an engine across a remoting boundary and passes them on to the
' application and the service. Engine calls arrive through the IEDRMonitor members and are
' forwarded to WinMon or ATVWinMsg. ATVWinMsg builds a semicolon-separated message line, and
' WinMsg and ATVWinMsg push their lines to the front of MessageArray. WinMon instead raises the
' app's run-message event and the service's send-message event. App, ATVService and MessageArray
' must be assigned before messages arrive, because the handlers dereference them without checks.
Imports System.Runtime.Remoting.Messaging
Imports ATVInterfacesVB
Imports ATVInterfaces
Friend Class TascMonitor
    Inherits MarshalByRefObject
    Implements ATVInterfacesVB.IEDRMonitor
    Private objArray As ATVArray
    Private mService As ATVService
    Public mTeamsRunMode As Integer
    Private mApp As ATVApp

    Public Event NewMsg(ByVal Msg As String)

    Public Property ATVService() As Object Implements IMonitor.ATVService
        Get
            Return mService
        End Get

        Set(ByVal Value As Object)
            ' The value is cast to ATVService, so an object of any other type throws here.
            mService = CType(Value, ATVService)
        End Set
    End Property
    Private ReadOnly Property Mode() As Integer Implements ATVInterfacesVB.IEDRMonitor.Mode
        Get
            ' Read through App rather than mService, so App must be set before the engine queries
            ' the mode.
            Return CInt(App.ATVService.StartUpMode)
        End Get
    End Property

    Public Property TeamsRunMode() As Integer
        Get
            Return mTeamsRunMode
        End Get
        Set(ByVal Value As Integer)
            mTeamsRunMode = Value
        End Set
    End Property

    Private ReadOnly Property ParallelRunMode() As Integer Implements ATVInterfacesVB.IEDRMonitor.ParallelRunMode
        Get
            Return CInt(App.ATVService.ParallelRunMode)
        End Get
    End Property
    Public Property MessageArray() As ATVArray
        Get
            Return objArray
        End Get
        Set(ByVal Value As ATVArray)
            objArray = Value
        End Set
    End Property
    Public Property App() As ATVApp
        Set(ByVal Value As ATVApp)
            mApp = Value
        End Set
        Get
            Return mApp
        End Get
    End Property
    ''' <summary>
    ''' Inserting at index 0 keeps the newest message first; objArray must be assigned through
    ''' MessageArray beforehand.
    ''' </summary>
    Public Sub WinMsg(ByRef code As Integer, ByRef Msg As String)
        If mApp IsNot Nothing Then
            mApp.RaiseNewRunMessage(Msg)
        End If
        objArray.Insert(Msg, 0)
    End Sub
    Public Sub WinMon(ByRef code As String, ByRef Msg As String)
        If mApp IsNot Nothing Then
            mApp.RaiseNewRunMessage(Msg)
        End If
        ' ATVService returns Object, so this call is late-bound and needs the service to have been
        ' set.
        Me.ATVService.RaiseSendMsgEvent(Msg)
    End Sub

    Public Sub WinPrint(ByRef Msg As String)



    End Sub
    Public Sub WinRun(ByRef Msg As String)

    End Sub
    Private Sub ShowMessage(ByRef Msg As String)

    End Sub
    Private Sub IEDRMonitor_ATVWinMsg(ByVal msgCode As Integer, ByVal Severity As Integer, ByVal Values As String) Implements ATVInterfacesVB.IEDRMonitor.ATVWinMsg
        ' The ByVal values are handed to ByRef parameters, so nothing written by ATVWinMsg reaches
        ' the engine.
        ATVWinMsg(msgCode, Severity, Values)
    End Sub

    Private Sub IEDRMonitor_WinMon(ByVal code As String, ByVal Msg As String) Implements ATVInterfacesVB.IEDRMonitor.WinMon
        WinMon(code, Msg)
    End Sub

#Disable Warning IDE0060 ' Remove unused parameter
    Private Sub IEDRMonitor_WinMsg(ByVal msgCode As Integer, ByVal Msg As String) Implements ATVInterfacesVB.IEDRMonitor.WinMsg
#Enable Warning IDE0060 ' Remove unused parameter

    End Sub
    Private Sub Class_Terminate_Renamed()
        objArray = Nothing
        mService = Nothing
        mApp = Nothing
    End Sub
    Private Sub ATVWinMsg(ByRef msgCode As Integer, ByRef Severity As Integer, ByRef Values As String)
        ' The message text is looked up by application name, severity and language, so both
        ' mService and mApp must be set.
        Dim Msg As String = mService.GetMessage(mApp.Name, CStr(Severity), mService.Language)

        Select Case mApp.Name
            Case "Tasc", "Aple", "Fire", "PlateFin", "CoilWound"
                ' For the listed applications the code is shifted by 1000, e.g. msgCode 5 with
                ' Values "x" gives Msg & ";1005;0;x".
                Msg = Msg & ";" & Format(msgCode + 1000, "") & ";0;" & Values
            Case Else
                Msg = Msg & ";" & Format(msgCode, "") & ";0;" & Values
        End Select

        objArray.Insert(Msg, 0)
    End Sub
End Class
