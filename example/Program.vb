Imports ATVDataServer
Imports ATVInterfacesVB

' A short host: starts the data server, makes a case of the program named on the command line,
' sets the input values given as name=value, prints them in the case's unit set and in another
' one, and ends the server. With --save=<file> it saves the case to that file (.edr/.edt as XML,
' another extension as text) and opens it again in a new service, printing the values read back.
'   mono bin/XEQ/Example.exe Tasc TempInHS=150 TempOutHS=90
'   mono bin/XEQ/Example.exe Props TempIn=150 --save=case.edr
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Example.exe <program> [name=value ...] [--save=<file>]")
            Return 2
        End If

        Dim service As New ATVService()
        service.Language = 1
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
