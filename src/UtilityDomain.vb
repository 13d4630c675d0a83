Imports System.Reflection

''' <summary>
''' Lives in a separate domain and is used there through a proxy.
''' </summary>
Friend Class UtilityDomain
    Inherits MarshalByRefObject

    Private _assembly As Assembly 'Our assembly.
    Private _type As Type 'Our command execution type.
    Private _instance As Object = Nothing
    ''' <summary>
    ''' Returning Nothing gives an unlimited lease, so the caller's proxy stays valid between calls.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
    'Load the assembly.
    Public Sub LoadAssembly(ByVal path As String)

        _assembly = Assembly.Load(AssemblyName.GetAssemblyName(path))

    End Sub

    Public Function ExecuteMethod(ByVal memberToInvoke As String, ByVal monitor As Object, ByVal methodArgs As Object()) As Object

        ' For member "Run" this builds UnmanagedEngineWrapper.RunWrapper, as LoadAppVB does, then
        ' invokes its method Run; the monitor goes with the method's arguments.
        _type = _assembly.GetType("UnmanagedEngineWrapper." & memberToInvoke & "Wrapper")
        _instance = _assembly.CreateInstance(_type.FullName, False, _
                                         System.Reflection.BindingFlags.CreateInstance, Nothing, Nothing, _
                                         Nothing, Nothing)


        Dim _method As MethodInfo
        _method = _type.GetMethod(memberToInvoke)

        'Execute the given method.
        Return _method.Invoke(_instance, methodArgs)

    End Function

End Class
