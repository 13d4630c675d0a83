Option Strict Off
Option Explicit On

Imports System.Linq

Imports ATVInterfacesVB
Imports System.Xml
Imports ATVAspenProps.ATVAspenProps


Partial Public Class ATVService
    Implements ATVInterfacesVB.IATVService


    '-------------------------------------------------------------------------------
    '   SetNumberOfStreams
    '
    '   Description: Some apps have multiple data streams, when they are reload
    '                we want to remember the number of streams selected.
    '-------------------------------------------------------------------------------
    Private Sub SetNumberOfStreams(ByVal pApp As ATVApp)
        Dim AppName As String
        Dim mCalcGasAsStream As Integer
        Dim nNum As Integer
        Dim steamLocation As Integer
        Dim combinedSteam As Integer


        AppName = pApp.Name


        ' Only Fire, PlateFin and CoilWound have their stream count set and are reloaded. All
        ' other apps are left unchanged.
        If AppName = "Fire" Then
            'count the number of streams
            '   CalcType_NumProcStreams, this will only be defined for pipe steamers and heater
            '   PIStreamCharacterization = 2, if HC characterization is enabled, a heavy stream(HC ) is defined
            '   PICalcGasAsStream = 1, if the gas streams is generated, a lighter gas stream will be added also
            '   InjSteam_Location <> 1, if not in HC section (then it is reaction or quench section) Injection stream is defined
            '   CriticalSectTitle(1) is where PI was done on pipe steamers.  for heater, the title is 1,
            ' If multiple sections are connected, more than one critical section need to be done

            If Integer.TryParse(pApp.Scalars("CalcType_NumProcStreams").szValue, nNum) Then
                ' If the count does not parse, NumberOfStreams keeps its prior value, and the
                ' increments below add to that value.
                pApp.NumberOfStreams = nNum
            End If


            If Integer.TryParse(pApp.Scalars("InjSteam_CombinedStreamProps").szValue, combinedSteam) Then
                If combinedSteam = 2 Then
                    ' An injection stream is counted only when combined properties is 2 and the
                    ' location parses to something other than 1.
                    If Integer.TryParse(pApp.Scalars("InjSteam_Location50").szValue, steamLocation) Then
                        If steamLocation <> 1 Then
                            pApp.NumberOfStreams = pApp.NumberOfStreams + 1
                        End If
                    End If
                End If
            End If

            If Integer.TryParse(pApp.Scalars("CalcType_GasPropAsStream").szValue, mCalcGasAsStream) Then
                If mCalcGasAsStream = 1 Then
                    pApp.NumberOfStreams = pApp.NumberOfStreams + 1
                End If
            End If

            ' The reload uses the final count, so every increment must come before this call. For
            ' example, 2 process streams, combined props 2, location 3 and gas-as-stream 1 give 4.
            ReLoadAppForMultiStreams(pApp, pApp.NumberOfStreams)
        ElseIf AppName = "PlateFin" Or AppName = "CoilWound" Then
            If Integer.TryParse(pApp.Scalars("Exch_NumStreams").szValue, nNum) Then
                pApp.NumberOfStreams = nNum
            End If

            ReLoadAppForMultiStreams(pApp, pApp.NumberOfStreams)
        End If
    End Sub

    '-------------------------------------------------------------------------------
    '   SetFinDatabank
    '
    '   Description: Default Fin_Databank to  "Atvapps_Pathdirectory"  XEQ\FinData.txt" .
    '-------------------------------------------------------------------------------
    Private Sub SetFinDatabank(ByVal pApp As ATVApp)
        Dim DatabankSource As ATVScalar
        DatabankSource = pApp.Scalars("Fin_Databank")
        If DatabankSource Is Nothing = False Then
            If DatabankSource.Source = ATVInterfacesVB.ATVDataSource.atvSourceDefault Then
                ' The default file name goes into element 1 of PFFileName, not into Fin_Databank.
                ' GetPath is concatenated with no separator, so the path is well formed only when
                ' GetPath ends in one.
                pApp.Arrays("PFFileName").szValues(1) = pApp.ATVService.GetPath + "XEQ\FinData.txt"  ' defaulted already, just get path here
            End If
        End If
    End Sub


    '-------------------------------------------------------------------------------
    '   ResolveThCond
    '
    '   Description: Thermal Conductivity of tube is temperature dependent, but only
    '                available for certain materials--stainless and carbon steel.
    '                The temperature dependence is calculated by a program (ThCond)
    '                and two values (at the inlet and outlet) are stored for each
    '                side of the exchanger.  When a user chooses one of these
    '                pre-defined materials, the id's of the inlet and outlet properties
    '                are put on the Exch_ThConA and Exch_ThConB scalars.  They map to the
    '               Tubethconind and Tubethcondoutd arrays (stainless) and the
    '               Tubethcondin and Tubethcondout arrays (cs).

    '               When the user selects the material, the Exch_ThConA scalars is
    '               set to UserInput and therefore no fields get input on the NA table.
    '               It is Exch_ThConA that gated the nav run in the ThCond app, not
    '               Exch_ThCondA.  After the apps are reloaded in the server with the
    '               titles defined at the first drag/drop, the Exch_ThCond scalars are
    '               set to the property id BUT REMAINS was UserInput intead of setting
    '               source to atvSourceDefault.  This function will set the name and source
    '               for the Tubethcondin and Tubethcondout arrays correctly.  Then user input
    '               will be defaulted and the values put on during the nav run will be used.
    '               This will keep the ThCondOd app for running as the calculator, avoiding
    '               having to run it in the server and the others as calculators.  If for some
    '               reason these values are missing, the calculator will run automatically.
    '-------------------------------------------------------------------------------
    Private Sub ResolveThCond(ByVal pApp As ATVApp)
        Dim ScalthIn As ATVScalar
        Dim ScalthOUT As ATVScalar
        Dim matlArray As ATVArray
        Dim arrThIn As ATVArray
        Dim arrthOUT As ATVArray

        ScalthIn = pApp.Scalars("Exch_ThConA")
        ScalthOUT = pApp.Scalars("Exch_ThConB")

        If ScalthIn Is Nothing Or ScalthOUT Is Nothing Then Exit Sub
        'Only if ThCond was run do we need to set up source and names
        If ScalthIn.Source = ATVInterfacesVB.ATVDataSource.atvSourceComputed Or ScalthOUT.Source = ATVInterfacesVB.ATVDataSource.atvSourceComputed Then
            '1.  Inlet and outlet Prop id are stored in Exch_ThConA and Exch_Thcond B.
            '    These are performed on creation.  But we still need to set the references
            '    for the arrays
            matlArray = pApp.Arrays("TubeMaterial")
            arrThIn = pApp.Arrays("TubeThCondT1")
            arrthOUT = pApp.Arrays("TubeThCondT2")

            If matlArray Is Nothing Or arrThIn Is Nothing Or arrthOUT Is Nothing Then Exit Sub
            '2.  Tube material is to to 4, change source first as to get proper name
            matlArray.szValues(1) = "4"
            matlArray.Source(1) = ATVInterfacesVB.ATVDataSource.atvSourceComputed

            '3.  Only use id if ThCond was actually run
            arrThIn.szValues(1) = ScalthIn.szValue
            ' An empty id is still copied, but its source is left as it was rather than marked
            ' computed.
            If String.IsNullOrEmpty(arrThIn.szValues(1)) = False Then
                arrThIn.Source(1) = ATVInterfacesVB.ATVDataSource.atvSourceComputed
            End If
            arrthOUT.szValues(1) = ScalthOUT.szValue
            If String.IsNullOrEmpty(arrthOUT.szValues(1)) = False Then
                arrthOUT.Source(1) = ATVInterfacesVB.ATVDataSource.atvSourceComputed
            End If

        End If
    End Sub

    '-------------------------------------------------------------------------------
    '   FixPressureReference
    '
    '   Description: Set all to defaulted so auto default will happen.
    '                PRessure reference source is back to user 
    '                If heater type changes not initialized in initializebeforerun(still user)
    '                and becomes Default, it is initialized(33) in initializeafterrun
    '-------------------------------------------------------------------------------
    Private Sub FixPressureReference(ByVal pApp As ATVApp)
        Dim arrPressReference As ATVArray
        Dim nsize As Integer
        Dim i As Integer
        arrPressReference = pApp.Arrays("PressureReference")
        If arrPressReference Is Nothing Then Exit Sub
        nsize = arrPressReference.GetSize
        For i = 1 To nsize
            ' Only non-empty defaulted entries become computed. Empty entries stay defaulted. A
            ' size of 0 skips the loop.
            If String.IsNullOrEmpty(arrPressReference.szValues(CShort(i))) = False AndAlso arrPressReference.Source(CShort(i)) = ATVInterfacesVB.ATVDataSource.atvSourceDefault Then
                arrPressReference.Source(CShort(i)) = ATVInterfacesVB.ATVDataSource.atvSourceComputed
            End If
        Next i
    End Sub

#Region "Bjacweb Methods"

    '---------------------------------------------------------------------------------
    '   ResetJaldevikTempDatabaseConnection: reset database name to inital xml file database
    '   end of run, in case the database is changed from another app
    '   DO NOT remove this code, it is hard coded in bjacweb
    '---------------------------------------------------------------------------------
    Public Sub ResetJaldevikTempDatabaseConnection() Implements ATVInterfacesVB.IATVService.ResetJaldevikTempDatabaseConnection
        ' The body is empty. The member remains because the interface requires it.
        Try
            '   Beta6: Removed this code -  Bjacweb won't be supported.
        Catch ex As Exception
        End Try
    End Sub

    '---------------------------------------------------------------------------------
    '   GetMechDivision: is called by bjacweb, only then team data layout is put on attributes column
    '            TEAM_MECH_DIV2 is in div2(1) or(2)
    '---------------------------------------------------------------------------------
    Function GetMechDivision() As String Implements ATVInterfacesVB.IATVService.GetMechDivision
        Dim mSectionDiv As String
        Dim mTitleDiv As IATVScalar

        mSectionDiv = "1" 'default is high impact, div1

        If Apps.ContainsKey("Teams") Then
            mTitleDiv = Apps("Teams").Scalars("Div2CodeCase")
            If mTitleDiv IsNot Nothing Then
                ' This is an exact string match. Any other value, a missing Teams app or a missing
                ' scalar leaves the default "1".
                If mTitleDiv.szValue = "3" Or mTitleDiv.szValue = "4" Then
                    mSectionDiv = "2"
                End If
            End If
        End If

        Return mSectionDiv
    End Function

    '---------------------------------------------------------------------------------
    '       Property: Default Scalars (only used in LoadComponentLibraryFromFile
    '
    '---------------------------------------------------------------------------------

    Public Property SaveDefaultScalars As Boolean Implements ATVInterfacesVB.IATVService.SaveDefaultScalars
        Get
            Return mSaveDefaultScalars
        End Get
        Set(value As Boolean)
            mSaveDefaultScalars = value
        End Set
    End Property
#End Region

#Region " Multicase members "

    Private Enum eParallelRunMode
        eNone = 0
        eMulticase = 1
    End Enum

    Private mParallelRunMode As Short

    ''' <summary>
    ''' Call from multicase, atv created and data server has a non user interface.
    ''' Need the team app load no holding duty data
    ''' </summary>
    ''' <param name="CallingProgram">any call, doesn't have to be Multicase</param>
    ''' <param name="Key"></param>
    ''' <remarks></remarks>
    Public Sub SetMulticaseInfo(ByRef CallingProgram As String, ByRef Key As String) Implements ATVInterfacesVB.IATVService.SetMulticaseInfo
        ' The mode is only ever raised here and never reset. A failed key check or another caller
        ' leaves the previous mode, which starts at eNone (0).
        If CallingProgram = "AspenMulticaseDesign" AndAlso aproplic.ValidateKey(Key) Then
            mParallelRunMode = eParallelRunMode.eMulticase
        End If
    End Sub

    Public ReadOnly Property ParallelRunMode As Short Implements ATVInterfacesVB.IATVService.ParallelRunMode
        Get
            Return mParallelRunMode
        End Get
    End Property

#End Region

    Private Enum eStartUpMode
        eStandAlone = 0
        eJaldeVikWin = 1 'there is "jaldevik.exe"
        eJaldeVikCom = 2 'com does not load all exe
        eAspenPlus = 3
        eHysys = 4
        eAsw = 10
        eAspenRun = 13
    End Enum

End Class

''' <summary>
''' COM clients bind to this ProgId and Guid, so changing either breaks existing registrations. The
''' class adds nothing else.
''' </summary>
<System.Runtime.InteropServices.ProgId("ATVDataServer.ATVService.38.0"), System.Runtime.InteropServices.Guid("1EA1DF48-9BBF-4E72-8AB0-5B2305046F68")>
Public Class ATVService380
    Inherits ATVService
End Class
