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

        Public ReadOnly Property Dispatcher As System.Windows.Threading.Dispatcher
            Get
                Return System.Windows.Threading.Dispatcher.CurrentDispatcher
            End Get
        End Property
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
