Imports System.IO
Imports ATVInterfacesVB
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports BelneLia.EDR.Resources
Imports System.Reflection
Imports ByRefFunctions
Imports System.ComponentModel
Imports BelneLia.HtmlHelp.HelpIntegration
Imports BelneLia.EDR.Components.Configuration
Imports System.Collections.Generic
Imports ATVPropertiesHelper
Imports System.Windows.Forms

Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService


#Region "Variables and Types"


#End Region

    ''' <summary>
    ''' For each row of the "Properties" table, reads the column named FromApp &amp; ToApp, or
    ''' failing that FromApp &amp; "-" &amp; ToApp. Rows with neither column, or with an empty cell,
    ''' are skipped. The cell is a ";"-separated list of ToApp variable names. Each name may end in
    ''' "(1)" or "(2)" to pick a tube side.
    ''' </summary>
    Private Function TransferPropertyVariables(ByRef FromApp As String, ByRef ToApp As String, ByRef Swap As Boolean, ByRef SetSourceToUser As Boolean) As Integer
        '-- This function will take a property loaded in the ToApp and tranfer the source into the
        '-- variables of FromApp
        '-- FromApp is Tasc or Jacket
        '-- ToApp is BJAC

        Dim FromApp1 As ATVApp
        Dim ToApp1 As ATVApp
        Dim DBTable As DataTable
        Dim DBString As String
        Dim rcd As DataRow = Nothing
        Dim varValue As Object
        Dim ToArray, FromArray As ATVArray
        Dim i As Int16
        Dim Value As List(Of String)

        '-- Create the applications
        FromApp1 = mcolApp.Item(FromApp)
        ' Both names must be keys of mcolApp, or Dictionary.Item throws KeyNotFoundException.
        ToApp1 = mcolApp.Item(ToApp)

        '-- Collect the database from the Tool file
        DBTable = GetJaldeVikDataBaseTable("Properties")

        '-- Loop through the database
        For Each rcd In DBTable.Rows
            'Search in the DB both concatenations of "source" application_"DataReference" application and "DataReference" application_"source" application  
            '--If there's no part of setting for the PropertyVariable
            Dim ColumnName As String = FromApp + ToApp
            If DBTable.Columns.Contains(ColumnName) = False Then
                ColumnName = FromApp & "-" & ToApp
                If DBTable.Columns.Contains(ColumnName) = False Then
                    '-- Move on to next property
                    GoTo NextRecord
                End If
            End If

            '-- Get database string
            varValue = rcd(ColumnName)
            DBString = TrimNull(varValue, "")


            '-- If there are variables swaped to get this Property
            If DBString = "" Then
                '-- Move to next Property
                GoTo NextRecord
            End If

            Value = ParseString(DBString, ";")

            ' Each row's "Name" is looked up as an array of FromApp.
            FromArray = FromApp1.Arrays(rcd.Item("Name"))

            '--The convention here is to have a string with the same number of elements
            '--and each element must be delimited by a ";"
            For i = 0 To Value.Count - 1

                '** for FromApp ="Acol" then the UI is displaying acoustic array variables, which is a 2 array
                If Swap Then
                    If FromApp = "Acol" Then    'acousitc vibration - the toApp and fromApp variables are swapped where the ToApp is currently used and the FromApp is displayed in the UI
                        ' Every entry in this branch must contain "(". The array name is the text
                        ' before it, so "Name(2)" gives "Name". Without "(" the length passed to
                        ' Mid is -1, and Mid raises an error.
                        ToArray = ToApp1.Arrays(Mid(Value(i), 1, InStr(Value(i), "(") - 1))
                        Call CopyArrayStream2(FromArray, ToArray, rcd.Item("DataType"), 2, SetSourceToUser)
                    Else
                        '** handling generic arrays of two tube sides
                        If InStr(Value(i), "(1)") Then
                            ToArray = ToApp1.Arrays(Mid(Value(i), 1, InStr(Value(i), "(") - 1))
                            Call CopyArrayStream(FromArray, ToArray, rcd.Item("DataType"), 2, SetSourceToUser)
                        ElseIf InStr(Value(i), "(2)") Then
                            ToArray = ToApp1.Arrays(Mid(Value(i), 1, InStr(Value(i), "(") - 1))
                            Call CopyArrayStream(FromArray, ToArray, rcd.Item("DataType"), 1, SetSourceToUser)
                        Else
                            ' An entry without a side suffix is passed whole to CopyArrayData.
                            Call CopyArrayData(FromArray, ToApp1, Value(i), rcd.Item("DataType"), SetSourceToUser)
                        End If
                    End If
                Else
                    '** handling generic arrays of two tube sides
                    If InStr(Value(i), "(1)") Then
                        ToArray = ToApp1.Arrays(Mid(Value(i), 1, InStr(Value(i), "(") - 1))
                        Call CopyArrayStream(FromArray, ToArray, rcd.Item("DataType"), 1, SetSourceToUser)
                    ElseIf InStr(Value(i), "(2)") Then
                        ToArray = ToApp1.Arrays(Mid(Value(i), 1, InStr(Value(i), "(") - 1))
                        Call CopyArrayStream(FromArray, ToArray, rcd.Item("DataType"), 2, SetSourceToUser)
                    Else
                        Call CopyArrayData(FromArray, ToApp1, Value(i), rcd.Item("DataType"), SetSourceToUser)
                    End If
                End If
            Next

NextRecord:

        Next

    End Function

    ''' <summary>
    ''' Copies one set (Array2) or one stream (Array3) of Source, chosen by nSet, into the cleared
    ''' first set or stream of Target.
    ''' </summary>
    Private Sub CopyArrayStream(ByRef Source As ATVArray, ByRef Target As ATVArray, ByRef DataType As String, ByRef nSet As Short, Optional ByRef SetSourceToUser As Boolean = False)

        Dim Size, i, ValidRSet, iMember As Short

        ' Only "Array2" and "Array3" are handled. Any other DataType leaves Size at 0, and the
        ' loop copies nothing.
        Select Case DataType 'Clear the array before copying
            Case "Array2"
                Target.ClearSet(1, False)
                Size = Source.GetValidSize(nSet)
            Case "Array3"
                Target.ClearStream(1, False)
                ' The search range covers the whole of stream nSet. With SizePerSet 10 and
                ' SetsPerStream 2, nSet 1 searches indexes 1 to 20 and nSet 2 searches 21 to 40.
                Size = Source.GetLastNonEmptyIndexForStream((nSet - 1) * Source.SizePerSet * Source.SetsPerStream + 1, nSet * Source.SizePerSet * Source.SetsPerStream)
        End Select


        With Source
            ValidRSet = 0
            For i = 1 To Size
                iMember = i
                Select Case DataType
                    Case "Array2"
                        ' Source is read from set or stream nSet, while Target is always written
                        ' from index 1. For example, SizePerSet 10, nSet 2 and i 3 read source
                        ' index 13 into target member 3.
                        ValidRSet = i + (nSet - 1) * .SizePerSet
                    Case "Array3"
                        ValidRSet = i + (nSet - 1) * .SizePerSet * .SetsPerStream
                End Select

                Select Case .Category
                    Case 0, 2
                        'Only two scalar array types CO/ICO and air coaling has Source, so no need for handling them here, if added handling source here oo,RE, are having CD as their source and set to Spec.
                        Target.Uom0 = Source.Uom
                        Target.SetField(.szValues(ValidRSet), iMember)
                        If mIsResult Then
                            ' In result mode the rounded value overwrites the raw value written
                            ' just above.
                            Target.SetField(RoundValue(.szValues(ValidRSet)), iMember)
                        Else

                            Target.SetField(.szValues(ValidRSet), iMember)
                        End If

                    Case Else
                        Target.Text(iMember) = .Text(ValidRSet)
                        Target.SetField(.szValues(ValidRSet), iMember)
                End Select
                'The display colors are not perserved when swapping tubsides
                'Need to e valued the source from the orginal value
                Target.Source(iMember) = Source.Source(ValidRSet)

                If SetSourceToUser And Target.szValues(iMember) <> "" Then
                    Target.Source(iMember) = ATVDataSource.Source_user
                End If

            Next
        End With

    End Sub

    ''' <summary>
    ''' This mirrors CopyArrayStream. It reads from the start of Source and writes into set or
    ''' stream nsetTAr of Target. For example, SizePerSet 10, nsetTAr 2 and i 3 copy source member 3
    ''' to target index 13. Size is therefore measured on set or stream 1 of Source, where the
    ''' values are read from.
    ''' </summary>
    Private Sub CopyArrayStream2(ByRef Source As ATVArray, ByRef Target As ATVArray, ByRef DataType As String, ByRef nsetTAr As Short, Optional ByRef SetSourceToUser As Boolean = False)

        Dim Size, i, ValidRSet, iMember As Short
        Dim nSet As Short

        nSet = 1

        Select Case DataType 'Clear the array before copying
            Case "Array2"
                Target.ClearSet(nsetTAr, False)
                Size = Source.GetValidSize(1)
            Case "Array3"
                Target.ClearStream(nsetTAr, False)
                Size = Source.GetLastNonEmptyIndexForStream((nSet - 1) * Source.SizePerSet * Source.SetsPerStream + 1, nSet * Source.SizePerSet * Source.SetsPerStream)
        End Select


        With Source
            ValidRSet = 0
            For i = 1 To Size
                iMember = i
                Select Case DataType
                    Case "Array2"
                        ValidRSet = i + (nsetTAr - 1) * .SizePerSet
                    Case "Array3"
                        ValidRSet = i + (nsetTAr - 1) * .SizePerSet * .SetsPerStream
                End Select

                Select Case .Category
                    Case 0, 2
                        'Only two scalar array types CO/ICO and air coaling has Source, so no need for handling them here, if added handling source here oo,RE, are having CD as their source and set to Spec.
                        Target.Uom0 = Source.Uom
                        Target.SetField(.szValues(iMember), ValidRSet)
                        If mIsResult Then
                            Target.SetField(RoundValue(.szValues(iMember)), ValidRSet)
                        Else

                            Target.SetField(.szValues(iMember), ValidRSet)
                        End If

                    Case Else
                        Target.Text(ValidRSet) = .Text(iMember)
                        Target.SetField(.szValues(iMember), ValidRSet)
                End Select


                Target.Source(ValidRSet) = Source.Source(iMember)

                If SetSourceToUser And Target.szValues(ValidRSet) <> "" Then
                    Target.Source(ValidRSet) = ATVDataSource.Source_user
                End If
            Next
        End With

    End Sub
    

    ''' <summary>
    ''' Get Aspen properties component information
    ''' </summary>
    ''' <param name="mApp">Contains the application</param>
    ''' <param name="FName">Contains the property file name</param>
    ''' <param name="Stream">Contains the stream</param>
    ''' <remarks></remarks>
    Public Sub GetAspenCompFromFile(ByRef mApp As ATVInterfacesVB.IATVApp, ByRef FName As String, ByRef Stream As Short) Implements ATVInterfacesVB.IATVService.GetAspenCompFromFile
        Dim properties As New ATVPropertiesHelper.PropertiesHelper
        properties.GetAspenCompFromFile(mApp, FName, Stream)
    End Sub

#Region "Script"
    ''' <summary>
    ''' This method will contains the file that will run the command 
    ''' check the file version before starting
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ScriptFileName As String Implements ATVInterfacesVB.IATVService.ScriptFileName
        Get
            Return mScriptFileName
        End Get
        Set(value As String)
            mScriptFileName = value
        End Set
    End Property

    ''' <summary>
    ''' This method will contain the function context or scope. 
    ''' This is where in the script all the functions are loaded. 
    ''' If no function loading is done in the script file
    ''' The command will be invalid
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ApplicationCommands As Object Implements ATVInterfacesVB.IATVService.ApplicationCommands
        Get
            Return mScriptScope
        End Get
        Set(value As Object)
            mScriptScope = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the script variable value. At this time we are not setting the variable.
    ''' 99% of functions in scripts are not variables.
    ''' </summary>
    ''' <param name="variableName"></param>
    ''' <param name="ISFunction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetScriptVariable(variableName As String, isFunction As Boolean) As Object Implements ATVInterfacesVB.IATVService.GetScriptVariable
        ' This is a late-bound call on the object stored through ApplicationCommands. It throws
        ' NullReferenceException if that object was never set.
        Return mScriptScope.GetScriptVariable(variableName, isFunction)
    End Function
#End Region

    ''' <summary>
    ''' Get stream properties
    ''' </summary>
    ''' <param name="mApp">Object application</param>
    ''' <param name="Stream">Stream number</param>
    ''' <param name="strTemp">Temperature value paramteter</param>
    ''' <param name="strTempRange">Temperature range value paramteter</param>
    ''' <param name="strVariables">Variable values</param>
    ''' <returns>True or false</returns>
    ''' <remarks></remarks>
    Public Function GetStreamProperties(ByRef mApp As ATVInterfacesVB.IATVApp,
                                        ByRef Stream As Short, ByRef strTemp As String,
                                        ByRef strTempRange As String, ByRef strVariables As String) As Boolean
        Dim properties As New ATVPropertiesHelper.PropertiesHelper

        ' Index 1 carries this stream's settings. For Tasc and Acol, any stream other than 1 also
        ' fills index 2 with the same overwrite name and range option.
        properties.Temperature(1) = strTemp
        properties.TemperatureRangeOption(1) = strTempRange
        properties.Variables(1) = strVariables

        'Baseline for overwriting - set to HS or CS
        Select Case mApp.Name
            Case "Tasc"
                If Stream = 1 Then
                    properties.OverwriteProperties(1) = "OverwritePropertiesHS"
                Else
                    properties.OverwriteProperties(1) = "OverwritePropertiesCS"
                    properties.OverwriteProperties(2) = "OverwritePropertiesCS"
                    properties.TemperatureRangeOption(2) = strTempRange
                End If

            Case "Acol"
                If Stream = 1 Then
                    properties.OverwriteProperties(1) = "OverwritePropertiesTS"
                Else
                    properties.OverwriteProperties(1) = "OverwritePropertiesOT"
                    properties.OverwriteProperties(2) = "OverwritePropertiesOT"
                    properties.TemperatureRangeOption(2) = strTempRange
                End If
            Case Else
                properties.OverwriteProperties(1) = "OverwriteProperties"
        End Select

        ' The result of GetProperties is returned. The browser check and the property array check
        ' below run whatever that result is.
        GetStreamProperties = properties.GetProperties(mApp, Stream)
        If mApp.ATVBrowser IsNot Nothing Then mApp.ATVBrowser.CCCheck() 'Update the browser Coolingwater deltaP info
        'Set the Aspen pcallobreeda and reset the Mixed stream source for arrays
        Select Case mApp.Name
            Case "Tasc"
                If Stream = 1 Then
                    Call CCheckPropertyArrays(mApp, "DBToBeUsedHS", properties.Variables(1), Stream, False)
                Else
                    Call CCheckPropertyArrays(mApp, "DBToBeUsedCS", properties.Variables(1), Stream, False)
                End If
            Case "Acol"
                If Stream = 1 Then
                    Call CCheckPropertyArrays(mApp, "DBToBeUsedTS", properties.Variables(1), Stream, False)
                Else
                    Call CCheckPropertyArrays(mApp, "DBToBeUsedOT", properties.Variables(1), Stream, False)
                End If
            Case Else
                Call CCheckPropertyArrays(mApp, "DBToBeUsed", properties.Variables(1), Stream, True)
        End Select


    End Function

    ''' <summary>
    ''' Initialize aspen properties property file names and window information
    ''' </summary>
    ''' <param name="mApp">Contains the application to be initialized</param>
    ''' <remarks></remarks>
    Public Sub InitializeAspenPropInfo(ByRef mApp As ATVInterfacesVB.IATVApp) Implements ATVInterfacesVB.IATVService.InitializeAspenPropInfo
        Dim ASSpr, ASTgt As ATVScalar 'Scalar Only need to loop 2 times thru as it is NOT Stream Depernet And Limitted to 2 PropAspen, 
        Dim ARSpr, ARTgt As ATVArray 'Array May or not be Stream Depernet 
        Dim dbUsedSuffix As String
        Dim HasAssay As Boolean
        Dim APStusFasTok As PropertiesHelper.APropFileStatus

        ' Tasc and Acol keep one scalar per side, named by the suffix HS/CS or TS/OT. The other
        ' listed apps keep one array indexed by stream.
        For iStr = 1 To mApp.NumberOfStreams
            Try
                Select Case mApp.Name
                    Case "Tasc"
                        If iStr = 1 Then
                            dbUsedSuffix = "HS"
                        Else
                            dbUsedSuffix = "CS"
                        End If
                        ASTgt = mApp.Scalars("DBToBeUsed" & dbUsedSuffix)
                        ASSpr = mApp.Scalars("AspenFileName" & dbUsedSuffix)

                        ' The file name is validated only when DBToBeUsed is "2" and either no
                        ' properties object is loaded yet or this stream uses legacy properties.
                        If ASSpr IsNot Nothing AndAlso ASTgt IsNot Nothing AndAlso ASTgt.szValue = "2" AndAlso (mApp.objAspenProp(1) Is Nothing OrElse mApp.LegacyAspenProperties(iStr)) Then 'processing 1st time for NewGen, no processing of 2nd time for NewGen
                            mApp.ValidateAPFilename(ASSpr, iStr, dbUsedSuffix)
                        End If
                    Case "Acol"
                        If iStr = 1 Then
                            dbUsedSuffix = "TS"
                        Else
                            dbUsedSuffix = "OT"
                        End If
                        ASTgt = mApp.Scalars("DBToBeUsed" & dbUsedSuffix)
                        ASSpr = mApp.Scalars("AspenFileName" & dbUsedSuffix)

                        If ASSpr IsNot Nothing AndAlso ASTgt IsNot Nothing AndAlso ASTgt.szValue = "2" AndAlso (mApp.objAspenProp(1) Is Nothing OrElse mApp.LegacyAspenProperties(iStr)) Then
                            mApp.ValidateAPFilename(ASSpr, iStr, dbUsedSuffix)
                        End If
                    Case "Aple", "Fire", "PlateFin", "CoilWound"
                        ARSpr = mApp.Arrays("AspenFileName")
                        ARTgt = mApp.Arrays("DBToBeUsed")
                        If ARSpr IsNot Nothing AndAlso ARTgt IsNot Nothing AndAlso ARTgt.szValues(iStr) = "2" Then
                            'Script to create new HTRI 9 version files FX5AP, TERRACE and SEC.Added code to handle like Scalar we did before. Now we will handle like Array.
                            If mApp.objAspenProp(1) Is Nothing OrElse mApp.LegacyAspenProperties(iStr) Then
                                mApp.ValidateAPFilenameForStream(ARSpr, iStr)
                            Else
                                ' Otherwise this stream shares the file name held for stream 1.
                                ARSpr.szValues(iStr) = ARSpr.szValues(1)
                            End If
                        End If
                End Select
                'Dont call MMakeAssayInCommon here as this function testing why to make backup during init app even though user have not asked for change. Need an error dialog if aspen properties can not be accessed. Show Retry or Abort.
                'For the abort case - we can not call AbortProcessing function during of InitializeAspenPropInfo as IApp is also not created at this point.

                '14-NOV-2013 remember if app has assay
                HasAssay = DirectCast(mApp.APropInterface, ATVPropertiesHelper.AspenProperties).FileHasComponentType(mApp.objAspenProp(1), "ASSAY")   ' For ATV 9.0

                ' A file that contains an assay goes through the same resolve step as an
                ' unreadable file.
                If HasAssay Then
                    APStusFasTok = PropertiesHelper.APropFileStatus.apFileHasAssay
                End If

            Catch ex As COMException
                ' Only a COMException becomes a status. Any other exception leaves this method,
                ' including a failing DirectCast of APropInterface.
                APStusFasTok = PropertiesHelper.APropFileStatus.apFileInvalid 'ASPEN Properties file is not readable
            End Try

            If APStusFasTok <> 0 Then
                Dim properties As New ATVPropertiesHelper.PropertiesHelper
                Dim resolveBad As Boolean
                properties.ResolveBadAspenPropertiesFile(mApp, resolveBad, APStusFasTok)
                ' When resolveBad comes back True, this stream's file name is validated again with
                ' the same routine as in the first pass.
                If resolveBad Then
                    ' user selected abort application - so skip all the rest 
                    Select Case mApp.Name
                        Case "Tasc", "Acol"
                            If (ASSpr IsNot Nothing) AndAlso (dbUsedSuffix IsNot Nothing) Then
                                mApp.ValidateAPFilename(ASSpr, iStr, dbUsedSuffix)
                            End If
                        Case "Aple", "Fire", "PlateFin", "CoilWound"
                            If (ARSpr IsNot Nothing) Then
                                mApp.ValidateAPFilenameForStream(ARSpr, iStr)
                            End If
                    End Select
                End If
                ' APStusFasTok lives outside the loop, so it is reset here. Otherwise one stream's
                ' status would trigger the resolve step again for the next stream.
                APStusFasTok = 0
            End If

        Next iStr
    End Sub

    ''' <summary>
    ''' Get HtmlHelperObject class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property HTMLHelper() As IHtmlHelpHelper Implements ATVInterfacesVB.IATVService.HTMLHelper

    ''' <summary>
    ''' Store the Url for the help documentation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property UriHtmlHelpSite() As String Implements ATVInterfacesVB.IATVService.UriHtmlHelpSite

    ''' <summary>
    ''' Display the html page
    ''' </summary>
    ''' <param name="helpID"></param>
    ''' <remarks></remarks>
    Public Sub DisplayHtmlHelpLink(Optional ByVal helpID As String = "") Implements ATVInterfacesVB.IATVService.DisplayHtmlHelpLink
        ' Without a helper or a site address, only a message box is shown.
        If HTMLHelper IsNot Nothing And Not String.IsNullOrEmpty(_uriHtmlHelpSite) Then
            Dim n As Double
            ' A numeric helpID is a context id, so "1234" opens the site address plus
            ' "#cshid=1234". Other non-empty text is appended as it is, and an empty id opens the
            ' site address alone.
            If Double.TryParse(helpID, n) And Not String.IsNullOrEmpty(helpID) Then
                HTMLHelper.HtmlHelpDisplayF1Link(_uriHtmlHelpSite & "#cshid=" & helpID)
            Else
                If Not String.IsNullOrEmpty(helpID) Then
                    HTMLHelper.HtmlHelpDisplayF1Link(_uriHtmlHelpSite & helpID)
                Else
                    HTMLHelper.HtmlHelpDisplayF1Link(_uriHtmlHelpSite)
                End If


            End If
        Else
            MessageBox.Show(BelneLia.EDR.Resources.Localization.ShellApp.HtmlHelpNotSetUp)
        End If
    End Sub

    ''' <summary>
    ''' Resizes arrays based off the values of the corresponding variables
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="objApp">The Application to be done</param>
    ''' <param name="VarName">The variable to test to find the arrays affected</param>
    ''' <param name="IsResult"></param>
    ''' <param name="NewSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ResizeArraysOverrideSize(ByRef objApp As ATVInterfacesVB.IATVApp, ByVal VarName As String, Optional ByVal IsResult As Boolean = False, Optional ByVal NewSize As Integer = 1) As Integer Implements ATVInterfacesVB.IATVService.ResizeArraysOverrideSize

        Dim tableName As String
        Dim DBTable As DataTable
        Dim DTRow As DataRow = Nothing      'For iterating in the datatable
        Dim VName As String 'For a Variable Name in the Database
        Dim RzArr As ATVArray  'For an Array that needs to be resized

        'Exit if the app is ResearchNetwork as they do not need resizing
        If objApp.Name = "ResearchNetwork" Then Exit Function

        'Find the List of variables that need to be changed
        'Change such that looper of _Result appends in tableName only.
        'Tables are not different for result and source, so selecting from same table for both cases
        If IsResult = False Then
            ' The table name is the app name, with "_RESULT" added for result arrays. For example,
            ' "Tasc" reads "Tasc" or "Tasc_RESULT".
            tableName = objApp.Name
        Else
            tableName = objApp.Name & "_RESULT"
        End If

        'Find variables affected
        DBTable = GetJaldeVikDataBaseTable(tableName)

        For Each DTRow In DBTable.Rows
            Select Case DTRow("DataType")
                Case "Array"
                    VName = ""
                    Try
                        ' A missing ResizeVariable column makes IsNull throw, and the exception is
                        ' caught. A null or missing value both leave VName empty, so an empty
                        ' VarName matches every such row.
                        If Not DTRow.IsNull("ResizeVariable") Then
                            VName = DTRow.Item("ResizeVariable")
                        End If
                    Catch ex As System.Exception
                        'No work to do
                    End Try

                    If VName = VarName Then
                        'Got one that needs to be resized
                        If IsResult = False Then
                            RzArr = objApp.Arrays.Item(DTRow.Item("Name"))
                        Else
                            RzArr = objApp.ResultArrays.Item(DTRow.Item("Name"))
                        End If

                        If RzArr IsNot Nothing Then
                            ' NewSize is applied to every matching array. Names that are not found
                            ' in the app are skipped.
                            RzArr.SetSize(NewSize, "", False)
                        End If

                    End If
                Case Else
                    'Do nothing
            End Select
        Next DTRow
        RzArr = Nothing

    End Function

    ''' <summary>
    ''' Only Tasc, Aple, Acol, PlateFin and Fire are checked. The last word of the text after the first
    ''' "(" up to the next "." must parse as an integer: "(33.2.1)" gives 33 and True, and "(34.0)" gives False.
    ''' No "(", no ".", a "." right after "(", or non-numeric text all give False.
    ''' </summary>
    Private Function IsThermalFileAndOlderThanV88(versionStr As String, AppName As String) As Boolean

        'This function only checks files of which version is older than V8.8 if AppName is HTRI :Thermal'
        'if file version is equal or newer than V8.8 then the path stressed on file version is bigger than 34 then
        'then this function will return false.
        'The format of version is like: (Created by BelneLia Exchanger Design and Rating 29.0.0.956.)
        If AppName <> "Tasc" And AppName <> "Aple" And AppName <> "Acol" And AppName <> "PlateFin" And AppName <> "Fire" Then
            Return False
        End If
        Dim n As Integer = InStr(versionStr, "(")  'looking for the "("
        If n = 0 Then   'no version number present in the string
            Return False
        Else
            Dim dotPosition, verInt As Integer
            Dim verString, shortVerString As String
            ' Substring(n) starts just after "(", because InStr is 1-based and Substring is
            ' 0-based.
            verString = versionStr.Substring(n)
            dotPosition = InStr(verString, ".")
            If dotPosition <= 1 Then Return False
            shortVerString = verString.Substring(0, dotPosition - 1)
            shortVerString = shortVerString.Substring(shortVerString.LastIndexOf(" "c) + 1)
            If Integer.TryParse(shortVerString, verInt) Then
                If verInt < 34 Then
                    Return True
                End If
            End If
            Return False
        End If
    End Function

End Class
