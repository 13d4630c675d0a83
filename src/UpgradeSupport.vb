' Holds one clsGlobal instance shared by code in this project.
Imports Microsoft.VisualBasic.CompilerServices
Imports ATVDB2Exchanger
Module UpgradeSupport
    Friend ATVDBSys2CoreclsGlobal_definst As New clsGlobal
End Module
