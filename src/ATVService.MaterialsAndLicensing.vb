' Builds the keyed material and gasket lists from ASME, JIS and EN tables, a user record file and
' any material table, and checks out application licenses with error reporting and retry. Every
' loader writes into the shared mcolMat and mcolGask collections, keyed by material number as a
' string, so the order of loader calls decides which source first claims a number. JIS and EN
' tables are cached per name in their own DataSet fields, so each is queried once.
' CheckOutAppLicense works out a status code per application, and it calls LicenseError to report
' a failure and to decide whether to retry.
Imports System.Globalization
Imports System.IO
Imports System.Resources
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Forms
Imports ATVInterfacesVB
Imports ATVPropertyImport
Imports BelneLia.EDR.Components.Configuration
Imports BelneLia.EDR.Resources
Imports ATVInterfaces
Imports System.ComponentModel
Imports System.Threading

Partial Public Class ATVService
    Implements IATVService

#Region "Member Variables"

#End Region ' Member Variables
    ''' <summary>
    ''' The table name comes from the year and unit setting. For example, year 2019 with
    ''' mASMEMatUnits = 2 reads [ASME2019 Metric], and any other unit value reads [ASME2019]. Only
    ''' rows with JALDEVIKNo &gt; 0 are read, in number order.
    ''' </summary>
    Private Sub AddASMEMat()
        Dim aTmpString As String
        Dim intInString As Integer
        Dim cnn As New DataSet
        Dim matlTbl As DataTable
        Dim matlRow As DataRow
        Dim strSelect As String
        Dim optTmp As String

        optTmp = String.Empty
        If mASMEMatUnits = 2 Then
            optTmp = " Metric"
        End If

        'Populate ASME materials from the ASME Materials database.
        strSelect = "Select JALDEVIKNo, JALDEVIKMatName, JALDEVIKMatType FROM [ASME" & mAsmeMatYear & optTmp & "] WHERE JALDEVIKNo>0 ORDER BY JALDEVIKNo"
        ' The table name passed here is always "ASME", whatever year or unit table the query reads
        ' from.
        matlTbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable(strSelect, "ASME", "")

        For Each matlRow In matlTbl.Rows
            'Strip trailing spaces from materials and add to the list.
            intInString = InStr(1, CType(matlRow("JALDEVIKMatName"), String), vbNullChar)
            If intInString > 0 Then
                aTmpString = Left(CType(matlRow("JALDEVIKMatName"), String), intInString - 1)
            Else
                aTmpString = CType(matlRow("JALDEVIKMatName"), String)
            End If
            ' Rows of type 151 go to the gasket collection and all other rows go to materials. The
            ' ContainsKey guard keeps the first row seen for a number, and later rows with that
            ' number are dropped.
            If CType(matlRow("JALDEVIKMatType"), Integer) <> 151 AndAlso (mcolMat.ContainsKey(CType(matlRow("JALDEVIKNo"), String)) = False) Then
                'Add material name only one time so don't get a duplicate
                'key error.
                mcolMat.Add(CType(matlRow("JALDEVIKNo"), String), aTmpString)
            ElseIf CType(matlRow("JALDEVIKMatType"), Integer) = 151 AndAlso mcolGask.ContainsKey(CType(matlRow("JALDEVIKNo"), String)) = False Then
                mcolGask.Add(CType(matlRow("JALDEVIKNo"), String), aTmpString)
            End If
        Next matlRow
    End Sub

    ''' <summary>
    ''' Creates the DataSet on first use and adds each table the first time it is asked for. Later
    ''' calls return the cached table without querying again.
    ''' </summary>
    Private Function GetJIsDataTable(ByVal tableName As String) As DataTable

        ' create the dataset
        If (mJIsDataSet Is Nothing) Then
            mJIsDataSet = New DataSet("JIsDataSet")
        End If

        ' check if table existed
        If (Not mJIsDataSet.Tables.Contains(tableName)) Then
            Dim strSelect As String
            strSelect = "Select * FROM " + tableName
            Dim myDatatable As DataTable = DatabaseManager.DatabaseHelper2.Instance.GetDataTable(strSelect, tableName, "")
            ' add the data table
            mJIsDataSet.Tables.Add(myDatatable)
        End If

        Return mJIsDataSet.Tables(tableName)
    End Function

    ''' <summary>
    ''' Unlike AddASMEMat, every JIS row goes into mcolMat with no ContainsKey check and no gasket
    ''' split.
    ''' </summary>
    Private Sub AddJISMat()
        Dim aTmpString As String
        Dim intInString As Integer
        Dim matlTbl As DataTable
        Dim matlRow As DataRow

        'Populate JIS materials.
        matlTbl = GetJIsDataTable("JIS")

        ' The null-char cut matches AddASMEMat. For example, a name whose first null sits at
        ' position 6 keeps its first 5 characters.
        For Each matlRow In matlTbl.Rows
            'Strip trailing spaces from materials and add to the list.
            intInString = InStr(1, CType(matlRow("JALDEVIKMatName"), String), vbNullChar)
            If intInString > 0 Then
                aTmpString = Left(CType(matlRow("JALDEVIKMatName"), String), intInString - 1)
            Else
                aTmpString = CType(matlRow("JALDEVIKMatName"), String)
            End If
            'Add material name only one time so don't get a duplicate
            'key error.
            mcolMat.Add(CType(matlRow("JALDEVIKNo"), String), aTmpString)
        Next matlRow
    End Sub

    ''' <summary>
    ''' Uses the same lazy caching as GetJIsDataTable, but stores the tables in mENDataSet.
    ''' </summary>
    Private Function GetENDataTable(ByVal tableName As String) As DataTable

        ' create the dataset
        If (mENDataSet Is Nothing) Then
            mENDataSet = New DataSet("ENDataSet")
        End If

        ' check if table existed
        If (Not mENDataSet.Tables.Contains(tableName)) Then
            Dim strSelect As String
            strSelect = "SELECT * FROM " + tableName
            Dim myDatatable As DataTable = DatabaseManager.DatabaseHelper2.Instance.GetDataTable(strSelect, tableName, "")
            ' add the data table
            mENDataSet.Tables.Add(myDatatable)
        End If

        Return mENDataSet.Tables(tableName)
    End Function

    ''' <summary>
    ''' Adds every EN row to mcolMat without a duplicate check and without routing gaskets
    ''' separately.
    ''' </summary>
    Private Sub AddENMat()
        Dim tmpStr As String
        Dim i As Integer
        Dim matlTbl As DataTable
        Dim matlRow As DataRow

        'Populate EN materials.
        matlTbl = GetENDataTable("EN")

        For Each matlRow In matlTbl.Rows
            'Strip trailing spaces from materials and add to the list.
            i = InStr(1, CType(matlRow("JALDEVIKMatName"), String), vbNullChar)
            If i > 0 Then
                tmpStr = Left(CType(matlRow("JALDEVIKMatName"), String), i - 1)
            Else
                tmpStr = CType(matlRow("JALDEVIKMatName"), String)
            End If
            'Add material name only one time so don't get a duplicate
            'key error.
            mcolMat.Add(CType(matlRow("JALDEVIKNo"), String), tmpStr)
        Next matlRow
    End Sub

    ''' <summary>
    ''' Reads fixed-length records from the user property file. The copy in the customized database
    ''' folder is tried first, then the one under GetPath() &amp; "DAT\PDA". If neither is found,
    ''' nothing is added.
    ''' </summary>
    Private Sub AddUserMat()
        Dim fileNum As Short
        Dim userMatFilePath As String      'User materials existent after upgrades?
        Dim MatRec As TMatRec
        Dim hMyReg As New CRegAid

        userMatFilePath = System.IO.Path.Combine(ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder, "N_PRIVP.PDA")
        ' An empty result from MyDir is treated as meaning the file was not found.
        If MyDir(userMatFilePath, FileAttribute.Normal) = "" Then
            userMatFilePath = GetPath() & "DAT\PDA\N_PRIVP.PDA"
        End If
        If MyDir(userMatFilePath, FileAttribute.Normal) = "" Then
            Exit Sub
        End If

        'Open property database.
        fileNum = CShort(FreeFile())
        ' Opens the file in random mode with 1220-byte records, so each FileGet reads the next
        ' whole TMatRec.
        FileOpen(fileNum, userMatFilePath, OpenMode.Random, , , 1220)

        Do While Not EOF(fileNum)
            Try
                FileGet(fileNum, MatRec)
                ' Keeps only numbers from 9000 to 9199 inclusive. For example, 9150 is added,
                ' while 9200 and 8999 are skipped.
                If Not (MatRec.Data(1) > 9199 Or MatRec.Data(1) < 9000) Then
                    ' Data(4) holds the type, and 151 marks a gasket, matching the type code used
                    ' by the database loaders.
                    If CInt(MatRec.Data(4)) <> 151 Then
                        'Add user material name one time only so don't get a duplicate
                        'key error.
                        mcolMat.Add(CStr(TrimInt(MatRec.Data(1), 0)), TrimNull(MatRec.LongName, ""))
                    Else
                        mcolGask.Add(CStr(TrimInt(MatRec.Data(1), 0)), TrimNull(MatRec.LongName, ""))
                    End If
                End If
            Catch
            End Try
        Loop

        ' The file is closed only after the loop ends normally.
        FileClose(fileNum)
    End Sub

    ''' <summary>
    ''' Runs two queries against tableName in the database at dbPath. Rows with MatType other than
    ''' 151 go to mcolMat, and rows with MatType 151 go to mcolGask, keyed by JALDEVIKNo with
    ''' NameLong as the value.
    ''' </summary>
    Private Sub AddMatl(ByVal dbPath As String, ByVal tableName As String)
        Dim matlTbl As DataTable
        Dim matlRow As DataRow
        Dim strSelect As String

        ' the reason to separate Flags=151(G) is gasket, and Flags=1(M) is Material
        ' we have to be compatible with the EDR executive
        'add the material if it is not a gasket
        strSelect = "Select * FROM " + tableName + " WHERE MatType<>151"
        matlTbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable(strSelect, tableName, dbPath)

        If matlTbl.Rows.Count > 0 Then
            For Each matlRow In matlTbl.Rows
                ' There is no ContainsKey check here, so a number that is already present is
                ' passed to Add again.
                mcolMat.Add(CStr(TrimInt(matlRow("JALDEVIKNo"), 0)), TrimNull(matlRow("NameLong"), ""))
            Next matlRow
        End If

        'add the material if it is a gasket
        strSelect = "Select * FROM " + tableName + " WHERE MatType=151"
        matlTbl = DatabaseManager.DatabaseHelper2.Instance.GetDataTable(strSelect, tableName, dbPath)

        If matlTbl.Rows.Count > 0 Then
            For Each matlRow In matlTbl.Rows
                mcolGask.Add(CStr(TrimInt(matlRow("JALDEVIKNo"), 0)), TrimNull(matlRow("NameLong"), ""))
            Next matlRow
        End If
    End Sub


    ''' <summary>
    ''' Counts the True entries in mLicense(0) through mLicense(12), which are 13 slots. For
    ''' example, if only slots 0, 3 and 5 are True, the result is 3. mLicense must have at least 13
    ''' elements.
    ''' </summary>
    Public Function GetLicenseNum() As Short
        Dim i As Short, cnt As Short

        For i = 0 To 12
            If mLicense(i) = True Then
                cnt = cnt + 1
            End If
        Next
        GetLicenseNum = cnt
    End Function


    ''' <summary>
    ''' Returns True at once when the app is already licensed. Otherwise it works out a status code:
    ''' 0 marks the app licensed and runnable, and any other value is stored in mExecErrorNum and
    ''' may be reported and retried.
    ''' </summary>
    Public Function CheckOutAppLicense(ByVal mApp As IATVApp) As Boolean
        Dim ResultCheckLicense As Boolean = False
        Dim ModLicense As Short = 0
        Dim keyInfo As String = String.Empty

        Dim tmpApp As ATVApp
        tmpApp = CType(mApp, ATVApp)
        If tmpApp.Licensed = True Then
            Return True
        End If

        ' The loop body runs once because of the Exit Do at its end. It repeats only through
        ' Continue Do, when LicenseError returns nonzero.
        Do
            Try
                If mMainForm IsNot Nothing Then
                    ' HostApp May Not Be Ready For This Yet
                    mMainForm.SetStatusBarMsg("CheckLicense", 11)
                End If

                ' Each named app maps to a SecurityLoginVB code. The apps in the ThermoInit group
                ' leave ModLicense at 0, so they pass unless keyInfo reports an error.
                Select Case tmpApp.Name
                    Case "Hetran"
                        ModLicense = SecurityLoginVB(1)
                    Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "Teams", "Teamsc", "CoilWound"
                        ' This Gives the Application an Opportunity to Process the Sentinel Information
                        ' we don't want the check license to appear in the ATVDataServer constructor
                        If StartUpMode AndAlso StartUpMode <> 3 Then
                            ' This is the only place that can make keyInfo non-empty. No other
                            ' branch assigns it.
                            tmpApp.Engine.ThermoInit(keyInfo)
                        End If
                    Case "Aerotran"
                        ModLicense = SecurityLoginVB(2)
                    Case "Props"
                        ModLicense = SecurityLoginVB(6)
                    Case "Qchex"
                        ModLicense = SecurityLoginVB(7)
                    Case "Ensea"
                        ModLicense = SecurityLoginVB(8)
                    Case "Metals"
                        ModLicense = SecurityLoginVB(13)
                    Case "ResearchNetwork"
                        ModLicense = 0
                    Case "Contran"
                        ModLicense = 0
                    ' An unrecognised app name returns True without changing Licensed or
                    ' EnableRun.
                    Case Else
                        ResultCheckLicense = True
                        Exit Do
                End Select

                If mMainForm IsNot Nothing Then
                    ' HostApp May Not Be Ready For This Yet
                    mMainForm.SetStatusBarMsg("Ready", 0)
                End If

                'If no licensing security is in place then
                'the KeyType is an empty string.
                If keyInfo <> String.Empty Then
                    ' A non-empty keyInfo that does not contain "TR_PML_" counts as a failed
                    ' license. The engine's error text is shown, and the app is disabled with
                    ' error 1012.
                    If keyInfo.Contains("TR_PML_") = False Then
                        Dim sysDescr As String = String.Empty
                        Dim errDescr As String = String.Empty
                        Dim objThermoMsg As Interop.SLMErrorDialogLib.SLMCommonErrorDialogObject
                        tmpApp.Engine.GetErrorMsg(sysDescr, errDescr)
                        ' The engine's generic "no description" text is replaced with the text for
                        ' exec error 1012 in the current language.
                        If String.Compare(errDescr, "No Error Descriptions available", True) = 0 Then
                            errDescr = GetExecError(1012, "", mLanguage)
                        End If
                        objThermoMsg = New Interop.SLMErrorDialogLib.SLMCommonErrorDialogObject
                        If objThermoMsg Is Nothing Then
                            MsgBox(String.Format(CultureInfo.CurrentCulture, Localization.ShellApp.msg_FailedLicense, sysDescr), MsgBoxStyle.Critical, "Aspen EDR")
                        Else
                            objThermoMsg.Display(sysDescr, errDescr)
                        End If
                        tmpApp.EnableRun = False
                        tmpApp.Licensed = False
                        mExecErrorNum = 1012
                        ResultCheckLicense = False
                        Exit Do
                    End If
                End If

                ' A code of 0 means success, and it is the only path that sets Licensed to True
                ' inside the loop.
                If ModLicense = 0 Then
                    tmpApp.EnableRun = True
                    tmpApp.Licensed = True
                    ResultCheckLicense = True
                    Exit Do
                End If

                mExecErrorNum = ModLicense

                ' Error display and retry happen only when the status window is enabled. Otherwise
                ' a nonzero code falls straight through to failure.
                If mShowStatusWindow Then
                    Select Case tmpApp.Name
                        'Diaplay Error in Case Required
                        Case "ResearchNetwork"
                            ' ResearchNetwork passes True, so its error box also gets a help
                            ' button.
                            If LicenseError(ModLicense, True) Then
                                Continue Do
                            End If
                        Case Else
                            If LicenseError(ModLicense) Then
                                Continue Do
                            End If
                    End Select
                End If

                ' On failure only EnableRun is cleared. Licensed is left unchanged here.
                ResultCheckLicense = False
                tmpApp.EnableRun = False
            Catch threadEx As System.Threading.ThreadAbortException
                ' ResetAbort cancels the pending abort, so the function can return the result it
                ' holds instead of the thread ending.
                System.Threading.Thread.ResetAbort()

                Exit Do
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Do
            End Try

            ' Ends the single pass after a non-retried failure.
            Exit Do
        Loop

        Return ResultCheckLicense
    End Function

    ''' <summary>
    ''' Shows the exec error text together with key-specific details chosen by GetKeyTypeSetting. It
    ''' returns 1 only for key type 2 with error 1013 when the user answers Yes. Every other path
    ''' returns 0.
    ''' </summary>
    Private Function LicenseError(ByVal ErrorCode As Short, Optional ByRef RNError As Boolean = False) As Short
        Dim nLen As Short
        Dim sysErr As Integer
        Dim emsg As String
        Dim ErrMsg As String

        Try
            Call Beep()
            nLen = CShort(mLanguage)
            sysErr = GetHaspLastStatus()

            'Call common error handling function.
            Select Case GetKeyTypeSetting()
                Case 1
                    ErrMsg = GetLabel("Other", "KeyType", nLen) & ": HASP-SINGLE" & vbCrLf & GetLabel("Other", "ErrorCode", nLen) & "=" & CStr(sysErr)
                Case 2
                    If ErrorCode = 1013 Then
                        ErrMsg = GetExecError(ErrorCode, "", nLen) & vbCrLf & vbCrLf
                        ErrMsg = ErrMsg & GetLabel("Other", "KeyType", nLen) & ": HASP-NETWORK" & vbCrLf & GetLabel("Other", "ErrorCode", nLen) & "=" & CStr(sysErr) & vbCrLf & vbCrLf & GetLabel("Other", "DoYouWantToWait", nLen)
                        If MsgBox(ErrMsg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Aspen EDR") = MsgBoxResult.Yes Then
                            ' Waits 10 seconds (10000 ms) before returning 1, so the caller
                            ' retries the whole check after the pause.
                            Thread.Sleep(10000)
                            LicenseError = 1
                        Else
                            LicenseError = 0
                        End If
                        Exit Function
                    Else
                        ErrMsg = GetLabel("Other", "KeyType", nLen) & ": HASP-NETWORK" & vbCrLf & GetLabel("Other", "ErrorCode", nLen) & "=" & CStr(sysErr)
                    End If

                Case 3
                    emsg = Space(256)
                    ' GetLMMessage fills the 256-character buffer and returns the length used, and
                    ' Mid keeps exactly that many characters.
                    sysErr = GetLMMessage(emsg)
                    ErrMsg = GetLabel("Other", "ErrorCode", nLen) & "=" & CStr(GetLMStatus()) & vbCrLf & Mid(emsg, 1, sysErr)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Aspen EDR")
        End Try

        If RNError Then
            MsgBox(GetExecError(ErrorCode, "", nLen) & vbCrLf & vbCrLf & ErrMsg, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxHelp, "BJACWIN")
        Else
            MsgBox(GetExecError(ErrorCode, "", nLen) & vbCrLf & vbCrLf & ErrMsg, MsgBoxStyle.Critical, "BJACWIN")
        End If
        LicenseError = 0
    End Function

    ''' <summary>
    ''' Maps each known app name to its module DLL under mPathName &amp; "XEQ\". It returns True
    ''' only if that file is found and can be opened for shared read.
    ''' </summary>
    Public Function DoesAppExist(ByVal AppName As String) As Boolean
        Dim FNAME As String, fn As Short
        Dim blnReturn As Boolean = False
        Select Case AppName
            Case "Teams"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.TeamsViews.DLL"
            Case "Props"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.PropsViews.DLL"
            Case "Qchex"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.QchexViews.DLL"
            Case "Ensea"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.EnseaViews.DLL"
            Case "Metals"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.MetalsViews.DLL"
            Case "Teamsc"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.TeamscViews.DLL"
            Case "Tasc"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.TascViews.DLL"
            Case "Acol"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.AcolViews.DLL"
            Case "Aple"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.PlateViews.DLL"
            Case "Fire"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.FireViews.DLL"
            Case "PlateFin"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.PlateFinViews.DLL"
            Case "CoilWound"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.CoilWoundViews.DLL"
            Case "ResearchNetwork"
                FNAME = mPathName & "XEQ\BelneLia.EDR.Modules.ResearchNetwork.dll"

            Case Else
                ' Leaving here returns False, the Boolean default, for any name not listed.
                Exit Function
        End Select

        'Attempt to open the EXE to be sure it's valid.
        If MyDir(FNAME, FileAttribute.Normal) <> "" Then
            fn = CShort(FreeFile())
            Try
                ' Opening and immediately closing the file checks that it is readable. If the open
                ' throws, the result stays False.
                FileOpen(fn, FNAME, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileClose(fn)
                blnReturn = True
            Catch
            End Try
        End If

        Return blnReturn
    End Function

    <Obsolete("Old help system - please use 'F1' instead")> _
    Public Function GetHelpFile(ByVal AppName As String) As String
        ' AppName is ignored, so every app gets the same help file path.
        Return mPathName & "HELP\" & "edrhelp.chm"

    End Function

    Public Sub TransferData(ByRef FromApp As String, ByRef ToApp As String, Optional ByRef ResultOnly As Boolean = False)
        ' The last argument is whether the two names are equal. For example, "Tasc" to "Tasc"
        ' passes True, and "Tasc" to "Teams" passes False.
        TransferApps(FromApp, ToApp, ResultOnly, True, FromApp = ToApp)
    End Sub
End Class
