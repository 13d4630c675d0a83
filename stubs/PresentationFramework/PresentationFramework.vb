' Stand-in for WPF's PresentationFramework, which does not run under Mono: only the names this
' project's code uses. No WPF application runs in the data server's host, so Application.Current
' is always Nothing.
Namespace System.Windows

    Public Class Application
        Public Shared ReadOnly Property Current As Application
            Get
                Return Nothing
            End Get
        End Property

        ' Mono's WindowsBase dispatcher lacks Invoke(Action), which the callers name; the
        ' application's dispatcher runs the work on the calling thread.
        Public ReadOnly Property Dispatcher As ApplicationDispatcher
            Get
                Return New ApplicationDispatcher
            End Get
        End Property
    End Class

    ' The dispatcher of the (never running) WPF application: runs the work at once.
    Public Class ApplicationDispatcher
        Public Function CheckAccess() As Boolean
            Return True
        End Function

        Public Sub Invoke(ByVal method As Action)
            method()
        End Sub

        Public Sub BeginInvoke(ByVal method As [Delegate], ByVal ParamArray args As Object())
            method.DynamicInvoke(args)
        End Sub
    End Class

    Public NotInheritable Class Clipboard
        Public Shared Sub Clear()
            System.Windows.Forms.Clipboard.Clear()
        End Sub
    End Class

    Public NotInheritable Class MessageBox
        ''' <summary>With no WPF application the message goes to the error output.</summary>
        Public Shared Sub Show(ByVal messageBoxText As String, ByVal caption As String)
            Console.Error.WriteLine(caption & ": " & messageBoxText)
        End Sub
    End Class

End Namespace
