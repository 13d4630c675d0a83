' Tears down an ATVApp instance and provides field checks used by input validation. Destroy runs
' once: it detaches controls, releases COM and OLE objects, deletes temporary and recap files, and
' then drops references. Its steps are ordered so that later ones can still read mObjects,
' mScalars and mService before those are cleared near the end. CCheck, IsSet and IsEmpty each take
' up to eight variable names and resolve each name first among the scalars and then among the
' arrays, through CheckOne, IsOneSet or IsEmptyOne. A name found in neither raises a message box.
' CCheck and IsSet also write each field's Status back, so calling them changes display state as
' well as answering.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Windows
Imports BelneLia.EDR
Imports BelneLia.EDR.Resources
Imports BelneLia.HtmlHelp
Imports VB = Microsoft.VisualBasic
Imports AtVmessage
Imports ATVInterfacesVB
Imports SLMErrorDialog
Imports DataModelManagement


Partial Public Class ATVApp
    Implements ATVINTERFACESLib.ATVPersistence

#Region "Class Members"



#End Region

#Region "Destroy the ATVApp object, set all object variables to Nothing"
    Public Sub Destroy()

        ' The flag makes Destroy idempotent, so a second call returns at once instead of releasing
        ' COM objects or deleting files twice.
        If mIsDestroyed Then
            Return
        End If
        mIsDestroyed = True

        Dim nIndex As Short
        Dim lObj As Object
        Dim strFileName As String
        Dim oRecapFile As String
        Dim strTemp As String
        Dim obj As ATVObject

        ' For each of the seven variable collections, the Finalized check skips collections
        ' already torn down, and clearing Controls detaches the child controls of every variable's
        ' control before the collections are dropped below.
        If Not (mScalars Is Nothing) AndAlso Not mScalars.Finalized Then
            For Each scalar As ATVScalar In mScalars
                If Not scalar.Control Is Nothing Then
                    If scalar.Control.Controls IsNot Nothing Then
                        Call scalar.Control.Controls.Clear()
                    End If
                End If
            Next
        End If

        If Not (mResultScalars Is Nothing) AndAlso Not mResultScalars.Finalized Then
            For Each scalar As ATVScalar In mResultScalars
                If Not scalar.Control Is Nothing Then
                    If scalar.Control.Controls IsNot Nothing Then
                        Call scalar.Control.Controls.Clear()
                    End If
                End If
            Next
        End If

        If Not (mTempScalars Is Nothing) AndAlso Not mTempScalars.Finalized Then
            For Each scalar As ATVScalar In mTempScalars
                If Not scalar.Control Is Nothing Then
                    If scalar.Control.Controls IsNot Nothing Then
                        Call scalar.Control.Controls.Clear()
                    End If
                End If
            Next
        End If

        If Not (mArrays Is Nothing) AndAlso Not mArrays.Finalized Then
            For Each _array As ATVArray In mArrays
                If Not _array.Control Is Nothing Then
                    If _array.Control.Controls IsNot Nothing Then
                        Call _array.Control.Controls.Clear()
                    End If
                End If
            Next
        End If

        If Not (mResultArrays Is Nothing) AndAlso Not mResultArrays.Finalized Then
            For Each _array As ATVArray In mResultArrays
                If Not _array.Control Is Nothing Then
                    If _array.Control.Controls IsNot Nothing Then
                        Call _array.Control.Controls.Clear()
                    End If
                End If
            Next
        End If

        If Not (mTempArrays Is Nothing) AndAlso Not mTempArrays.Finalized Then
            For Each _array As ATVArray In mTempArrays
                If Not _array.Control Is Nothing Then
                    If _array.Control.Controls IsNot Nothing Then
                        Call _array.Control.Controls.Clear()
                    End If
                End If
            Next
        End If

        If Not (mRecapArrays Is Nothing) AndAlso Not mRecapArrays.Finalized Then
            For Each _array As ATVArray In mRecapArrays
                If Not _array.Control Is Nothing Then
                    If _array.Control.Controls IsNot Nothing Then
                        Call _array.Control.Controls.Clear()
                    End If
                End If
            Next
        End If

        ' Each browser is unloaded through its Parent, since the loop variable is late-bound
        ' Object.
        If Not (mBrowsers Is Nothing) Then
            For Each lObj In mBrowsers
                Call lObj.Parent.UnloadControl()
            Next
        End If

        If Not (mVarExplorer Is Nothing) Then
            'The VariableExplorer must remain in EDRGlobal.
            'Else we run into Reference Problems, because of the included Windows Reference,
            'that would come with the VariableExplorer; so please dont move it to avoid load issues!

            Try
                mVarExplorer.close()
                mVarExplorer = Nothing
            Catch ' ignore any error
                mVarExplorer = Nothing
            End Try
        End If

        ' -- If the OLE server was started as automation server release

        If Not (mExcelApp Is Nothing) Then
            ' Errors from the remote macro call or from ClearExcel are swallowed so that shutdown
            ' always continues with the remaining cleanup.
            Try
                '  VB binary protects module from being seen by other applications
                '  but we can call those functions via OLE
                mExcelApp.Run("ReleaseBjacObjects") ' stop OLE server if started as automation server
                ClearExcel()
            Catch
            End Try
        End If

        If Not (mObjects Is Nothing) Then
            ' This enumerates Objects.ObjectDictionary, guarded by mObjects, and only entries
            ' whose key contains COMThermoInfo are cast and cleaned up. A failed cast or cleanup
            ' is ignored per entry.
            For Each kvp As KeyValuePair(Of String, ATVInterfacesVB.IATVObjectVB) In Objects.ObjectDictionary
                If kvp.Key.Contains("COMThermoInfo") Then
                    Try
                        CType(kvp.Value.Value, BelneLia.EDR.ATVThermoInfo.ATVInfoContainer).CleanUp()
                    Catch ex As Exception
                        'ignore errors
                    End Try
                End If
            Next
        End If

        If Not (mService Is Nothing) Then
            ' This must run before mService is cleared further down, and mService is also still
            ' needed for the engine-sharing check.
            mService.DeleteTempFiles(Me)
        End If

        If Not (mRecapFileNames Is Nothing) Then
            For Each oRecapFile In mRecapFileNames
                ' The "<EMPTY>" marker is skipped. For each real recap file, the file itself and
                ' two siblings are deleted. Each sibling name is built by replacing the last three
                ' characters, so "a.xyz" also removes "a.BFD" and "a.xml".
                If oRecapFile <> "<EMPTY>" Then
                    strFileName = oRecapFile
                    Call KillFile(strFileName)
                    strFileName = VB.Left(oRecapFile, VB.Len(oRecapFile) - 3) & "BFD"
                    Call KillFile(strFileName)
                    strFileName = VB.Left(oRecapFile, VB.Len(oRecapFile) - 3) & "xml"
                    Call KillFile(strFileName)
                End If
            Next
        End If

        ' When a WPF Application exists, the two callbacks are cleared asynchronously on its
        ' dispatcher thread. Otherwise they are cleared immediately on the calling thread.
        If Not IsNothing(Application.Current) Then
            Application.Current.Dispatcher.BeginInvoke(Sub()
                                                           CheckDataAction = Nothing
                                                           ForeignAction = Nothing
                                                       End Sub)

        Else
            CheckDataAction = Nothing
            ForeignAction = Nothing
        End If

        Call LogoutApp()

        If Not (mObjAspenProp Is Nothing) Then
            ' Slots 1 to 15 are fully released with FinalReleaseComObject and then emptied,
            ' whether or not they held an object.
            For nIndex = 1 To 15
                If Not (mObjAspenProp(nIndex) Is Nothing) Then
                    Call Marshal.FinalReleaseComObject(mObjAspenProp(nIndex))
                End If
                mObjAspenProp(nIndex) = Nothing
            Next
        End If
        m_APropInterface = Nothing

        ' This loop still reads mObjects and mScalars, so it has to stay before those references
        ' are set to Nothing below. Any error for one object is swallowed and the loop moves on.
        For Each obj In mObjects
            Try
                If InStr(obj.Name, "AspenProperties") Then
                    strTemp = obj.Value.GetProperty("Filename")
                    ' AspenPropertySelection picks which property files are cleaned up. Value 1
                    ' deletes the backup named by the object's Filename and then removes related
                    ' files. Value 2 only removes related files. Value 3 uses
                    ' AspenReferenceFilename instead. Value 0 handles whichever extensions the
                    ' Filename contains.
                    If mScalars("AspenPropertySelection").Value = 1 Then
                        If strTemp <> "" And InStr(LCase(strTemp), ".aprbkp") <> 0 Then
                            If Dir(strTemp) <> "" Then
                                Call Kill(strTemp)
                            End If
                            ' This strips the seven characters of ".aprbkp", so "C:\w\case.aprbkp"
                            ' becomes "C:\w\case" before it is passed as the base name.
                            strTemp = Mid(strTemp, 1, Len(strTemp) - 7)
                            Call DestroyUnwantedAspenPropertiesFiles(strTemp, True)
                        End If
                    ElseIf mScalars("AspenPropertySelection").Value = 2 Then
                        If strTemp <> "" And InStr(LCase(strTemp), ".aprbkp") <> 0 Then
                            strTemp = Mid(strTemp, 1, Len(strTemp) - 7)
                            Call DestroyUnwantedAspenPropertiesFiles(strTemp, True)
                        End If
                    ElseIf mScalars("AspenPropertySelection").Value = 3 Then
                        strTemp = mScalars("AspenReferenceFilename").szValue
                        ' Both extensions are accepted here, and the strip length matches each
                        ' one: 7 characters for ".aprpdf" and 6 for ".appdf". The True/False
                        ' argument differs from the backup case.
                        If strTemp <> "" And (InStr(LCase(strTemp), ".aprpdf") <> 0 Or InStr(LCase(strTemp), ".appdf") <> 0) Then
                            If InStr(LCase(strTemp), ".aprpdf") Then
                                strTemp = Mid(strTemp, 1, Len(strTemp) - 7)
                            End If
                            If InStr(LCase(strTemp), ".appdf") Then
                                strTemp = Mid(strTemp, 1, Len(strTemp) - 6)
                            End If
                            Call DestroyUnwantedAspenPropertiesFiles(strTemp, False)
                        End If
                    ElseIf mScalars("AspenPropertySelection").Value = 0 Then
                        strTemp = obj.Value.GetProperty("Filename")
                        If strTemp <> "" Then
                            ' The three extension tests run one after another on strTemp, so each
                            ' later test sees the name already shortened by an earlier match.
                            If InStr(LCase(strTemp), ".aprbkp") Then
                                strTemp = Mid(strTemp, 1, Len(strTemp) - 7)
                                Call DestroyUnwantedAspenPropertiesFiles(strTemp, True)
                            End If
                            If InStr(LCase(strTemp), ".aprpdf") Then
                                strTemp = Mid(strTemp, 1, Len(strTemp) - 7)
                                Call DestroyUnwantedAspenPropertiesFiles(strTemp, False)
                            End If
                            If InStr(LCase(strTemp), ".appdf") Then
                                strTemp = Mid(strTemp, 1, Len(strTemp) - 6)
                                Call DestroyUnwantedAspenPropertiesFiles(strTemp, False)
                            End If
                        End If
                    End If

                End If
                obj = Nothing
            Catch
                'ignore any error
            End Try
        Next

        mPrintNodes = Nothing
        mRecapFileNames = Nothing
        mScalars = Nothing
        mArrays = Nothing
        mResultScalars = Nothing
        mResultArrays = Nothing
        mTempScalars = Nothing
        mTempArrays = Nothing
        mRecapArrays = Nothing
        mBrowsers = Nothing
        mCrntBrowser = Nothing
        mMDIForm = Nothing
        mBFDDoc = Nothing
        mMainForm = Nothing
        mDrawingNames = Nothing
        mObjects = Nothing

        ' The engine is shared by the apps named "Teams" and "Teamsc". It is shut down and
        ' disposed only when the sibling app is no longer registered with the service. In every
        ' case this instance drops its own reference.
        If Not (m_Engine Is Nothing) Then
            Dim dispose As Boolean = False
            If Name = "Teamsc" Then
                If mService.GetAppByName("Teams") Is Nothing Then
                    dispose = True
                End If
            Else
                If mService.GetAppByName("Teamsc") Is Nothing Then
                    dispose = True
                End If
            End If
            If dispose Then
                m_Engine.Shutdown()
                CType(m_Engine, IDisposable).Dispose()
            End If
        End If

        m_Engine = Nothing

        ' The service reference is cleared only after its last use in the engine-sharing check
        ' above.
        mService = Nothing

        If Not (mAspenContextObject Is Nothing) Then
            Call Marshal.FinalReleaseComObject(mAspenContextObject)
            mAspenContextObject = Nothing
        End If

        RunFinishedEvent = Nothing

    End Sub

#End Region

#Region "KillFile"

    Private Sub KillFile(fileName As String)
        Dim nEDRFile As Integer
        Dim e As Exception
        nEDRFile = FreeFile()

        Try
            ' Passing ReadOnly, Hidden and System to Dir lets the existence test find files with
            ' those attributes too. Any error from Kill is captured and ignored, so a missing or
            ' locked file never stops the caller.
            If Dir(fileName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System) <> "" Then
                Call Kill(fileName)
            End If
        Catch ex As Exception
            e = ex
            'ignore any errors
        End Try
    End Sub
#End Region

#Region "Check"
    ''' <summary>
    ''' When NumMustBeTrue is 100, the call sets input status for the dependent fields Var2 to Var8
    ''' based on Var1's rows. Otherwise it counts fields whose status is above zero and compares
    ''' that count with NumMustBeTrue. Names must be given without gaps, because every loop stops at
    ''' the first unfilled slot.
    ''' </summary>
    Public Sub CCheck(NumMustBeTrue As Short, Var1 As String, Optional Var2 As String = "", Optional Var3 As String = "", Optional Var4 As String = "", Optional Var5 As String = "", Optional Var6 As String = "", Optional Var7 As String = "", Optional Var8 As String = "")
        'Retrieve input variables and fill array Dat with pointers to them
        Dim anOK As Short
        Dim Dat(8) As Object
        Dim inputStatus(8) As Short
        Dim i As Short
        Dim nRow As Short
        Dim nDatFilled As Short
        Dim bDoCheck As Boolean

        anOK = 0
        ' Slot 0 of Dat is unused. An unknown name makes CheckOne return False, which aborts the
        ' whole check after the message box, with no Status changed.
        If Not (CheckOne(Var1, Dat(1), anOK)) Then Return
        If Not (CheckOne(Var2, Dat(2), anOK)) Then Return
        If Not (CheckOne(Var3, Dat(3), anOK)) Then Return
        If Not (CheckOne(Var4, Dat(4), anOK)) Then Return
        If Not (CheckOne(Var5, Dat(5), anOK)) Then Return
        If Not (CheckOne(Var6, Dat(6), anOK)) Then Return
        If Not (CheckOne(Var7, Dat(7), anOK)) Then Return
        If Not (CheckOne(Var8, Dat(8), anOK)) Then Return

        If NumMustBeTrue = 100 Then '100 indicates that all fields must be input

            'At this point, all variables have been filled.  If all fields must be input,
            'check to see if they are, and set status fields accordingly

            ' -- Prevent check message from being redisplayed for every cell update
            ' -- when changing fields from non-input to inputs
            bDoCheck = mDoCheck
            mDoCheck = False

            'Mark fields as Input or not (must be ones in list and not the first blank one)

            For i = 2 To 8
                If Dat(i) Is Nothing Then
                    Exit For
                End If

                ' Each dependent field starts as input (1) and is downgraded to 0 below if it has
                ' a blank row.
                inputStatus(i) = 1
            Next i

            'Change to no input if an empty field is found
            '(ignore if first empty field)

            nDatFilled = Dat(1).GetNonEmptySize()

            ' Only rows where Var1 has a value are examined. If Var1 has 3 non-empty rows and Var2
            ' is blank in row 2, Var2's status becomes 0.
            For nRow = 1 To nDatFilled 'Could start with 2, but want to perform loop guard. . .

                If Dat(1).szValues(nRow) <> "" Then
                    For i = 2 To 8
                        If Dat(i) Is Nothing Then
                            Exit For
                        End If

                        If Dat(i).szValues(nRow) = "" Then
                            inputStatus(i) = False
                        End If
                    Next i
                End If
            Next nRow

            mDoCheck = bDoCheck

            For i = 2 To 8
                If Dat(i) Is Nothing Then
                    Exit For
                End If

                Dat(i).Status = inputStatus(i)
            Next i
        Else
            ' For example, with NumMustBeTrue = 2 and three names of which two have status above
            ' zero, anOK is 2. The count is not below the requirement, so all three fields get
            ' Status 1. If only one is set, each field gets its own status back instead.
            If anOK < NumMustBeTrue Then
                For i = 1 To 8
                    If Dat(i) Is Nothing Then
                        Exit For
                    End If

                    Dat(i).Status = Dat(i).GetFieldStatus
                Next i
            Else
                For i = 1 To 8
                    If Dat(i) Is Nothing Then
                        Return
                    End If
                    Dat(i).Status = 1
                Next
            End If
        End If
    End Sub
#End Region

#Region "IsSet, et.al."

    ''' <summary>
    ''' Returns True for a blank name. An unknown name returns False after the message. A known
    ''' field has its Status refreshed from GetFieldStatus and counts as set when that value is
    ''' non-zero.
    ''' </summary>
    Private Function IsOneSet(ByVal [var] As String) As Boolean

        Dim bIsSet As Boolean
        Dim dInput As ATVScalar
        Dim aInput As ATVArray

        bIsSet = False

        If VB.Len([var]) > 0 Then
            dInput = mScalars([var])
            If dInput Is Nothing Then
                aInput = mArrays([var])
                If aInput Is Nothing Then
                    MsgBox("Variable <" & [var] & "> not found!", MsgBoxStyle.Critical, "Aspen EDR")
                Else
                    aInput.Status = aInput.GetFieldStatus
                    If aInput.GetFieldStatus Then
                        bIsSet = True
                    End If
                End If
            Else
                dInput.Status = dInput.GetFieldStatus
                If dInput.GetFieldStatus Then
                    bIsSet = True
                Else
                    bIsSet = False
                End If
            End If
        Else
            bIsSet = True
            dInput = Nothing
        End If

        Return bIsSet
    End Function


    ''' <summary>
    ''' Returns True when any named field is empty. Checking stops at
    ''' the first empty field. A blank name counts as not empty, and an unknown name counts as empty
    ''' after the message.
    ''' </summary>
    Public Function IsEmpty(ByVal Var1 As String, Optional ByVal Var2 As String = "", Optional ByVal Var3 As String = "", Optional ByVal Var4 As String = "", Optional ByVal Var5 As String = "", Optional ByVal Var6 As String = "", Optional ByVal Var7 As String = "", Optional ByVal Var8 As String = "") As Boolean

        Dim anyEmpty As Boolean

        anyEmpty = True

        If IsEmptyOne(Var1) Then
        ElseIf IsEmptyOne(Var2) Then
        ElseIf IsEmptyOne(Var3) Then
        ElseIf IsEmptyOne(Var4) Then
        ElseIf IsEmptyOne(Var5) Then
        ElseIf IsEmptyOne(Var6) Then
        ElseIf IsEmptyOne(Var7) Then
        ElseIf IsEmptyOne(Var8) Then
        Else
            anyEmpty = False
        End If

        Return anyEmpty
    End Function


    ''' <summary>
    ''' A blank name counts as not empty. An unknown name stays True (empty) after the message.
    ''' Otherwise the answer comes from the scalar's or array's own IsEmpty.
    ''' </summary>
    Private Function IsEmptyOne(ByVal [var] As String) As Boolean
        Dim bIsEmpty As Boolean
        Dim Dat As ATVScalar
        Dim dat2 As ATVArray

        bIsEmpty = True

        If VB.Len([var]) > 0 Then
            Dat = mScalars([var])
            If Dat Is Nothing Then
                dat2 = mArrays([var])
                If dat2 Is Nothing Then
                    MsgBox("Variable <" & [var] & "> not found!", MsgBoxStyle.Critical, "Aspen EDR")
                Else
                    bIsEmpty = dat2.IsEmpty
                End If
            Else
                bIsEmpty = Dat.IsEmpty()
            End If
        Else
            bIsEmpty = False
        End If

        Return bIsEmpty
    End Function

    ''' <summary>
    ''' The non-short-circuit And evaluates all eight names even after one fails, so every known
    ''' field's Status is refreshed and every unknown name is reported. The result is a Boolean
    ''' boxed as Object.
    ''' </summary>
    Public Function IsSet(ByVal Var1 As String, Optional ByVal Var2 As String = "", Optional ByVal Var3 As String = "", Optional ByVal Var4 As String = "", Optional ByVal Var5 As String = "", Optional ByVal Var6 As String = "", Optional ByVal Var7 As String = "", Optional ByVal Var8 As String = "") As Object

        Dim bAllSet As Object
        bAllSet = False

        If IsOneSet(Var1) And IsOneSet(Var2) And IsOneSet(Var3) And IsOneSet(Var4) And IsOneSet(Var5) And IsOneSet(Var6) And IsOneSet(Var7) And IsOneSet(Var8) Then
            bAllSet = True
        End If

        Return bAllSet
    End Function
#End Region

#Region "CheckOne"

    ''' <summary>
    ''' Resolves the name into Dat by reference, trying scalars before arrays, and adds one to nOK
    ''' when the field's status is above zero. It returns False only for an unknown name. A blank
    ''' name yields True with Dat set to Nothing, which marks the end of the list for CCheck.
    ''' </summary>
    Private Function CheckOne(ByVal [var] As String, ByRef Dat As Object, ByRef nOK As Short) As Boolean

        'Function used to help check to see if all cells in list are filled
        ' -- Modifications to ensure valid var object and non-empty string in [var]

        Dim bOk As Boolean

        ' -- only if non-bank
        If VB.Len([var]) > 0 Then

            'Assign to Dat either the scalar or array dat objects, based on [var] name

            Dat = mScalars([var])

            If Dat Is Nothing Then
                Dat = mArrays([var])
                If Dat Is Nothing Then
                    MsgBox("Variable <" & [var] & "> not found!", MsgBoxStyle.Critical, "Aspen EDR")
                    bOk = False
                Else
                    If Dat.GetFieldStatus > 0 Then
                        nOK = nOK + 1
                    End If
                    bOk = True
                End If
            Else
                If Dat.GetFieldStatus > 0 Then
                    nOK = nOK + 1
                End If
                bOk = True
            End If
        Else
            bOk = True
            Dat = Nothing
        End If

        Return bOk

    End Function

#End Region

End Class
