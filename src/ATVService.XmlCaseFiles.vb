Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Linq
Imports BelneLia.EDR.ATVThermoInfo
Imports System.Xml.Linq
Imports BelneLia.EDR.Resources.Localization
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms

Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService


    Private Function SaveXML(ByRef sFileName As String, ByRef BFDFile As String) As String
        Dim objApp As ATVApp
        Dim sXML As String
        Dim xmlDoc As New XmlDocument
        Dim xn As XmlNode
        Dim xe As XmlElement
        Dim signatureText As String

        'Crée un élément racine
        xn = xmlDoc.CreateElement("HTEdata")
        xmlDoc.AppendChild(xn)

        If MainForm Is Nothing Then
            signatureText = "BelneLia/EDR " & VersionPub & " (" & Version & ")"
        Else
            signatureText = "BelneLia/EDR " & mMainForm.GetVersionLong
        End If

        xe = xmlDoc.DocumentElement
        xe.SetAttribute("FileSignature", signatureText)
        xe.SetAttribute("Date", CStr(Today))
        xe.SetAttribute("Time", CStr(TimeOfDay))
        xe.SetAttribute("FileDescription", mFileDescription)

        ' The empty root serialises as a self-closing tag ending in " />". Cutting the last two
        ' characters, trimming the space and adding ">" turns it into an open tag, so each app's
        ' XML can be appended and the element closed with "</HTEdata>" below.
        sXML = xmlDoc.InnerXml.Substring(0, xmlDoc.InnerXml.Length - 2).Trim & ">"


        For Each objApp In mcolApp.Values
            If objApp IsNot Nothing Then
                If objApp.Name <> "UTILITIES" Then
                    'Force the save of the box dimensions to the app object
                    objApp.SaveChange()

                    ' Whatever this clear did is passed to the reset below, so it is reversed once
                    ' this app's XML has been taken.
                    Dim fAspenFilenameVariablesCleared As Boolean = ClearAspenFilenameVariables(objApp)

                    sXML = sXML & CType(objApp, ATVINTERFACESLib.IATVPersistence).SaveToXMLString()
                    'if BFD Document was modified then save the modified BFD to .bfd file
                    If objApp.BFDDoc IsNot Nothing And Not String.IsNullOrEmpty(BFDFile) Then
                        If objApp.BFDDoc.GetDocumentSize > 0 Then
                            objApp.BFDDoc.SaveDocument(BFDFile)
                        End If
                    End If

                    ResetAspenFilenameVariables(objApp, fAspenFilenameVariablesCleared)
                End If
            End If
        Next

        sXML = sXML & "</HTEdata>"


        'write the file only if a file name is provided
        If Not String.IsNullOrEmpty(sFileName) Then
            Try
                Dim stream As New MemoryStream(System.Text.Encoding.Unicode.GetBytes(sXML))
                ' Reparsing the concatenated text means a malformed string throws here, before
                ' Save, so it is never written to disk.
                Dim doc As XDocument = XDocument.Load(stream)

                doc.Save(sFileName)
            Catch ex As Exception
                MsgBox(ex.Message, , "Aspen EDR")
                ' Failure returns the text "False" rather than XML, and Exit Function also skips
                ' saving the user plots and recap.
                SaveXML = CStr(False)
                Exit Function
            End Try
        End If


        'Save User defined plots After the file is saved.
        If mParallelRunMode <> 1 Then
            ' This runs even when no file name was given. It is skipped only in parallel run mode
            ' 1.
            SaveDefaultPlots(UserCustomizedFilesPath & "NORVEMEX_User_Plots.xml")
            SaveRecap(UserCustomizedFilesPath & "NORVEMEX_User_Recap.xml")
        End If

        SaveXML = sXML
    End Function


    Private Function IsValidXmlString(ByVal xml As String) As Boolean
        Try
            System.Xml.XmlConvert.VerifyXmlChars(xml)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub RemoveInvalidXmlChars(ByRef xml As String)
        ' Every character that XmlConvert rejects is dropped, so the string may get shorter.
        Dim ValidXmlchars As Object = xml.Where(Function(ch) System.Xml.XmlConvert.IsXmlChar(ch)).ToArray()
        xml = New String(CType(ValidXmlchars, Char()))
    End Sub

    Private Function LoadXML(ByRef sFileName As String, ByRef Lang As Integer, ByRef GotDesc As Boolean, Optional ByRef XMLString As String = "") As Integer
        Dim sKey As String
        Dim objApp As ATVApp
        Dim rootNode As XElement

        Dim Doc As XDocument
        Dim Reader As XmlReader

        ' An empty file name means the document comes from XMLString instead of a file.
        If sFileName = "" Then
            If Not IsValidXmlString(XMLString) Then
                RemoveInvalidXmlChars(XMLString)
            End If

            Reader = XmlReader.Create(New StringReader(XMLString))
            Doc = XDocument.Load(Reader)

        Else
            Dim myFileString As String = ""
            Try
                ' The text is read first so the catch blocks below can retry on the same string.
                myFileString = File.ReadAllText(sFileName)
                If Not IsValidXmlString(myFileString) Then
                    RemoveInvalidXmlChars(myFileString)

                    Reader = XmlReader.Create(New StringReader(myFileString))
                    Doc = XDocument.Load(Reader)

                Else
                    Doc = XDocument.Load(sFileName)

                End If
            Catch ex As XmlException
                'Strip out "</HTEdata>" and any garbage that may follow it, then try loading again.
                'Otherwise file may fail to load completely.
                Try
                    ' The 10 added to the index is the length of "</HTEdata>", so the closing tag
                    ' is kept and anything after it is dropped. If the tag is missing, IndexOf
                    ' gives -1 and only the first nine characters remain, so the reparse fails and
                    ' is reported below.
                    myFileString = myFileString.Substring(0, myFileString.IndexOf("</HTEdata>") + 10)

                    Reader = XmlReader.Create(New StringReader(myFileString))
                    Doc = XDocument.Load(Reader)

                Catch ex2 As Exception
                    MessageBox.Show("Load XML failed." & vbLf & ex2.Message, "Aspen EDR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ExceptionHelper.Log(ex2, "Aspen EDR", "ATVService::LoadXML", True)
                End Try
            Catch ex As Exception
                MessageBox.Show("General Exception in LoadXML." & vbLf & ex.Message, "Aspen EDR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ExceptionHelper.Log(ex, "Aspen EDR", "ATVService::LoadXML", True)
            End Try
        End If

        If Doc Is Nothing Then Return -1
        rootNode = Doc.Root

        ' A missing attribute gives Nothing, which compares equal to "", so GotDesc is set only
        ' for a non-empty description.
        mFileVersion = rootNode.Attribute("FileSignature")
        mFileDescription = rootNode.Attribute("FileDescription")
        If mFileDescription <> "" Then GotDesc = True

        For Each app As XElement In rootNode.Elements("application")
            sKey = app.Attribute("name").Value

            If sKey = "Acol" Then
                'Remove streamnumber 3 tags if present.
                'Condensing zone will be added after reading in paramters, by GetDefaultProfile.
                app.Descendants().Elements().Where(Function(elem) (elem.Attribute("streamnumber") IsNot Nothing) AndAlso elem.Attribute("streamnumber").Value.Equals("3")).Remove()
            End If

            ' These apps are never loaded. The message appears only in start-up mode 0; in other
            ' modes they are skipped silently.
            If sKey = "Hetran" Or sKey = "Contran" Or sKey = "Aerotran" Or sKey = "ResearchNetwork" Then
                'We are reading an non supported file type.
                If StartUpMode = 0 Then
                    MessageBox.Show(String.Format(BelneLia.EDR.Resources.Localization.ATVDataServer.AppNotSupported, sKey))
                End If
            Else
                If sKey = "Tasc" Or sKey = "Acol" Then
                    'ATVPropHelper::mFieldTypes changes for heat loads value in multistream mode based on the split fraction
                    'When we open the file in split fraction mode we need to disable this code to set expected field types for heat loads
                    Dim tempAttrib As XAttribute = app.Descendants().Attributes().FirstOrDefault(Function(attrib) attrib.Value.Equals("PressureReference"))
                    If tempAttrib Is Nothing Then
                        mOpenedAsMultiStream = False
                    Else
                        mOpenedAsMultiStream = True
                        tempAttrib = Nothing
                    End If
                End If

                Dim iPressure As Short
                mSaveAsNonMultiStream = False

                ' The first uomset element's text is read with Val, so non-numeric text gives 0.
                ' It is only used when a new app has to be created.
                iPressure = Val(app.Elements("uomset")(0).Value)

                'Check to see if it has been opened before..
                objApp = Nothing
                Try
                    If mcolApp.ContainsKey(sKey) Then
                        objApp = mcolApp(sKey)
                    End If
                Catch
                End Try

                If objApp Is Nothing Then
                    objApp = LoadNewApp(sKey, Lang, iPressure)
                End If

                If Not objApp Is Nothing Then
                    Dim sFileVersion As String
                    Dim lastDotPos As Short
                    Dim version2 As Short

                    ' Files without the signature prefix, and 7.0 files, get the default property
                    ' database applied both before and after loading (False, then True).
                    If InStr(mFileVersion, "BelneLia/EDR") = 0 Then
                        SetDefaultPropertyDatabase(objApp, False, 1)
                    Else
                        If InStr(mFileVersion, "BelneLia/EDR 7.0") <> 0 Then


                            lastDotPos = InStrRev(mFileVersion, ".")
                            version2 = Val(Mid(mFileVersion, lastDotPos + 1, Len(mFileVersion) - 1 - lastDotPos))
                            'loading data from older version of file
                            SetDefaultPropertyDatabase(objApp, False, 1)
                        End If
                    End If
                    Dim appPersistence As ATVINTERFACESLib.ATVPersistence
                    'sKey = name of app Hetran or exchanger etc, objApp is the application object, a tool like Hetran
                    appPersistence = CType(mcolApp.Item(sKey), ATVINTERFACESLib.ATVPersistence)
                    'loads the application object from XMLString by reading the saved values and uses default where not exists
                    appPersistence.LoadFromXMLString(CStr(app.ToString))
                    ' Start-up modes 3 and 4 load the data without checking it.
                    If mStartUpMode <> 4 And mStartUpMode <> 3 Then
                        'checks all the loaded data against all the range and compatibility requirements
                        objApp.CheckData(False)
                    End If

                    ' Stream count is set from the loaded data, before the property database and
                    ' fin, conductivity and pressure reference fixes that follow.
                    SetNumberOfStreams(objApp)

                    If InStr(mFileVersion, "BelneLia/EDR") = 0 Then
                        SetDefaultPropertyDatabase(objApp, True, 1)
                    Else
                        If InStr(mFileVersion, "BelneLia/EDR 7.0") <> 0 Then
                            SetDefaultPropertyDatabase(objApp, True, 1)
                        Else
                            'Change old database files to revMinor 1
                            If IsThermalFileAndOlderThanV88(mFileVersion, sKey) Then
                                SetPropertyDatabaseIfDefault(objApp, 1)
                            End If
                        End If
                    End If

                    If sKey = "PlateFin" Then
                        SetFinDatabank(objApp)
                    ElseIf sKey = "CoilWound" Then
                        ResolveThCond(objApp)
                    End If

                    FixPressureReference(objApp)

                End If
            End If
        Next
        Return 0
    End Function


    Public Sub SetApp(ByRef myApp As ATVInterfacesVB.IATVApp)
        Dim objApp As ATVApp
        Dim LayoutXML As String
        Dim oSource As ATVINTERFACESLib.ATVPersistence
        Dim oTarget As ATVINTERFACESLib.ATVPersistence
        Dim ResultScalar As ATVScalar
        Dim InputScalar As ATVScalar
        Dim ResultArray As ATVArray
        Dim InputArray As ATVArray
        Dim oResult As ATVInterfacesVB.IATVScalar
        Dim targetResultScalar As ATVInterfacesVB.IATVScalar
        Dim targetInputScalar As ATVInterfacesVB.IATVScalar
        Dim oSInput As ATVInterfacesVB.IATVScalar
        Dim oAResult As ATVInterfacesVB.IATVArray
        Dim oAInput As ATVInterfacesVB.IATVArray

        For Each objApp In mcolApp.Values
            ' Only the first app with a matching name is updated; Exit For stops the search.
            If objApp.Name = myApp.Name Then
                oSource = CType(myApp.Objects("TubeLayout"), ATVINTERFACESLib.ATVPersistence)
                If oSource IsNot Nothing Then LayoutXML = oSource.SaveToXMLString

                oTarget = CType(objApp.Objects("TubeLayout"), ATVINTERFACESLib.ATVPersistence)
                If oTarget IsNot Nothing Then oTarget.LoadFromXMLString(LayoutXML)
                oSource = Nothing
                oTarget = Nothing
                ' LayoutXML is emptied so the next object cannot receive the previous object's
                ' layout.
                LayoutXML = ""

                oSource = CType(myApp.Objects("ResultsTubeLayout"), ATVINTERFACESLib.ATVPersistence)
                If oSource IsNot Nothing Then LayoutXML = oSource.SaveToXMLString

                oTarget = CType(objApp.Objects("ResultsTubeLayout"), ATVINTERFACESLib.ATVPersistence)
                If oTarget IsNot Nothing Then oTarget.LoadFromXMLString(LayoutXML)
                oSource = Nothing
                oTarget = Nothing
                LayoutXML = ""

                oSource = CType(myApp.Objects("BEXStructure"), ATVINTERFACESLib.ATVPersistence)
                If oSource IsNot Nothing Then LayoutXML = oSource.SaveToXMLString

                oTarget = CType(objApp.Objects("BEXStructure"), ATVINTERFACESLib.ATVPersistence)
                If oTarget IsNot Nothing Then oTarget.LoadFromXMLString(LayoutXML)
                oSource = Nothing
                oTarget = Nothing
                LayoutXML = ""

                'clear results without deleting

                For Each ResultScalar In objApp.ResultScalars
                    ResultScalar.Clear()
                Next

                For Each ResultArray In objApp.ResultArrays
                    Dim iSize As Short

                    ' The size is read before Clear so the array keeps its length but loses its
                    ' values.
                    iSize = ResultArray.GetSize
                    ResultArray.Clear(True, False)
                    ResultArray.SetSize(iSize, "", True)
                Next

                For Each InputScalar In objApp.Scalars
                    InputScalar.Clear()
                Next

                For Each InputArray In objApp.Arrays
                    Dim iSize As Short

                    ' RecapVariables is not cleared and keeps its current contents.
                    If InputArray.VName <> "RecapVariables" Then
                        iSize = InputArray.GetSize
                        InputArray.Clear(True, False)
                        InputArray.SetSize(iSize, "", True)
                    End If
                Next

                'copy results
                objApp.ResultStatus = myApp.ResultStatus
                For Each ResultScalar In myApp.ResultScalars
                    ' Results with no SI value are not copied and stay cleared from above.
                    If ResultScalar.szValuePureSI <> "" Then 'copy only results
                        oResult = ResultScalar
                        targetResultScalar = objApp.ResultScalars(ResultScalar.Name)
                        CopyScalar(oResult, targetResultScalar)
                        ResultScalar = CType(oResult, ATVScalar)
                        ' After CopyScalar, the SI value, unit, value and source are assigned
                        ' again on the target scalar.
                        objApp.ResultScalars(ResultScalar.Name).szValuePureSI = ResultScalar.szValuePureSI
                        objApp.ResultScalars(ResultScalar.Name).Uom = ResultScalar.Uom
                        objApp.ResultScalars(ResultScalar.Name).Value("") = ResultScalar.Value("")
                        objApp.ResultScalars(ResultScalar.Name).Source = ResultScalar.Source
                    End If
                Next

                For Each ResultArray In myApp.ResultArrays
                    oAResult = ResultArray
                    oAInput = objApp.ResultArrays(ResultArray.Name)
                    CopyArray(oAResult, oAInput)
                    ResultArray = CType(oAResult, ATVArray)
                Next

                'copy inputs
                For Each InputScalar In myApp.Scalars
                    ' Inputs with no SI value are not copied and stay cleared from above.
                    If InputScalar.szValuePureSI <> "" Then
                        oSInput = InputScalar
                        targetInputScalar = objApp.Scalars(InputScalar.Name)
                        CopyScalar(oSInput, targetInputScalar)
                        InputScalar = CType(oSInput, ATVScalar)
                        objApp.Scalars(InputScalar.Name).szValuePureSI = InputScalar.szValuePureSI
                        objApp.Scalars(InputScalar.Name).Uom = InputScalar.Uom
                        objApp.Scalars(InputScalar.Name).Value("") = InputScalar.Value("")
                        objApp.Scalars(InputScalar.Name).Source = InputScalar.Source
                    End If
                Next

                For Each InputArray In myApp.Arrays
                    oAInput = InputArray
                    oAResult = objApp.Arrays(InputArray.Name)
                    CopyArray(oAInput, oAResult)
                    InputArray = CType(oAInput, ATVArray)
                Next

                Exit For
            End If
        Next
    End Sub

    Public Function ValidateFile(ByRef sFileName As String) As Short
        '*******************************************************************************
        '* Takes a filename parameter, and checks to see whether the file specified
        '* is accessible for reading.  Note that functions like Dir$ and FileExist
        '* return "false-positives" if the user has impaired file system permissions.
        '* The correct way to test such behavior is to actually perform a file access
        '* operation by opening a file for reading/writing.
        '*
        '* If the file is valid (i.e. accessible for reading), a value of zero is returned.
        '* If it's not OK, then a nonzero value is returned.
        '*******************************************************************************

        Const ERR_INVALID_PROCEDURE_CALL As Short = 5               '* Invalid parameter given
        Const ERR_PATH_NOT_FOUND As Short = 76                      '* Path not valid
        Const ERR_DISK_NOT_READY As Short = 71                      '* Disk drive not ready

        Dim iReturn As Short
        Dim iFior As Short
        Dim bFileExisted As Boolean
        Dim iMode As OpenMode

        bFileExisted = False
        iReturn = 0

        '* Make sure the given parameter was valid
        If Trim(sFileName) = "" Then
            ' A blank name returns 0, the same as an accessible file.
            Exit Function
        End If

        '* Trap any errors that crop up when we attempt to access the file
        Try
            '* We use Dir to find out whether a file already exists.  If it
            '* does NOT exist, we check it using OpenMode Output.  The act of opening
            '* the file in mode Output and then closing it immediately create an
            '* empty file. If the file already exists, we check it by opening it in
            '* Append mode. (If we used Output mode on a file that exists, then the
            '* it would be immediately overwritten, which would cause loss of data.)
            bFileExisted = (Dir(sFileName, FileAttribute.Normal) <> "")

            If bFileExisted Then
                iMode = OpenMode.Append
            Else
                iMode = OpenMode.Output
            End If

            '* Attempt to open file
            iFior = CShort(FreeFile())
            ' Append leaves an existing file's contents intact. Output creates the file when it is
            ' missing.
            FileOpen(iFior, sFileName, iMode, OpenAccess.Default, OpenShare.Shared, -1)
        Catch ex As ArgumentException
            iReturn = ERR_INVALID_PROCEDURE_CALL
        Catch ex As UnauthorizedAccessException
            iReturn = 42
        Catch ex As IOException When iFior < -1 Or iFior > 255
            '* File I/O error (overflow)
            iReturn = 52
        Catch ex As DirectoryNotFoundException
            '* path not found
            iReturn = ERR_PATH_NOT_FOUND
        Catch ex As DriveNotFoundException
            iReturn = ERR_DISK_NOT_READY
        Catch ex As Exception
            '* Some other generic error
            iReturn = 55
        End Try

        '* Close file if it was opened
        Try
            ' This is in its own Try so the close and cleanup also run after a failed open. Kill
            ' removes only the empty file this check created, never one that was already there.
            FileClose(iFior)
            If Not bFileExisted Then
                Kill(sFileName)
            End If
        Catch
        End Try

        ValidateFile = iReturn
    End Function

    Public Function ReLoadAppForMultiStreams(ByRef objApp As ATVInterfacesVB.IATVApp, ByRef NumberOfStreams As Short) As Integer
        Dim obj As ATVObject
        Dim TDBTable As DataTable
        Dim row As DataRow
        Dim iCat As Short
        Dim iSize As Short
        Dim s As String
        Dim oArray As ATVArray
        Dim i As Short

        ' Containers are added or removed only outside start-up modes 3 and 4. The arrays below
        ' are resized in every mode.
        If mStartUpMode <> 3 And mStartUpMode <> 4 Then

            Dim iCount As Short = 0
            For Each obj In objApp.Objects
                If obj.VType = "ATVThermoInfo.ATVInfoContainer" Then
                    iCount = iCount + 1
                End If
            Next

            If NumberOfStreams > iCount Then
                For i = iCount + 1 To NumberOfStreams
                    Dim info As ATVINTERFACESLib.ATVObject = New ATVInfoContainer
                    ' For example, going from 2 to 3 streams adds "COMThermoInfo3".
                    objApp.Objects.Add(objApp, info, "COMThermoInfo" & Format(i, ""), "ATVThermoInfo.ATVInfoContainer", False, 0)
                Next
            ElseIf NumberOfStreams < iCount Then
NextThermoInfoDel:
                For Each obj In objApp.Objects
                    If obj.VType = "ATVThermoInfo.ATVInfoContainer" Then
                        Dim tag As String = obj.Name
                        ' The stream number follows the "COMThermoInfo" prefix (ThermoInfoStream).
                        ' For example, "COMThermoInfo4" gives 4 and is removed when
                        ' NumberOfStreams is 2.
                        If (ThermoInfoStream(tag) > NumberOfStreams) Then
                            objApp.Objects(obj.Name).Clear()
                            objApp.Objects.Remove(tag)
                            ' The collection has just changed, so enumeration stops here. The
                            ' count below restarts the scan until no container above
                            ' NumberOfStreams is left.
                            Exit For
                        End If
                    End If
                Next

                iCount = 0
                For Each obj In objApp.Objects
                    If obj.VType = "ATVThermoInfo.ATVInfoContainer" Then
                        iCount = iCount + 1
                    End If
                Next
                If NumberOfStreams < iCount Then GoTo NextThermoInfoDel
            End If
        End If

        TDBTable = GetJaldeVikDataBaseTable(objApp.Name)

        For Each row In TDBTable.Rows
            Select Case row.Item("DataType")
                Case "Array"
                    s = TrimNull(row.Item("InitialValue"), "")
                    iCat = GetCategory(row.Item("VariableCategory"))
                    oArray = CType(objApp.Arrays(row.Item("Name")), ATVArray)
                    iSize = oArray.GetSize

                    ' Only category-1 arrays with an initial value are grown, padded with that
                    ' value, and they are never shrunk. For example, a size-2 array with 3 streams
                    ' becomes SetSize(3, s).
                    If s <> "" And iCat = 1 And NumberOfStreams > iSize Then
                        oArray.SetSize(NumberOfStreams, s, False)
                    Else
                        'don't change size for input properties arrays
                    End If
                Case "Array3"

                    oArray = CType(objApp.Arrays(row.Item("Name")), ATVArray)

                    ' Array3 arrays take the stream count directly, whether it goes up or down.
                    oArray.Streams = NumberOfStreams
            End Select
        Next

        TDBTable = GetJaldeVikDataBaseTable("Properties")

        For Each row In TDBTable.Rows
            Select Case row.Item("DataType")


                Case "Array3"
                    oArray = CType(objApp.Arrays(row.Item("Name")), ATVArray)
                    ' A property array may not exist in this app, so only the ones found are
                    ' updated.
                    If oArray IsNot Nothing Then
                        oArray.Streams = NumberOfStreams
                    End If
                Case Else

            End Select
        Next
    End Function

End Class
