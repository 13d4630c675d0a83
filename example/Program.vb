Imports ATVDataServer
Imports ATVInterfacesVB

' A short host: starts the data server, makes a case of the program named on the command line,
' sets the input values given as name=value, prints them in the case's unit set and in another
' one, checks and runs the case and prints the run's messages and results, and ends the server.
' With --save=<file> it saves the case to that file (.edr/.edt as XML, another extension as text)
' and opens it again in a new service, printing the values read back.
'   mono bin/XEQ/Example.exe Tasc TempInHS=300 TempOutHS=200 TempInCS=70 FlRaHS=20000 FlRaCS=30000 --save=case.edr
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Example.exe <program> [name=value ...] [--save=<file>]")
            Return 2
        End If

        Dim service As New ATVService()
        service.Language = 1
        service.MainForm = New HostMainForm()
        Dim app As IATVApp = service.LoadNewApp(args(0))

        Dim names As New List(Of String)
        Dim saveFile As String = Nothing
        For Each arg As String In args.Skip(1)
            If arg.StartsWith("--save=") Then
                saveFile = IO.Path.GetFullPath(arg.Substring(7))
                Continue For
            End If
            Dim parts As String() = arg.Split(New Char() {"="c}, 2)
            Dim scalar As IATVScalar = If(parts.Length = 2, app.Scalars(parts(0)), Nothing)
            If scalar Is Nothing Then
                Console.WriteLine("unknown input: " & arg)
                Continue For
            End If
            scalar.szValue = parts(1)
            names.Add(parts(0))
        Next

        PrintValues(app, names)
        app.UomSet = If(app.UomSet = 1, 2, 1)
        PrintValues(app, names)

        ' Check the input and run the case.
        app.CheckData()
        Console.WriteLine("status " & app.Status & ", can run " & app.CanRun)
        Dim errorNum As Integer = app.Run()
        Console.WriteLine("run error " & errorNum & If(errorNum > 0, ": " & service.GetExecError(errorNum, "", 1), ""))
        ' The run's messages as a host shows them: label and number, then the text with its values.
        Dim messages As IATVArray = app.ResultArrays(app.Name & "Msg")
        For i As Short = 1 To If(messages Is Nothing, 0, messages.GetNonEmptySize())
            Console.WriteLine("  " & app.GetCalculationMessage(i).Replace(vbCrLf, ": "))
        Next
        For Each result As IATVArray In app.ResultArrays
            If result Is messages Then Continue For
            For i As Short = 1 To result.GetNonEmptySize()
                Console.WriteLine("  " & result.VName & "(" & i & ") = " & result.szValues(i) & " " & result.Uom)
            Next
        Next
        For Each result As IATVScalar In app.ResultScalars
            If Not result.IsEmpty() Then Console.WriteLine("  " & result.VName & " = " & result.szValue & " " & result.Uom)
        Next

        If saveFile IsNot Nothing Then
            If Not service.SaveApp(saveFile) Then
                Console.WriteLine("save failed: " & service.GetExecError(service.GetExecErrorNum, "", 1))
                Return 1
            End If
            Dim reopened As New ATVService()
            reopened.Language = 1
            If Not reopened.LoadApp(saveFile, 1) Then
                Console.WriteLine("open failed: " & reopened.GetExecError(reopened.GetExecErrorNum, "", 1))
                Return 1
            End If
            Console.Write("read back from " & saveFile & ": ")
            PrintValues(reopened.GetAppByName(args(0)), names)
            reopened.CleanUp()
        End If

        service.CleanUp()
        Return 0
    End Function

    Private Sub PrintValues(ByVal app As IATVApp, ByVal names As List(Of String))
        Console.WriteLine(app.Name & ", unit set " & app.UomSet & ":")
        For Each name As String In names
            Dim scalar As IATVScalar = app.Scalars(name)
            Console.WriteLine("  " & name & " = " & scalar.szValue & " " & scalar.Uom)
        Next
    End Sub

End Module

' The host's main form as the service calls it during a run (late bound): its status bar and run
' menu. A console host has neither, so the status goes to the console.
Public Class HostMainForm
    Public Property UserCustomDBFilesLocation As String = ""

    Public Sub SetStatusBarMsg(ByVal msg As String, ByVal icon As Integer)
        Console.WriteLine("[" & msg & "]")
    End Sub

    Public Sub SaveFile()
    End Sub

    Public Function GetVersionLong() As String
        Return "example host 1.0"
    End Function

    Public Sub EnableRunMenu(ByVal appName As String, ByVal enabled As Boolean)
    End Sub
End Class
