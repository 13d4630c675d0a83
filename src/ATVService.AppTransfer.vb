' Swaps the data of two streams inside one program, and copies input and result data from one
' loaded program into another. TransferApps does the copying. It looks up both programs in mcolApp
' and copies input scalars and arrays row by row, using the mapping table named after the source
' program. It then copies result values from that program's _RESULT table, runs a pair-specific
' routine in modTransfer, and finally copies thermo containers between the two programs by
' position. The shared field mIsResult is False during the input pass, True during the result
' pass, and reset to False afterwards. SwitchStreams swaps stream containers and stream-indexed
' arrays in place, reading each container's stream number through ThermoInfoStream.
Option Strict Off
Option Explicit On

Imports ATVInterfacesVB

Partial Public Class ATVService
	Implements IATVService
	
	'Specification data members
    '********************************************************************
    '********************************************************************
    Public Sub SwitchStreams(ByVal objApp As ATVInterfacesVB.IATVApp, ByVal Stream1 As Integer, ByVal Stream2 As Integer)
        Dim arlayer, arSpecLayer As ATVArray
        Dim obj, objStream1, objStream2 As Object
        objStream1 = Nothing
        objStream2 = Nothing
        Dim i As Integer
        Dim Stream1Exist As Boolean
        Dim Stream2Exist As Boolean
        Dim VarIndex As Object
        VarIndex = 0
        Dim VarIndex2 As Object
        VarIndex2 = 0
        Dim str1 As String
        Dim tb As DataTable
        Dim dr As DataRow
        Dim objItem As ATVObject

        ' Looks for containers whose names contain COMThermo and match either requested stream;
        ' the scan stops as soon as both streams have one.
        For Each objItem In objApp.Objects
            With objItem
                If objItem.Name.Contains("COMThermo") Then
                    str1 = objItem.Name
                    ' "COMThermoInfo3" gives stream 3; see ThermoInfoStream for lettered names.
                    If ThermoInfoStream(str1) = Stream1 Then
                        objStream1 = objItem
                        VarIndex = i
                        Stream1Exist = True
                    End If
                    If ThermoInfoStream(str1) = Stream2 Then
                        objStream2 = objItem
                        VarIndex2 = i
                        Stream2Exist = True
                    End If
                    If Stream1Exist And Stream2Exist Then Exit For
                End If
            End With
        Next objItem
        ' If either stream has no container, the containers are left as they are, but the array
        ' swaps below still run.
        If Stream1Exist And Stream2Exist Then
            ' Both are removed before either is re-added, so neither new name collides with an old
            ' one. Each value comes back under the other stream's container name.
            objApp.Objects.Remove(objStream1.Name)
            objApp.Objects.Remove(objStream2.Name)
            objApp.Objects.Add(objApp, objStream1.Value, objStream2.Name, "ATVThermoInfo.ATVInfoContainer", False, 0)
            objApp.Objects.Add(objApp, objStream2.Value, objStream1.Name, "ATVThermoInfo.ATVInfoContainer", False, 0)
        End If
        ' Only the Fire program has these five arrays swapped by name; each gets the same third
        ' argument 1 as the table's Array rows.
        If objApp.Name = "Fire" Then
            arlayer = objApp.Arrays("NumberOfCurves")
            arlayer.SwitchStreams(Stream1, Stream2, 1)
            arlayer = objApp.Arrays("NumberOfPointsOnCurve")
            arlayer.SwitchStreams(Stream1, Stream2, 1)
            arlayer = objApp.Arrays("TemperatureRangeOption")
            arlayer.SwitchStreams(Stream1, Stream2, 1)
            arlayer = objApp.Arrays("TemperatureHigh")
            arlayer.SwitchStreams(Stream1, Stream2, 1)
            arlayer = objApp.Arrays("TemperatureLow")
            arlayer.SwitchStreams(Stream1, Stream2, 1)
        End If
        ' Each Properties row whose DataType is Array, Array2 or Array3 names an array to swap,
        ' and the trailing digit (1 for plain Array) is passed as the third argument; rows of any
        ' other type are ignored.
        tb = GetJaldeVikDataBaseTable("Properties")
        For Each dr In tb.Rows
            Select Case dr("DataType")
                Case "Array"
                    arlayer = objApp.Arrays(dr("Name"))
                    arlayer.SwitchStreams(Stream1, Stream2, 1)
                Case "Array2"
                    arlayer = objApp.Arrays(dr("Name"))
                    arlayer.SwitchStreams(Stream1, Stream2, 2)
                Case "Array3"
                    arlayer = objApp.Arrays(dr("Name"))
                    arlayer.SwitchStreams(Stream1, Stream2, 3)
            End Select
        Next dr
    End Sub
    '********************************************************************
    ' Stream number of a thermo container: "COMThermoInfo" is 13 characters, so "COMThermoInfo3"
    ' gives 3. Tasc and Acol containers are lettered (InitializeThermoInfo) and follow their
    ' property aliases: HS and TS are stream 1, CS and OT stream 2.
    Private Function ThermoInfoStream(ByVal Name As String) As Integer
        ' Mid from position 14 returns the text after the 13-character prefix, or an empty string
        ' for a shorter name.
        Select Case Mid(Name, 14)
            Case "HS", "TS" : Return 1
            Case "CS", "OT" : Return 2
        End Select
        ' Val reads leading digits only, so "12" gives 12 and an empty or non-numeric suffix gives
        ' 0.
        Return Val(Mid(Name, 14))
    End Function
    '********************************************************************
    Function CloseMessageWindow() As Integer
        Dim obj As System.Windows.Forms.Form
        Dim i As Integer
        ' Walks OpenForms from the end because Close can remove a form from the collection; a
        ' forward loop would shift later forms down and skip some.
        For i = System.Windows.Forms.Application.OpenForms.Count - 1 To 0 Step -1
            obj = System.Windows.Forms.Application.OpenForms(i)
            If TypeName(obj) = "frmMsgWnd" Then obj.Close()
        Next i
    End Function
    '********************************************************************
    Private Function UserCustomDBFilesLocation(ByRef pApp As ATVApp) As Integer
        ' Only these six programs receive the main form's custom database location, and only when
        ' a main form exists and the program has the UserCustomDBFilesLocation scalar; otherwise
        ' nothing changes.
        Select Case pApp.Name
            Case "Tasc", "Acol", "Aple", "Fire", "PlateFin", "CoilWound"
                If mMainForm IsNot Nothing Then
                    If pApp.Scalars("UserCustomDBFilesLocation") IsNot Nothing Then
                        pApp.Scalars("UserCustomDBFilesLocation").szValue = CStr(mMainForm.UserCustomDBFilesLocation)
                    End If
                End If
        End Select
    End Function
    '********************************************************************
    Private Sub TransferApps(ByRef FromApp As String, ByRef ToApp As String, Optional ByRef ResultOnly As Boolean = False, Optional ByRef DoCheck As Boolean = True, Optional ByRef SetSourceToUser As Boolean = False)
        Dim TableName As String
        Dim tb As DataTable
        Dim dr As DataRow
        Dim Apps(1) As ATVApp
        Dim arlayer As ATVArray
        Dim scAlayer As ATVScalar
        Dim str1, StrTemp As String
        Dim i As Integer
        Dim t As Integer
        Dim CopyList As List(Of String)
        Dim TransferdByColumn As Boolean
        Dim j As Short
        Dim SetSourceToUserFlg As Boolean
        Dim objFrom, objTo As ATVObject

        ' The caller's SetSourceToUser is kept here and written back at the end; because the ByRef
        ' parameter is forced to True next, every copy call in between receives True whatever the
        ' caller passed.
        SetSourceToUserFlg = SetSourceToUser
        ' By default the service will set source app data to user value!!!
        SetSourceToUser = True

        ' Check the flow direction for tube and plate sides
        ' Both programs must be loaded; otherwise there is nothing to transfer.
        If Not mcolApp.ContainsKey(FromApp) OrElse Not mcolApp.ContainsKey(ToApp) Then Exit Sub
        Apps(0) = mcolApp.Item(FromApp)
        Apps(1) = mcolApp.Item(ToApp)
        ' For Acol to Aple or Tasc, a TempInTS below TempOutTS marks the input copy as swapped:
        ' targets ending in (1) go to (2) and the reverse. Every other pair copies straight.
        If FromApp = "Acol" And ToApp = "Aple" Then
            If Apps(0).Scalars("TempInTS").Value("") < Apps(0).Scalars("TempOutTS").Value("") Then
                TransferdByColumn = True
            Else
                TransferdByColumn = False
            End If
        ElseIf FromApp = "Acol" And ToApp = "Tasc" Then
            If Apps(0).Scalars("TempInTS").Value("") < Apps(0).Scalars("TempOutTS").Value("") Then
                TransferdByColumn = True
            Else
                TransferdByColumn = False
            End If
        Else
            TransferdByColumn = False
        End If
        ' ResultOnly skips this whole input pass; the result pass below always runs.
        If Not ResultOnly Then
            ' Populate the Input Tables first
            mIsResult = False
            ' -------------------------------------------------------------------------------------
            ' Special treatment for Contran: Currently, Contran does not register a separate 
            ' entry for its input variables in the database table. Therefore, it will
            ' use the Hetran Input variables
            If FromApp = "Contran" Then
                TableName = "Hetran"
            Else
                TableName = FromApp
            End If
            ' -------------------------------------------------------------------------------------
            ' Populate based on the beta version "BJAC2.mdb" database
            Try
                ' Each row gives a source variable in Name, its kind in DataType, and its targets
                ' as a semicolon-separated list in a column named after the destination program;
                ' rows with no targets are skipped.
                tb = GetJaldeVikDataBaseTable(TableName)
                For Each dr In tb.Rows

                    ' Special treatment for Hetran -> Contran
                    If FromApp = "Hetran" And ToApp = "Contran" Then
                        str1 = dr("Name")
                        ' Contran and Hetran have the same geometry sheet variables
                    ElseIf FromApp = "Contran" And ToApp = "Contran" Then
                        str1 = TrimNull(dr("Hetran"), "")
                    Else
                        str1 = TrimNull(dr.Item(ToApp), "")
                    End If
                    If str1 = "" Then Continue For
                    CopyList = ParseString(str1, ";")
                    ' Any DataType other than Scalar is treated as an array and handed to
                    ' CopyArrayData together with that DataType.
                    If dr("DataType") <> "Scalar" Then
                        arlayer = Apps(0).Arrays(dr("Name"))
                        For j = 0 To CopyList.Count - 1
                            If TransferdByColumn Then
                                ' With the swap on, a target X(1) is cut after its first "(" to X(
                                ' and given 2), giving X(2); names with neither suffix are copied
                                ' unchanged.
                                If InStr(CopyList.Item(j), "(1)") Then
                                    CopyArrayData(arlayer, Apps(1), Mid(CopyList.Item(j), 1, InStr(CopyList.Item(j), "(")) & "2)", dr.Item("DataType"), SetSourceToUser)
                                ElseIf InStr(CopyList.Item(j), "(2)") Then
                                    CopyArrayData(arlayer, Apps(1), Mid(CopyList.Item(j), 1, InStr(CopyList.Item(j), "(")) & "1)", dr.Item("DataType"), SetSourceToUser)
                                Else
                                    CopyArrayData(arlayer, Apps(1), CopyList.Item(j), dr.Item("DataType"), SetSourceToUser)
                                End If
                            Else
                                CopyArrayData(arlayer, Apps(1), CopyList.Item(j), dr.Item("DataType"), SetSourceToUser)
                            End If
                        Next
                    Else
                        scAlayer = Apps(0).Scalars(dr("Name"))
                        ' Scalars whose source value is empty are not copied, so they never
                        ' overwrite a target value.
                        If Not String.IsNullOrEmpty(scAlayer.szValue) Then
                            For j = 0 To CopyList.Count - 1
                                If TransferdByColumn Then
                                    If InStr(CopyList.Item(j), "(1)") Then
                                        CopyScalarData(scAlayer, Apps(1), Mid(CopyList.Item(j), 1, InStr(CopyList.Item(j), "(")) & "2)", SetSourceToUser)
                                    ElseIf InStr(CopyList.Item(j), "(2)") Then
                                        CopyScalarData(scAlayer, Apps(1), Mid(CopyList.Item(j), 1, InStr(CopyList.Item(j), "(")) & "1)", SetSourceToUser)
                                    Else
                                        CopyScalarData(scAlayer, Apps(1), CopyList.Item(j), SetSourceToUser)
                                    End If
                                Else
                                    CopyScalarData(scAlayer, Apps(1), CopyList.Item(j), SetSourceToUser)
                                End If
                            Next
                        End If
                    End If
                Next dr

                ' Special treatment for exchangers' spec page
                If FromApp = "Tasc" Or FromApp = "Aple" Or FromApp = "Acol" Or FromApp = "Fire" Or
                    FromApp = "PlateFin" Then
                    ' Spec-page variables of these five source programs go through
                    ' TransferPropertyVariables, which gets the same swap flag as the rows above.
                    Call TransferPropertyVariables(FromApp, ToApp, TransferdByColumn, SetSourceToUser)
                End If

                ' CheckData on the target runs only when DoCheck is set; TransferDataNoChecking
                ' turns it off.
                If DoCheck Then
                    Apps(1).CheckData(False)
                End If
            Catch ex As Exception
                ' An exception shows its message and abandons the remaining input rows and the
                ' spec-page copy, but the result pass still runs.
                MsgBox(ex.Message, , "Aspen EDR")
            End Try
        End If

        ' Also populate the Results Tables
        Try
            ' -------------------------------------------------------------------------------------
            ' Special treatment for Contran: Currently, Contran does not register a separate
            ' entry for its results in the database table. Therefore, it will
            ' use the Hetran Input variables
            If FromApp = "Contran" Then
                TableName = "Hetran_RESULT"
            Else
                TableName = FromApp & "_RESULT"
            End If

            ' mIsResult stays True for the whole result pass and is cleared after it.
            mIsResult = True

            ' Any error in this pass ends it silently: the empty Catch drops the exception and the
            ' remaining result rows.
            tb = GetJaldeVikDataBaseTable(TableName)
            For Each dr In tb.Rows

                ' Special treatment for Hetran -> Contran
                If FromApp = "Hetran" And ToApp = "Contran" Then
                    ' For Hetran to Contran the result target is the source name with an R_
                    ' prefix, so a row named X goes to R_X.
                    str1 = "R_" & dr("Name")
                    ' Contran and Hetran have the same geometry sheet variables
                ElseIf FromApp = "Contran" And ToApp = "Contran" Then
                    str1 = TrimNull(dr("Hetran"), "")
                Else
                    str1 = TrimNull(dr.Item(ToApp), "")
                End If
                If str1 = "" Then Continue For
                CopyList = ParseString(str1, ";")
                If dr("DataType") <> "Scalar" Then
                    arlayer = Apps(0).ResultArrays(dr("Name"))
                    ' For Teams to Teams, arFlgHubLenhA-AD is not copied unless the source DesCode
                    ' is 3.
                    If (FromApp = "Teams" And ToApp = "Teams" AndAlso (arlayer.Name = "arFlgHubLenhA-AD" And GetAppByName(FromApp).Scalars("DesCode").szValue <> "3")) Then
                        ' Teams geometry disabling two variables for ACT2 and ACT3 only
                        ' arFlgHubLenhA, arFlgHubLenhE
                        Continue For
                    End If
                    For j = 0 To CopyList.Count - 1

                        ' Result copies never apply the (1)/(2) swap used for inputs.
                        CopyArrayData(arlayer, Apps(1), CopyList.Item(j), dr.Item("DataType"), SetSourceToUser)
                    Next
                Else
                    scAlayer = Apps(0).ResultScalars(dr("Name"))
                    If Not String.IsNullOrEmpty(scAlayer.szValue) Then
                        For j = 0 To CopyList.Count - 1
                            CopyScalarData(scAlayer, Apps(1), CopyList.Item(j), SetSourceToUser)
                        Next
                    End If
                End If
            Next dr
        Catch
        End Try

        ' Restores the caller's flag, then marks the target modified and has its browser recheck,
        ' if it has one.
        SetSourceToUser = SetSourceToUserFlg
        Apps(1).IsDirty = True
        ' -------------------------------------------------------------------------------------
        mIsResult = False
        ' -------------------------------------------------------------------------------------
        If Apps(1).ATVBrowser IsNot Nothing Then
            Apps(1).ATVBrowser.CCCheck()
        End If

        ' These routines take the target first and the source second, and run after the
        ' table-driven copy and the browser check.
        If (FromApp = "Aerotran" And ToApp = "Acol") Then
            modTransfer.TransferAerotranToAcol(Me, Apps(1), Apps(0), DoCheck)
        ElseIf (FromApp = "Hetran" And ToApp = "Tasc") Then
            modTransfer.TransferHetranToTasc(Me, Apps(1), Apps(0), DoCheck)
        ElseIf (FromApp = "Contran" And ToApp = "Tasc") Then
            modTransfer.TransferHetranToTasc(Me, Apps(1), Apps(0), DoCheck)
        ElseIf (FromApp = "Acol" And ToApp = "Tasc") Then
            modTransfer.TransferAcolToTasc(Me, Apps(1), Apps(0), DoCheck)

        ElseIf (FromApp = "Acol" And ToApp = "Aple") Then
            modTransfer.TransferAcolToPlate(Me, Apps(1), Apps(0), DoCheck)
        ElseIf (FromApp = "Aple" And ToApp = "Tasc") Then
            modTransfer.TransferPlateToTasc(Me, Apps(1), Apps(0), DoCheck)
        ElseIf (FromApp = "Aple" And ToApp = "Acol") Then
            modTransfer.TransferPlateToAcol(Me, Apps(1), Apps(0), DoCheck)
        End If


        ' Transfer Thermo streams by orientation
        ' ----------------------------------------------
        If FromApp = "Acol" And ToApp = "Aple" Then
            If Apps(0).Scalars("TempInTS").Value("") < Apps(0).Scalars("TempOutTS").Value("") Then
                TransferdByColumn = False
            Else
                TransferdByColumn = True
            End If
        ElseIf FromApp = "Acol" And ToApp = "Tasc" Then
            If Apps(0).Scalars("TempInTS").Value("") < Apps(0).Scalars("TempOutTS").Value("") Then
                TransferdByColumn = True
            Else
                TransferdByColumn = False
            End If
        ElseIf FromApp = "Tasc" And ToApp = "Aple" Then
            TransferdByColumn = True
        ElseIf FromApp = "Aple" And ToApp = "Tasc" Then
            TransferdByColumn = True
        Else
            TransferdByColumn = False
        End If
        ' i numbers source thermo containers and t target ones, both from 1 in collection order.
        ' Unswapped, container n goes to target n; swapped, it goes to the first target whose
        ' number differs from n, so with two each, 1 goes to 2 and 2 goes to 1. A source with no
        ' matching target is not copied.
        i = 0
        For Each objFrom In Apps(0).Objects
            If objFrom.VType = "ATVThermoInfo.ATVInfoContainer" Then
                i = i + 1
                t = 0
                For Each objTo In Apps(1).Objects
                    If objTo.VType = "ATVThermoInfo.ATVInfoContainer" Then
                        t = t + 1
                        If Not TransferdByColumn And i = t Or TransferdByColumn And i <> t Then
                            Dim str As String
                            ' The whole container is copied by serialising the source to XML and
                            ' loading that text into the target.
                            str = objFrom.SaveToXMLString
                            objTo.LoadFromXMLString(str)
                            Exit For
                        End If
                    End If
                Next objTo
            End If
        Next objFrom
    End Sub
    '********************************************************************
    Public Sub TransferDataNoChecking(ByRef FromApp As String, ByRef ToApp As String, Optional ByRef ResultOnly As Boolean = False)
        ' Runs a full transfer with target checking off; the False passed for SetSourceToUser is
        ' only restored at the end, so the copies still receive True.
        Call TransferApps(FromApp, ToApp, ResultOnly, False, False)
    End Sub
    '********************************************************************
    '********************************************************************
End Class
