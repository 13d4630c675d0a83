' Stand-in for UnmanagedEngineWrapper.dll, the wrapper of the native calculation engines. ATVApp
' loads this assembly from its own folder when the type is first used; the engine types come with
' the run's stand-in.
Public Module EngineWrapper
End Module
