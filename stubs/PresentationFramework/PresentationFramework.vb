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

Namespace System.Windows.Threading

    ' Stand-in for WPF's dispatcher (Mono's WindowsBase lacks the Action overloads the code is
    ' compiled against, so methods naming them could not be compiled at run time). There is one
    ' thread of work: access is always granted and work runs at once.
    Public Class Dispatcher
        Private Shared ReadOnly mCurrent As New Dispatcher

        Public Shared ReadOnly Property CurrentDispatcher As Dispatcher
            Get
                Return mCurrent
            End Get
        End Property

        Public Function CheckAccess() As Boolean
            Return True
        End Function

        Public Sub Invoke(ByVal method As Action)
            method()
        End Sub

        Public Function BeginInvoke(ByVal method As Action, ByVal ParamArray args() As Object) As Object
            method()
            Return Nothing
        End Function
    End Class

End Namespace
