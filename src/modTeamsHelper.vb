' Looks for a calculation message with code 922 in the application's message result array and, if
' it finds one, cuts the results down to that single message. FindMessageByCode reads each
' calculation message and takes its code from the first line. CleanTeamsIfCalcAbort uses the
' returned index to keep only that message, clear the other result arrays and every result scalar,
' and zero the result status.
Imports ATVInterfacesVB

Friend Module modTeamsHelper
    ''' <summary>
    ''' This method checks whether teams app calculation aborted due to control valve assumption. If so, it will clear teams app results and keep message calculation process aborted.
    ''' </summary>
    ''' <param name="App">Teams Application object Instance.</param>
    ''' <param name="Cleaned">Boolean flag Indicator.</param>
    ''' <remarks></remarks>
    Public Sub CleanTeamsIfCalcAbort(ByRef App As IATVApp, ByRef Cleaned As Boolean)
        ' Cleaned is reset first, so the caller reads False whenever no matching message is found.
        Cleaned = False
        Dim messageCode As Integer = 922
        Dim messageIndex As Integer = FindMessageByCode(App, messageCode)
        Dim arrMsg As IATVArray
        Dim pArr As IATVArray
        Dim pScalar As IATVScalar
        If messageIndex > 0 Then
            App.ResultStatus = 0
            arrMsg = App.ResultArrays(App.Name & "Msg")
            ' The matching message is moved into slot 1 before the array is cut to one entry. A
            ' match already at index 1 needs no move.
            If messageIndex > 1 Then
                arrMsg.SetField(arrMsg.szValues(messageIndex), 1)
            End If
            arrMsg.SetSize(1, "")
            For Each pArr In App.ResultArrays
                ' The message array itself is skipped so that the kept message is not cleared.
                If pArr.VName <> App.Name & "Msg" Then
                    pArr.Clear()
                End If
            Next
            For Each pScalar In App.ResultScalars
                pScalar.Clear()
            Next
            Cleaned = True
        End If
    End Sub

    Private Function FindMessageByCode(ByVal App As ATVInterfacesVB.IATVApp, ByVal findCode As Integer) As Integer
        Dim bRet As Integer = 0
        Dim pArrMsg As IATVArray = App.ResultArrays(App.Name & "Msg")
        If pArrMsg IsNot Nothing Then
            Dim cmessage As String = String.Empty
            Dim s As String = String.Empty
            Dim messageLines() As String
            Dim words() As String

            Dim arrSize As Short = pArrMsg.GetSize()
            For i As Short = 1 To arrSize
                cmessage = String.Empty
                s = String.Empty
                cmessage = App.GetCalculationMessage(i)
                ' The message is split on the newline characters and the first piece is kept.
                ' words(1) is its second space-separated token, so a first line such as "Error 922
                ' text" gives 922. A one-word line leaves s empty, and the parse fails.
                messageLines = cmessage.Split(System.Environment.NewLine.ToCharArray())
                words = messageLines(0).Split(" "c)
                If words.Length > 1 Then
                    s = words(1)
                End If
                Dim x As Integer = 0
                If Integer.TryParse(s, x) Then
                    ' bRet is overwritten on each match, so the last matching message wins. 0
                    ' means no message matched.
                    If x = findCode Then
                        bRet = i
                    End If
                End If
            Next
        End If
        Return bRet
    End Function
End Module
