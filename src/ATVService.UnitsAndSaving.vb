' Loads unit-of-measure tables and writes the in-memory applications to disk. LoadUOMTable chooses
' a UOM.MDF database, which is either a customized copy seeded from the install folder or the
' installed file. It builds one ATVUOMCls per category in mUomTables and then calls MergeUserUom,
' which layers units added or edited in the customized database over those tables and needs
' mUomTables already filled. SaveApp writes every application except UTILITIES, either through
' SaveXML for .edr/.edt names or as a tagged text file, plus a sibling .BFD file from each app's
' BFDDoc. SaveAppToBJBFile and SaveFileForRecap write a binary form framed by 32-character header
' and end records.
Imports System
Imports System.Collections.Generic
Imports DatabaseManager
Imports ATVInterfacesVB
Imports ATVInterfaces
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports System.Xml.Linq
Imports System.Windows.Forms
Imports BelneLia.EDR.Components.Configuration

Partial Public Class ATVService
    Implements IATVService

#Region "Private Variables"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The PathName argument is always overwritten below, so the value passed in is never used.
    ''' </summary>
    Private Sub LoadUOMTable(ByVal PathName As String)
        Dim PQCategory As DataTable
        Dim UOMCategory As DataTable
        Dim rowCategory As DataRow
        Dim TableName As String
        Dim mUOMCls As ATVUOMCls
        Dim I As Short
        Dim sKey As String

        Dim userDBFolder As String = ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder

        ' With a customized folder configured, its UOM.MDF is used; on first use it is seeded by
        ' copying the installed UOM.MDF and its log file, and an existing customized copy is never
        ' overwritten.
        If Not userDBFolder = "" Then
            Dim customizedFile As String = IO.Path.Combine(userDBFolder, "UOM.MDF")
            If File.Exists(customizedFile) = False Then
                Dim srcPath As String = IO.Path.Combine(GetPath, "DAT\MDF\UOM.MDF")
                If File.Exists(srcPath) Then
                    File.Copy(srcPath, customizedFile)
                    ' The log name comes from a case-sensitive replace, e.g. ...\DAT\MDF\UOM.MDF
                    ' gives ...\DAT\MDF\UOM_log.ldf.
                    Dim src_logpath As String = srcPath.Replace(".MDF", "_log.ldf")
                    Dim des_logPath As String = customizedFile.Replace(".MDF", "_log.ldf")
                    File.Copy(src_logpath, des_logPath)
                    Dim fileInfo As New FileInfo(des_logPath)
                    If fileInfo.IsReadOnly Then
                        fileInfo.IsReadOnly = False
                    End If
                End If
            End If
            ' If the installed copy is missing, PathName still points at the customized file,
            ' which then does not exist.
            PathName = customizedFile
        Else
            PathName = GetPath() & "DAT\MDF\UOM.MDF"
        End If

        Dim fileMDFInfo As New FileInfo(PathName)
        If fileMDFInfo.IsReadOnly Then
            fileMDFInfo.IsReadOnly = False
        End If


        ' Each PQCategory row names a category; that name is both the key into mUomTables and the
        ' suffix of its unit table, e.g. Category "TEMPERATURE" reads table tblTEMPERATURE.
        PQCategory = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("SELECT * FROM PQCategory", "PQCategory", PathName)

        For Each rowCategory In PQCategory.Rows
            sKey = rowCategory("Category")

            TableName = "tbl" + sKey
            UOMCategory = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("SELECT * FROM " + TableName, TableName, PathName)

            mUomTables.Add(ConvertDataTableToArray(UOMCategory), UOMCategory.Rows.Count, sKey)

            ' The entry just added is fetched back by key so its default units can be set.
            mUOMCls = mUomTables(sKey)

            ' Ten default-unit slots are filled from PQCategory columns 1 to 9, then column 11 for
            ' slot 9, so column 10 is skipped; e.g. I = 10 resolves rowCategory(11) into
            ' DefaultUOM(9). Each column holds a unit name resolved through GetUOMIndex.
            For I = 1 To 10
                If I = 10 Then
                    mUOMCls.DefaultUOM(I - 1) = mUOMCls.GetUOMIndex(TrimNull(rowCategory(I + 1)))
                Else
                    mUOMCls.DefaultUOM(I - 1) = mUOMCls.GetUOMIndex(TrimNull(rowCategory(I)))
                End If
            Next I

            mUOMCls = Nothing
        Next

        ' Merging runs only after every category is loaded, because it looks up each category in
        ' mUomTables.
        MergeUserUom()

    End Sub

    ''' <summary>
    ''' Merge user UOM and vendor UOM
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MergeUserUom()
        Dim mRegAid As New CRegAid
        Dim UOMCategory As DataTable
        Dim mUOMCls As ATVUOMCls
        Dim uomIndex As Object
        Dim dataArray As Object
        Dim item As String
        Dim category As String
        Dim modifiedData(,) As Object = New Object(1, 1) {}
        Dim indRowDT, indColumnDT As Integer
        Dim numberEntryDW As Integer  'number of entry of DataWindow table
        Dim numberEntry As Integer  'number of entries of MDF table (constains user entry)


        ' The merge always reads from the customized folder, whatever file LoadUOMTable used.
        Dim PathName As String = Path.Combine(ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder, "UOM.MDF")

        ' The customized folder is written to the registry under Common\Settings on every call,
        ' before checking whether the file exists.
        mRegAid.WriteValue("Common\Settings", "CustomizedDatabaseFolder", ConfigHelper.GetConfigHeper().SettingsSection.Settings.CustomizedDatabaseFolder)
        mRegAid = Nothing

        ' An empty MyDir result means the file was not found, and the tables from LoadUOMTable
        ' stay as they are.
        If MyDir(PathName, vbNormal) = "" Then
            'unable to find the UOM.MDF file
            Return
        End If

        Dim defaultData As DataTable
        defaultData = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("SELECT * FROM PQCategory", "PQCategory", PathName)

        For Each rowDefault As DataRow In defaultData.Rows
            category = CStr(rowDefault("Category"))
            ' Categories listed in the customized PQCategory that have no loaded table are
            ' skipped.
            mUOMCls = mUomTables(rowDefault("Category"))
            If mUOMCls Is Nothing Then
                Continue For
            End If
            'resize new UOM array
            dataArray = mUOMCls.Coef
            numberEntryDW = mUOMCls.Count
            ' Temperature categories carry five coefficient rows (0 to 4), others four (0 to 3);
            ' modifiedData starts as a copy of those rows across the current Count columns.
            If String.Equals(category, "TEMPERATURE", StringComparison.OrdinalIgnoreCase) _
            Or String.Equals(category, "TEMPERATUREHIGH", StringComparison.OrdinalIgnoreCase) Then
                ReDim modifiedData(4, numberEntryDW - 1)
                For indRowDT = 0 To 4
                    For indColumnDT = 0 To numberEntryDW - 1
                        modifiedData(indRowDT, indColumnDT) = dataArray(indRowDT, indColumnDT)
                    Next
                Next
            Else
                ReDim modifiedData(3, numberEntryDW - 1)
                For indRowDT = 0 To 3
                    For indColumnDT = 0 To numberEntryDW - 1
                        modifiedData(indRowDT, indColumnDT) = dataArray(indRowDT, indColumnDT)
                    Next
                Next
            End If

            'get user UOM table (MDF files)
            UOMCategory = DatabaseManager.DatabaseHelper2.Instance.GetDataTable("SELECT * FROM tbl" + category, "tbl" + category, PathName)
            numberEntry = UOMCategory.Rows.Count
            uomIndex = ConvertDataTableToArray(UOMCategory)

            For indColumnDT = 0 To numberEntry - 1
                ' Row 1 holds the unit name. GetUOMIndex returns 0 both for the first unit and for
                ' a name it cannot find, so comparing against the name in column 0 separates a new
                ' unit from the first one.
                Dim isVendorHidden As Boolean = mUOMCls.GetUOMIndex(CStr(uomIndex(1, indColumnDT))) = 0
                If (isVendorHidden And UCase(uomIndex(1, indColumnDT)) <> UCase(dataArray(1, 0))) Then
                    ' A new unit grows the count by one and appends its column; Coef is grown to
                    ' the same shape so the Array.Copy below fits.
                    numberEntryDW += 1
                    'copy the entries of the array into dim matrix temp and replace the user new entry
                    If String.Equals(category, "TEMPERATURE", StringComparison.OrdinalIgnoreCase) _
                    Or String.Equals(category, "TEMPERATUREHIGH", StringComparison.OrdinalIgnoreCase) Then
                        ReDim Preserve modifiedData(4, numberEntryDW - 1)
                        For indRowDT = 0 To 4
                            modifiedData(indRowDT, numberEntryDW - 1) = uomIndex(indRowDT, indColumnDT)
                        Next indRowDT
                        ReDim Preserve mUOMCls.Coef(4, numberEntryDW - 1)
                    Else
                        ReDim Preserve modifiedData(3, numberEntryDW - 1)
                        For indRowDT = 0 To 3
                            modifiedData(indRowDT, numberEntryDW - 1) = uomIndex(indRowDT, indColumnDT)
                        Next indRowDT
                        ReDim Preserve mUOMCls.Coef(3, numberEntryDW - 1)
                    End If
                Else
                    ' For a known unit, rows 2 onward are overwritten at the user row's own
                    ' position indColumnDT, not at the index GetUOMIndex found, so user table rows
                    ' are taken to line up with the loaded units; names and row 1 are kept.
                    If String.Equals(category, "TEMPERATURE", StringComparison.OrdinalIgnoreCase) _
                    Or String.Equals(category, "TEMPERATUREHIGH", StringComparison.OrdinalIgnoreCase) Then
                        modifiedData(2, indColumnDT) = uomIndex(2, indColumnDT)
                        modifiedData(3, indColumnDT) = uomIndex(3, indColumnDT)
                        modifiedData(4, indColumnDT) = uomIndex(4, indColumnDT)
                    Else

                        modifiedData(2, indColumnDT) = uomIndex(2, indColumnDT)
                        modifiedData(3, indColumnDT) = uomIndex(3, indColumnDT)
                    End If

                End If

            Next indColumnDT

            ' Array.Copy treats both two-dimensional arrays as one flat sequence, so values land
            ' in place when Coef has the same shape as modifiedData.
            Array.Copy(modifiedData, mUOMCls.Coef, modifiedData.Length)
            mUOMCls.Count = numberEntryDW
            'update default unit
            For indColumnDT = 4 To 6
                item = TrimNull(rowDefault.Item(indColumnDT), "").ToUpperInvariant
                If item = "" Then
                    Continue For
                End If
                mUOMCls.DefaultUOM(indColumnDT - 1) = mUOMCls.GetUOMIndex(item)
            Next indColumnDT
        Next rowDefault

    End Sub


#End Region

    ''' <summary>
    ''' Returns True on success, when there is nothing to save, when the user cancels the format
    ''' conversion, and when the folder is not writable; False comes with mExecErrorNum 1203 (text
    ''' file could not be opened) or 1204 (writing failed). Only nSaveFunc = 1 unlocks and relocks
    ''' the file and updates the status bar.
    ''' </summary>
    Public Function SaveApp(ByRef FileNameIn As String, Optional ByRef nSaveFunc As Short = 1) As Boolean Implements IATVService.SaveApp
        Dim iFile As Short
        Dim mApp As ATVApp
        Dim sFileName As String
        Dim sBFDFileName As String
        Dim docSize As Integer
        Dim sTestFile As String
        Dim sMsg As String

        mExecErrorNum = 0
        mSaveFunction = nSaveFunc
        If mcolApp.Count = 0 Then
            SaveApp = True
            Exit Function
        End If

        ' A file opened in the older format prompts once; OK switches the flags so this and later
        ' saves use the new format, while Cancel returns True without writing anything.
        If mStartUpMode = 0 And Not mOpenedAsMultiStream And Not mSaveAsNonMultiStream Then
            sMsg = "This EDR file contains Composition And Physical Property information saved in a previous format. Saving this file will convert the data to the New format." & vbCr & vbCr
            sMsg = sMsg & "WARNING: converting to the new format will mean this data is unavailable to versions of Aspen Exchanger Design and Rating older than V7.2." & vbCr & vbCr
            sMsg = sMsg & "Select 'Cancel' and exit the program without saving to retain this data in the old format." & vbCr
            If MsgBox(sMsg, MsgBoxStyle.OkCancel, "EDR") = MsgBoxResult.Ok Then
                mSaveAsNonMultiStream = False
                mOpenedAsMultiStream = True
            Else
                SaveApp = True
                Exit Function
            End If
        End If

        'check that the directory can be written to
        sTestFile = Mid(FileNameIn, 1, Len(FileNameIn) - 4) & "testforwriting.txt"
        ' Writability is probed by creating and deleting a throwaway file whose name replaces the
        ' last four characters of the target, e.g. C:\Jobs\a.edr gives
        ' C:\Jobs\atestforwriting.txt.
        iFile = CShort(FreeFile())
        Try
            FileOpen(iFile, sTestFile, OpenMode.Output)
            WriteLine(iFile, "DO NOT MODIFY THE FILE!!!!!!")
            FileClose(iFile)
            File.Delete(sTestFile)
        Catch
            GoTo ErrNoWrite
        End Try

        ' The file is unlocked before being overwritten and relocked at ExitSave only when the
        ' save succeeded.
        If nSaveFunc = 1 Then UnlockFile()
        If Not mMainForm Is Nothing And nSaveFunc = 1 Then
            mMainForm.SetStatusBarMsg("SaveFile", 11)
            Application.DoEvents()
        End If

        ' The BFD name swaps the last three characters, e.g. a.edr gives a.BFD; an existing one is
        ' deleted first so no stale diagram file stays next to the new save.
        sBFDFileName = Mid(FileNameIn, 1, Len(FileNameIn) - 3) & "BFD"
        If MyDir(sBFDFileName, vbNormal) <> "" Then File.Delete(sBFDFileName)

        ' Mid from Len - 2 yields the last three characters; edr and edt both go through SaveXML,
        ' whose string result "False" marks failure, and any other extension uses the text format.
        If LCase(Mid(FileNameIn, Len(FileNameIn) - 2, Len(FileNameIn))) = "edr" Then
            If SaveXML(FileNameIn, sBFDFileName) = CStr(False) Then GoTo ErrSave
        ElseIf LCase(Mid(FileNameIn, Len(FileNameIn) - 2, Len(FileNameIn))) = "edt" Then
            If SaveXML(FileNameIn, sBFDFileName) = CStr(False) Then GoTo ErrSave
        Else
            sFileName = FileNameIn
            If MyDir(sFileName, vbNormal) <> "" Then File.Delete(sFileName)
            Try
                iFile = CShort(FreeFile())
                FileOpen(iFile, sFileName, OpenMode.Output)
            Catch
                mExecErrorNum = 1203
                SaveApp = False
                GoTo ExitSave
            End Try

            Try
                WriteLine(iFile, "DO NOT MODIFY THE FILE!!!!!!")
                WriteLine(iFile, "BelneLia/EDR " & VersionPub & " (" & Version & ") " & Today & " " & TimeOfDay)
                If mFileDescription <> "" Then WriteLine(iFile, "[FileDescription]", mFileDescription, "", "", 0, 0)
                For Each mApp In mcolApp.Values
                    With mApp
                        ' UTILITIES is never written, and SaveChange runs on each app before its
                        ' sections are written. A BFD document is saved only when non-empty, and
                        ' every app saves to the same BFD name.
                        If .Name <> "UTILITIES" Then
                            .SaveChange()
                            SaveSingleApp(iFile, mApp, nSaveFunc, False)
                            If Not .BFDDoc Is Nothing Then
                                docSize = .BFDDoc.GetDocumentSize()
                                If docSize > 0 Then .BFDDoc.SaveDocument(sBFDFileName)
                            End If
                        End If
                    End With
                Next
                WriteLine(iFile, "[End]", "", "", "", 0, 0)
                FileClose(iFile)
            Catch
                ' The file is closed before jumping, so a failed write does not leave the handle
                ' open.
                FileClose(iFile)
                GoTo ErrSave
            End Try
        End If

        SaveApp = True
        GoTo ExitSave

ErrSave:
        mExecErrorNum = 1204
        SaveApp = False

ExitSave:
        ' mFullFileName changes only on success, so a failed save keeps the previous name.
        If SaveApp Then
            mFullFileName = FileNameIn
            If nSaveFunc = 1 Then LockFile()
        End If
        If Not mMainForm Is Nothing And nSaveFunc = 1 Then
            mMainForm.SetStatusBarMsg("Ready", 0)
            Application.DoEvents()
        End If
        Exit Function

ErrNoWrite:
        ' The probe file is cleaned up if it was created; errors here are ignored.
        Try
            FileClose(iFile)
            File.Delete(sTestFile)
        Catch ex As Exception
        End Try
        ' An unwritable folder returns True with mExecErrorNum left at 0, so callers see no error
        ' code; the user is told through the message box instead.
        SaveApp = True
        MsgBox("You are not allowed to save to the directory (" & Mid(sTestFile, 1, InStrRev(sTestFile, "\")) & "). Use save as from the File pulldown menu to specify another directory.", MsgBoxStyle.Critical, "Aspen EDR")
    End Function

    ''' <summary>
    ''' Writes one app in text form with a fixed header and [End] marker, replacing any existing
    ''' file. Save function 0 means no locking or status bar, and without error handling any failure
    ''' reaches the caller.
    ''' </summary>
    Private Sub SaveAppToEngFile(ByVal Filename As String, ByVal mApp As ATVApp)
        Dim iFile As Short

        If MyDir(Filename, vbNormal) <> "" Then Kill(Filename)
        iFile = CShort(FreeFile())
        FileOpen(iFile, Filename, OpenMode.Output)
        WriteLine(iFile, "DO NOT MODIFY THE FILE!!!!!!")
        WriteLine(iFile, "AspenTech/JALDEVIK")
        SaveSingleApp(iFile, mApp, 0, True)
        WriteLine(iFile, "[End]", "", "", "", 0, 0)
        FileClose(iFile)
    End Sub

    ''' <summary>
    ''' Binary layout: a 32-character header record, one block per app except UTILITIES from
    ''' SaveSingleAppToBJBFile, then a 32-character "EndFile" record. The .BJB and .BFD names swap
    ''' the last three characters of Filename. Unlike SaveApp, the BFD document is saved whenever it
    ''' exists, whatever its size.
    ''' </summary>
    Private Sub SaveAppToBJBFile(ByVal Filename As String)
        If mcolApp.Count = 0 Then Exit Sub

        Dim sBJBFileName As String = Mid(Filename, 1, Len(Filename) - 3) & "BJB"
        Dim sBFDFileName As String = Mid(Filename, 1, Len(Filename) - 3) & "BFD"
        Dim iFile As Short
        Dim mApp As ATVApp
        Dim sHeader As String

        If MyDir(sBJBFileName, vbNormal) <> "" Then Kill(sBJBFileName)
        If MyDir(sBFDFileName, vbNormal) <> "" Then Kill(sBFDFileName)

        iFile = CShort(FreeFile())
        FileOpen(iFile, sBJBFileName, OpenMode.Binary)
        sHeader = Space(32)
        sHeader = LSet("AspenTech/EDR", 32)
        FilePut(iFile, sHeader)
        For Each mApp In mcolApp.Values
            If mApp.Name <> "UTILITIES" Then
                SaveSingleAppToBJBFile(sBJBFileName, iFile, mApp)
                If Not mApp.BFDDoc Is Nothing Then mApp.BFDDoc.SaveDocument(sBFDFileName)
            End If
        Next
        sHeader = Space(32)
        sHeader = LSet("EndFile", 32)
        FilePut(iFile, sHeader)
        FileClose(iFile)
    End Sub

    ''' <summary>
    ''' Each call writes a fresh, uniquely named BJB file in mTempPath, prefixed with the first two
    ''' characters of the app name, and records it in the app's RecapFileNames. The name is
    ''' registered before writing and removed if writing fails; a failure retries once, because the
    ''' retry passes False.
    ''' </summary>
    Private Sub SaveFileForRecap(ByVal pApp As ATVApp, Optional ByVal tryAgainIfFailedToSave As Boolean = True)
        Dim iFile As Short
        Dim sFileName As String
        Dim recapFiles As List(Of String)
        Dim sbHeader As New StringBuilder(32)

        recapFiles = pApp.RecapFileNames
        If recapFiles Is Nothing Then recapFiles = New List(Of String)
        sFileName = GetUniqueFileName(mTempPath, Left(pApp.Name, 2), ".BJB")
        recapFiles.Add(sFileName)
        pApp.RecapFileNames = recapFiles
        recapFiles = Nothing

        Try
            iFile = CShort(FreeFile())
            FileOpen(iFile, sFileName, OpenMode.Binary)
            sbHeader.Clear()
            sbHeader.Append("AspenTech/EDR".PadRight(32))
            FilePut(iFile, sbHeader.ToString())
            SaveSingleAppToBJBFile(sFileName, iFile, pApp)
            sbHeader.Clear()
            sbHeader.Append("EndFile".PadRight(32))
            FilePut(iFile, sbHeader.ToString())
            FileClose(iFile)
        Catch ex As Exception
            Try
                FileClose(iFile)
            Catch
            End Try
            pApp.RecapFileNames.Remove(sFileName)
            If tryAgainIfFailedToSave Then SaveFileForRecap(pApp, False)
        End Try

        ' OptItemNum is reset to 0 whether or not the file was saved, and on the retry path both
        ' calls reset it.
        pApp.Scalars("OptItemNum").Value("") = 0.0
    End Sub

End Class
