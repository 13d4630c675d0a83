Option Strict Off
Option Explicit On

' The part of VBLabel that binds the label to its variable.
Partial Public Class VBLabel

    ''' <summary>
    ''' Binds the label to the variable it is set up with (a result or an input scalar, or one
    ''' element of an array), finds its unit buddy control and shows the value.
    ''' </summary>
    Public Sub Refresh()
        If mApp Is Nothing Then Exit Sub
        mService = CType(mApp.ATVService, ATVService)
        If mDat IsNot Nothing Then mDat.RemoveControl(Me)
        If m_IsResult Then
            mDat = CType(mApp.GetResultScalar(m_Variable, m_ElementInArray), ATVScalar)
        Else
            mDat = CType(mApp.GetScalar(m_Variable, m_ElementInArray), ATVScalar)
        End If
        If mDat IsNot Nothing Then mDat.AddControl(Me)
        GetUOMControl()
        SetData()
    End Sub

End Class
