Imports System.Threading
Imports ATVDataServer
Imports ATVInterfacesVB

' Checking a case's input hands it to the engine, and the case's status follows.
Public Class CheckDataTests

    ''' <summary>
    ''' The six inputs that make a new Tasc case complete once all are set; the first of them is the
    ''' input the engine names as missing while the case is still empty.
    ''' </summary>
    Private Shared ReadOnly RequiredInputs As String() = {"TempInHS", "TempInCS", "PresOperInHS", "PresOperInCS", "FlRaHS", "FlRaCS"}

    ''' <summary>
    ''' With start-up mode 1, an empty case has status 0 and the engine's error text names the first
    ''' missing input. Setting all six required inputs to "10" moves the status to 1 and empties the
    ''' error text, with no CheckData call in between. So the status follows each edit of the
    ''' inputs.
    ''' </summary>
    <Fact>
    Public Sub CheckDataHandsInputsToEngineAndStatusFollows()
        Dim service As New ATVService()
        service.StartUpMode = 1
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        ' GetErrorMsg fills both strings by reference, and the second call overwrites the first
        ' call's text. The final empty-string check therefore reads the message given after the
        ' inputs were set.
        Dim description As String = Nothing, source As String = Nothing

        Assert.Equal(0, app.Status)
        app.Engine.GetErrorMsg(description, source)
        Assert.StartsWith("Input missing: TempInHS", description)

        For Each name As String In RequiredInputs
            app.Scalars(name).szValue = "10"
        Next
        Assert.Equal(1, app.Status)
        Assert.True(app.IsComplete)
        app.Engine.GetErrorMsg(description, source)
        Assert.Equal("", description)
        service.CleanUp()
    End Sub

    ''' <summary>
    ''' IsEmpty holds while the named fields have no value, and IsSet holds only once both named
    ''' fields have values. CCheck(1, a, b) raises b's status from 0 to 1 only when a has a value.
    ''' With TempInHS empty, TempInCS stays at 0; after TempInHS is "150", the same call sets it to
    ''' 1.
    ''' </summary>
    <Fact>
    Public Sub CCheckIsSetAndIsEmptyFollowTheRequiredFields()
        Dim service As New ATVService()
        Dim app As ATVApp = CType(service.LoadNewApp("Tasc"), ATVApp)

        Assert.True(app.IsEmpty("TempInHS", "TempOutHS"))
        app.CCheck(1, "TempInHS", "TempInCS")
        Assert.Equal(0, CType(app.Scalars("TempInCS"), ATVScalar).Status)

        app.Scalars("TempInHS").szValue = "150"
        Assert.False(app.IsEmpty("TempInHS"))
        Assert.False(app.IsSet("TempInHS", "TempInCS"))
        app.CCheck(1, "TempInHS", "TempInCS")
        Assert.Equal(1, CType(app.Scalars("TempInCS"), ATVScalar).Status)

        app.Scalars("TempInCS").szValue = "20"
        Assert.True(app.IsSet("TempInHS", "TempInCS"))
        service.CleanUp()
    End Sub

    ''' <summary>
    ''' AsyncCheckData and CheckData run back to back on one worker thread. If CheckData blocks for
    ''' good instead of waiting for the asynchronous check, the 20-second wait fails the test. The
    ''' two counted DataChecked events show that each call ran its own check.
    ''' </summary>
    <Fact>
    Public Sub AsyncCheckDataChecksOnItsFirstCallAndCheckDataWaitsForIt()
        Dim service As New ATVService()
        Dim app As IATVApp = service.LoadNewApp("Tasc")
        Dim checks As Integer = 0
        ' Interlocked keeps the count right if the event is raised on a thread other than the one
        ' reading it.
        AddHandler app.DataChecked, Sub() Interlocked.Increment(checks)

        Dim both As Task = Task.Run(Sub()
                                        app.AsyncCheckData()
                                        app.CheckData()
                                    End Sub)

        Assert.True(both.Wait(20000), "CheckData did not return while an asynchronous check ran")
        Assert.Equal(2, checks)
        service.CleanUp()
    End Sub

End Class
