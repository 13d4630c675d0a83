Option Strict Off
Option Explicit On

''' <summary>
''' Runs an engine program directly: loads the engine wrapper assembly of the install's XEQ folder
''' into a domain of its own through UtilityDomain, calls the program's entry, then unloads it.
''' </summary>
Friend Class RunApp

    Public Function LoadAppDll(ByVal AppName As String, ByVal hWnd As Integer, ByVal ProgPath As String, ByVal FileName As String, ByVal RunOpt As String, ByVal nIsEquation As Integer) As Integer
        ' The domain's base is this assembly's folder, where it finds this assembly and the wrapper.
        Dim domain As AppDomain = AppDomain.CreateDomain("RunApp" & AppName, Nothing, IO.Path.GetDirectoryName(GetType(RunApp).Assembly.Location), "", False)
        Try
            Dim loader As UtilityDomain = CType(domain.CreateInstanceAndUnwrap(GetType(UtilityDomain).Assembly.FullName, GetType(UtilityDomain).FullName), UtilityDomain)
            loader.LoadAssembly(ProgPath & "XEQ\UnmanagedEngineWrapper.DLL")
            Return CInt(loader.ExecuteMethod(AppName, Nothing, New Object() {hWnd, ProgPath, FileName, RunOpt, nIsEquation, Nothing}))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

End Class
