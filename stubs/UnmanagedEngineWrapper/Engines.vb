' Stand-in for UnmanagedEngineWrapper.dll, the wrapper of the native calculation engines; written
' from this project's callers. ATVApp loads this assembly from its own folder and creates one of the
' Aspen<Kind>EngineWrapper types below for a case (src/ATVApp.Properties.vb); ATVService.LoadAppVB creates a
' <NAME>Wrapper type and calls its <NAME> method for a batch run (src/ATVService.RecapFiles.vb).
' The engines are not rebuilt: an engine keeps the inputs it is handed, checks that the ones it needs
' are there, works out a few results from its inputs with plain formulas (heat load from flow, heat
' capacity and temperature change; area from heat load, an assumed overall coefficient and the mean
' temperature difference; price from area; the plate exchanger's area ratio from whole plates; a
' shell's wall thickness from its design pressure) and reports its messages through the monitor
' (ATVWinMsg), which files them in the case.
' The licence check of the engine (ThermoInit) answers like a licence server that refuses.

Imports System.IO
Imports ATVInterfacesVB

' The tube layout the engine works on; the service hands it the case's layout group.
Public Class EngineTubeLayout
    Implements IEDRTubeLayout

    Public Property FirstRun() As Boolean = True Implements IEDRTubeLayout.FirstRun
    Public Property RootGroup() As Object Implements IEDRTubeLayout.RootGroup

End Class

' A message of a run as an engine hands it to the monitor (ATVWinMsg): its number, its severity
' (1 note, 2 warning, 3 error) and its values, each followed by its unit code (the BJACUOM row of
' its unit; 0 for a plain number), separated by semicolons.
Public Class EngineMessage

    Public ReadOnly Code As Integer
    Public ReadOnly Severity As Integer
    Public ReadOnly Values As String

    Public Sub New(ByVal code As Integer, ByVal severity As Integer, ByVal ParamArray values As Object())
        Me.Code = code
        Me.Severity = severity
        Me.Values = String.Join(";", values.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
    End Sub

    ' The message as a record of the message array of a program that writes its messages into its
    ' results file: the label's name (Label_Other), the number, component 0 and the values.
    Public Function Record() As String
        Return {"Note", "Warning", "Error"}(Severity - 1) & ";" & Code & ";0;" & Values
    End Function

End Class

' What every engine of a case does: keep the inputs, check them, run, hand back the results.
Public MustInherit Class EngineBase
    Implements IEDREngine, IDisposable

    Public Const NoErrorDescription As String = "No Error Descriptions available"
    ' Message number of missing inputs; the monitor of the thermal programs but Acol adds 1000.
    Public Const InputMissingMessage As Integer = 14

    Protected mScalars As IATVScalars
    Protected mArrays As IATVArrays
    Protected ReadOnly mResults As New Dictionary(Of String, Double)
    Protected ReadOnly mMessages As New List(Of EngineMessage)
    Private mMissingInputs As String = String.Empty
    Private mErrorDescription As String = String.Empty
    Private mErrorSource As String = NoErrorDescription
    Private mFileName As String = String.Empty
    Private ReadOnly mTubeLayout As New EngineTubeLayout

    ' Program name used in messages.
    Protected MustOverride ReadOnly Property ProgramName() As String

    ' Inputs the calculation cannot do without (scalar names of the case).
    Protected MustOverride ReadOnly Property NeededInputs() As String()

    ' Works out mResults and mMessages from the kept inputs; False when it cannot.
    Protected MustOverride Function Calculate() As Boolean

    ' Writes mResults into the case's result variables.
    Protected MustOverride Sub WriteResults(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays)

    Public Function TransferData(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays) As Integer Implements IEDREngine.TransferData
        mScalars = Scalars
        mArrays = Arrays
        Return 1
    End Function

    ' Marks each needed input that is empty with status 2 (incomplete); 1 when all are there.
    Public Function CheckData(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays) As Integer Implements IEDREngine.CheckData
        mScalars = Scalars
        mArrays = Arrays
        Dim missing As New List(Of String)
        For Each name As String In NeededInputs
            Dim scalar As IATVScalar = Scalars(name)
            If scalar Is Nothing OrElse scalar.IsEmpty() Then
                missing.Add(name)
                If scalar IsNot Nothing Then CType(scalar, Object).Status = 2
            End If
        Next
        mMissingInputs = String.Join(", ", missing)
        If missing.Count = 0 Then
            SetError(String.Empty, NoErrorDescription)
            Return 1
        End If
        SetError("Input missing: " & String.Join(", ", missing), ProgramName)
        Return 0
    End Function

    Public Sub Execute(ByVal Monitor As IEDRMonitor) Implements IEDREngine.Execute
        mResults.Clear()
        mMessages.Clear()
        Monitor.WinMon("RUN", ProgramName & ": calculation started")
        If mScalars Is Nothing OrElse CheckData(mScalars, mArrays) = 0 Then
            ' The names go into the text field that $A1 of the message reads (the 17th value).
            mMessages.Add(New EngineMessage(InputMissingMessage, 3, New String(";"c, 16) & mMissingInputs, ""))
        ElseIf Calculate() Then
            Monitor.WinMon("RUN", ProgramName & ": calculation finished")
        End If
        For Each msg As EngineMessage In mMessages
            Monitor.ATVWinMsg(msg.Code, msg.Severity, msg.Values)
        Next
    End Sub

    Public Function TransferResults(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays) As Integer Implements IEDREngine.TransferResults
        If mResults.Count = 0 Then Return 0
        WriteResults(Scalars, Arrays)
        Return 1
    End Function

    Public Sub GetErrorMsg(ByRef Description As String, ByRef Source As String) Implements IEDREngine.GetErrorMsg
        Description = mErrorDescription
        Source = mErrorSource
    End Sub

    ' The licence server of the engines refuses every request: the key information it hands back
    ' names the failed request, and GetErrorMsg then describes the refusal.
    Public Sub ThermoInit(ByRef KeyInfo As String) Implements IEDREngine.ThermoInit
        KeyInfo = "LICENSE_SERVER:" & ProgramName
        SetError("The licence server refused a licence for " & ProgramName & ".", "Licence server")
    End Sub

    Public Sub SetFileName(ByVal FileName As String) Implements IEDREngine.SetFileName
        mFileName = FileName
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            Return mFileName
        End Get
    End Property

    ' Reads the stream flows of an import file (.TAI, .ACI, ...): its plain-text input records, or
    ' the ThermalInput text of its XML form, in the layout the service's own loader reads
    ' (src/modHTFSLoadFile.vb). A record starts with its section number; "*" lines and lines
    ' starting with two spaces are skipped, and FINI, CHAN or EXEC ends the input. The letter after
    ' PROC in a 201 record gives the flow units (S or M: kg/h, B: lb/h); a 202 record starts a
    ' stream, numbered in columns 5-14 (T and X are Acol's streams 1 and 2); the numbers of the 203
    ' records that follow are the stream's component flows. Their sum becomes the stream's flow
    ' rate, StreamFlowName(stream). Nothing else of the engines' own input is known here.
    Public Sub ImportTAI(ByVal FileName As String, ByVal Monitor As IEDRMonitor, ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays) Implements IEDREngine.ImportTAI
        TransferData(Scalars, Arrays)
        Dim text As String = IO.File.ReadAllText(FileName)
        If text.TrimStart().StartsWith("<") Then
            Dim input As XElement = XDocument.Parse(text).Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "ThermalInput")
            text = If(input Is Nothing, "", input.Value)
        End If
        Dim flowUnit As String = "", stream As Integer
        Dim flows As New SortedDictionary(Of Integer, Double)
        For Each record As String In text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            If record.Trim() = "" OrElse record.Trim().StartsWith("*") OrElse record.StartsWith("  ") Then Continue For
            Dim section As String = Left(record.Trim(), 4)
            If section = "FINI" OrElse section = "CHAN" OrElse section = "EXEC" Then Exit For
            Dim fields As String() = record.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case Left(section, 3)
                Case "201"
                    Dim k As Integer = InStr(UCase(record), "PROC")
                    If k > 0 Then flowUnit = Left(Trim(Mid(record, k + 5)), 1)
                Case "202"
                    Dim number As String = Trim(Mid(record, 5, 10))
                    stream = If(number = "T", 1, If(number = "X", 2, CInt(Val(number))))
                Case "203"
                    If stream < 1 Then Continue For
                    If Not flows.ContainsKey(stream) Then flows(stream) = 0
                    For Each field As String In fields.Skip(1).Where(Function(f) IsNumeric(f))
                        flows(stream) += Val(field)
                    Next
            End Select
        Next
        Dim unit As String = If(flowUnit = "B", "lb/h", If(flowUnit = "S" OrElse flowUnit = "M", "kg/h", ""))
        For Each flow As KeyValuePair(Of Integer, Double) In flows
            Dim scalar As IATVScalar = If(unit = "" OrElse StreamFlowName(flow.Key) Is Nothing, Nothing, Scalars(StreamFlowName(flow.Key)))
            If scalar Is Nothing Then Continue For
            scalar.Value(unit) = flow.Value
            Monitor.WinMon("IMPORT", String.Format(Globalization.CultureInfo.InvariantCulture, "{0}: stream {1} flow rate {2} {3}", ProgramName, flow.Key, flow.Value, unit))
        Next
    End Sub

    ' Name of the case's flow-rate input of a stream (1-based), or Nothing when the engine has none.
    Protected Overridable Function StreamFlowName(ByVal stream As Integer) As String
        Return Nothing
    End Function

    Public ReadOnly Property TubeLayout() As IEDRTubeLayout Implements IEDREngine.TubeLayout
        Get
            Return mTubeLayout
        End Get
    End Property

    Public Sub Shutdown() Implements IEDREngine.Shutdown
        mScalars = Nothing
        mArrays = Nothing
    End Sub

    Public Sub Dispose() Implements IEDREngine.Dispose, IDisposable.Dispose
        Shutdown()
        mResults.Clear()
        mMessages.Clear()
    End Sub

    Protected Sub SetError(ByVal description As String, ByVal source As String)
        mErrorDescription = description
        mErrorSource = source
    End Sub

    ' Value of a kept scalar in SI base units, or Nothing when it is empty or missing.
    Protected Function InputSI(ByVal name As String) As Double?
        Dim scalar As IATVScalar = mScalars(name)
        If scalar Is Nothing OrElse scalar.IsEmpty() OrElse Not IsNumeric(scalar.ValuePureSI) Then Return Nothing
        Return CDbl(scalar.ValuePureSI)
    End Function

    ' Mean of the given points of a kept array in SI base units, or the fallback when none is given.
    Protected Function ArrayMeanSI(ByVal name As String, ByVal fallback As Double) As Double
        Dim arr As IATVArray = If(mArrays Is Nothing, Nothing, mArrays(name))
        If arr Is Nothing Then Return fallback
        Dim sum As Double, n As Integer
        For i As Short = 1 To arr.GetNonEmptySize()
            If IsNumeric(arr.ValuesPureSI(i)) Then
                sum += CDbl(arr.ValuesPureSI(i))
                n += 1
            End If
        Next
        Return If(n = 0, fallback, sum / n)
    End Function

End Class

' A two-stream exchanger: hot stream in/out, cold stream in/out, both flows. The heat load comes
' from the hot side (or the cold side when the hot outlet is not given), the missing outlet from the
' energy balance, the area from Q = U A LMTD (counter-current) and the price from the area.
' Messages: 11 the results; errors 12 (no outlet temperature given) and 13 (temperature cross).
Public MustInherit Class TwoStreamEngine
    Inherits EngineBase

    Private ReadOnly mProgramName As String
    ' Assumed overall heat-transfer coefficient, W/(m2*K).
    Protected ReadOnly AssumedU As Double
    ' Stream suffixes of the case's variables, e.g. "HS" and "CS".
    Protected ReadOnly HotSide As String
    Protected ReadOnly ColdSide As String
    ' Name of the price result array.
    Protected ReadOnly PriceArray As String

    Protected Sub New(ByVal programName As String, ByVal assumedU As Double, ByVal hotSide As String, ByVal coldSide As String, Optional ByVal priceArray As String = "arTotalPrice")
        mProgramName = programName
        Me.AssumedU = assumedU
        Me.HotSide = hotSide
        Me.ColdSide = coldSide
        Me.PriceArray = priceArray
    End Sub

    Protected Overrides ReadOnly Property ProgramName() As String
        Get
            Return mProgramName
        End Get
    End Property

    Protected Overrides Function StreamFlowName(ByVal stream As Integer) As String
        Return If(stream = 1, InputName("FlRa", HotSide), If(stream = 2, InputName("FlRa", ColdSide), Nothing))
    End Function

    ' Name of a stream's input in the case: kind ("TempIn", "TempOut" or "FlRa") and side suffix.
    Protected Overridable Function InputName(ByVal kind As String, ByVal side As String) As String
        Return kind & side
    End Function

    ' Heat capacity used when the case gives none (water), J/(kg*K).
    Public Const DefaultHeatCapacity As Double = 4187.0

    Protected Overrides ReadOnly Property NeededInputs() As String()
        Get
            Return New String() {InputName("TempIn", HotSide), InputName("TempIn", ColdSide), InputName("FlRa", HotSide), InputName("FlRa", ColdSide)}
        End Get
    End Property

    Protected Overrides Function Calculate() As Boolean
        Dim tHotIn As Double = InputSI(InputName("TempIn", HotSide)).Value
        Dim tColdIn As Double = InputSI(InputName("TempIn", ColdSide)).Value
        Dim flowHot As Double = InputSI(InputName("FlRa", HotSide)).Value
        Dim flowCold As Double = InputSI(InputName("FlRa", ColdSide)).Value
        Dim tHotOut As Double? = InputSI(InputName("TempOut", HotSide))
        Dim tColdOut As Double? = InputSI(InputName("TempOut", ColdSide))
        Dim cpHot As Double = ArrayMeanSI("SpHtLiq" & HotSide, DefaultHeatCapacity)
        Dim cpCold As Double = ArrayMeanSI("SpHtLiq" & ColdSide, DefaultHeatCapacity)
        Dim q As Double

        If tHotOut.HasValue Then
            q = flowHot * cpHot * (tHotIn - tHotOut.Value)
            tColdOut = tColdIn + q / (flowCold * cpCold)
        ElseIf tColdOut.HasValue Then
            q = flowCold * cpCold * (tColdOut.Value - tColdIn)
            tHotOut = tHotIn - q / (flowHot * cpHot)
        Else
            mMessages.Add(New EngineMessage(12, 3))
            Return False
        End If

        Dim dt1 As Double = tHotIn - tColdOut.Value
        Dim dt2 As Double = tHotOut.Value - tColdIn
        If q <= 0 OrElse dt1 <= 0 OrElse dt2 <= 0 Then
            mMessages.Add(New EngineMessage(13, 3))
            Return False
        End If
        Dim lmtd As Double = If(Math.Abs(dt1 - dt2) < 0.000001, dt1, (dt1 - dt2) / Math.Log(dt1 / dt2))
        Dim area As Double = q / (AssumedU * lmtd)

        mResults("HeatLoad") = q
        mResults("Area") = area
        mResults("LMTD") = lmtd
        mResults("TempOut" & HotSide) = tHotOut.Value
        mResults("TempOut" & ColdSide) = tColdOut.Value
        mResults("Price") = 20000.0 + 1500.0 * area
        ' Heat load (W, unit 5), LMTD (K) and U (W/(m2*K)) as plain numbers, area (m2, unit 6).
        mMessages.Add(New EngineMessage(11, 1, q, 5, Math.Round(lmtd, 2), 0, AssumedU, 0, area, 6))
        Return True
    End Function

    Protected Overrides Sub WriteResults(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays)
        SetResultSI(Scalars, "HeatLoad", mResults("HeatLoad"))
        SetResultSI(Scalars, "AreaActual", mResults("Area"))
        SetResultSI(Scalars, "OptPathOffset", 0)
        Dim price As IATVArray = Arrays(PriceArray)
        If price IsNot Nothing Then price.SetField(CStr(Math.Round(mResults("Price"), 2)), 1)
    End Sub

    Protected Shared Sub SetResultSI(ByVal Scalars As IATVScalars, ByVal name As String, ByVal value As Double)
        Dim scalar As IATVScalar = Scalars(name)
        If scalar IsNot Nothing Then scalar.ValuePureSI = value
    End Sub

End Class

' Shell and tube thermal program (Tasc).
Public Class AspenShellTubeEngineWrapper
    Inherits TwoStreamEngine

    Public Sub New()
        MyBase.New("Tasc", 500.0, "HS", "CS")
    End Sub

End Class

' Air cooler (Acol): tube side cooled by the outside air, whose inputs have names of their own
' (the import of process files, src/modPSFImport.vb, and the transfer to Acol, src/ATVService.UpdateApp.vb).
Public Class AspenAircooledEngineWrapper
    Inherits TwoStreamEngine

    Public Sub New()
        MyBase.New("Acol", 50.0, "TS", "OT", "arTotPrice")
    End Sub

    Protected Overrides Function InputName(ByVal kind As String, ByVal side As String) As String
        If side <> ColdSide Then Return MyBase.InputName(kind, side)
        Return If(kind = "TempIn", "TempAirInlet", If(kind = "TempOut", "TempAirOutlet", "FlRaAirSide"))
    End Function

End Class

' Plate exchanger (Aple): the unit is made of whole plates of an assumed area; the area ratio is
' the area of those plates over the area the duty needs.
Public Class AspenPlateEngineWrapper
    Inherits TwoStreamEngine

    ' Assumed heat-transfer area of one plate, m2.
    Public Const PlateArea As Double = 0.5

    Public Sub New()
        MyBase.New("Aple", 2500.0, "HS", "CS")
    End Sub

    Protected Overrides Sub WriteResults(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays)
        MyBase.WriteResults(Scalars, Arrays)
        Dim ratio As Double = Math.Ceiling(mResults("Area") / PlateArea) * PlateArea / mResults("Area")
        SetResultSI(Scalars, "AreaRatio", ratio)
        Dim ratios As IATVArray = Arrays("arAreaRatio")
        If ratios IsNot Nothing Then ratios.SetField(CStr(Math.Round(ratio, 4)), 1)
    End Sub

End Class

' Plate-fin exchanger (PlateFin).
Public Class AspenPlateFinEngineWrapper
    Inherits TwoStreamEngine

    Public Sub New()
        MyBase.New("PlateFin", 300.0, "HS", "CS")
    End Sub

End Class

' Coil-wound exchanger (CoilWound).
Public Class AspenCoilWoundEngineWrapper
    Inherits TwoStreamEngine

    Public Sub New()
        MyBase.New("CoilWound", 800.0, "HS", "CS")
    End Sub

End Class

' Fired heater (Fire): the process stream (CS) is heated by the flue gas (HS); the heat load is the
' duty taken up by the process stream, the area the radiant and convection surface it needs. The
' program reports the level of output it wrote, which the service reads as its sign of results.
Public Class AspenFiredHeaterEngineWrapper
    Inherits TwoStreamEngine

    Public Sub New()
        MyBase.New("Fire", 40.0, "HS", "CS")
    End Sub

    Protected Overrides Sub WriteResults(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays)
        MyBase.WriteResults(Scalars, Arrays)
        SetResultSI(Scalars, "Calc_OutputLevel", 1)
    End Sub

End Class

' Shell and tube mechanical program (Teams; Teamsc runs the same model as a batch program, see
' TEAMSWrapper): the wall thickness of the shell from the design pressure by the thin-wall formula
' t = P D / (2 S E - 1.2 P), with an assumed allowable stress. The engine reads the input file the
' service wrote for the run (.BJT, values in the engine's unit set) and writes beside it the results
' file (.BOU), the text results (.BJX) and the drawings (.BFD).
Public Class AspenSTMechEngineWrapper
    Inherits EngineBase

    ' Assumed allowable stress (Pa) and joint efficiency.
    Public Const AllowableStress As Double = 138000000.0
    Public Const JointEfficiency As Double = 0.85
    ' Message numbers: the thickness worked out; a pressure the shell cannot hold.
    Public Const ThicknessMessage As Integer = 2011
    Public Const PressureMessage As Integer = 2012
    ' Units of pressure and length of the engine's unit sets 1-3 (as the rows of BJACUOM), and the
    ' pascals in each pressure unit.
    Private Shared ReadOnly PressureUnits As String() = {"", "psi", "kPa", "kgf/cm2"}
    Private Shared ReadOnly LengthUnits As String() = {"", "in", "mm", "mm"}
    Private Shared ReadOnly Pascals As Double() = {0, 6894.757293168361, 1000.0, 98066.5}

    Protected Overrides ReadOnly Property ProgramName() As String
        Get
            Return "Teams"
        End Get
    End Property

    Protected Overrides ReadOnly Property NeededInputs() As String()
        Get
            Return New String() {"DesPressSS", "ShlCylID"}
        End Get
    End Property

    ' The file name the service gives is the input file's with the design code appended (".BJT1").
    Protected Overrides Function Calculate() As Boolean
        Dim inpFile As String = Path.ChangeExtension(FileName, ".BJT")
        Dim input As EngineInputFile = EngineInputFile.Read(inpFile)
        Using output As New EngineResultFile(Path.ChangeExtension(inpFile, ".BOU"), input.AppName)
            mMessages.Add(Design(input, output))
        End Using
        Return mMessages(0).Code = ThicknessMessage
    End Function

    ' The results reach the case through the results file.
    Protected Overrides Sub WriteResults(ByVal Scalars As IATVScalars, ByVal Arrays As IATVArrays)
    End Sub

    ' Works out the shell thickness from an input file (engine units: the allowable stress is taken
    ' into its pressure unit) and writes the thickness and the message into the results file and,
    ' beside it, the text results and the drawings under the Teams names of BFDDrawingList: the shell
    ' in section, the tubesheet (the shell's outer diameter) and the bundle (its inner diameter).
    ' Returns the message.
    Public Shared Function Design(ByVal input As EngineInputFile, ByVal output As EngineResultFile) As EngineMessage
        Dim p As Double? = input.Number("DesPressSS"), d As Double? = input.Number("ShlCylID")
        Dim units As Integer = input.UnitSet
        Dim message As New EngineMessage(InputMissingMessage, 3)
        Dim t As Double
        If p.HasValue AndAlso d.HasValue Then
            t = p.Value * d.Value / (2 * AllowableStress / Pascals(units) * JointEfficiency - 1.2 * p.Value)
            ' Thickness and pressure with their unit codes (3 length, 2 pressure).
            message = If(t > 0, New EngineMessage(ThicknessMessage, 1, t, 3, p.Value, 2), New EngineMessage(PressureMessage, 3))
        End If
        output.Message(message.Record())
        If t <= 0 Then Return message
        output.Scalar("ShlCylThk", t)

        Dim r As Double = d.Value / 2, outer As Double = r + t
        Dim text As String = String.Format(Globalization.CultureInfo.InvariantCulture,
            "[Section Start] TeamsReport{0}Design pressure {1:0.###} {2}{0}Shell inner diameter {3:0.###} {4}{0}Shell thickness {5:0.###} {4}{0}[Section End]{0}",
            vbLf, p.Value, PressureUnits(units), d.Value, LengthUnits(units), t)
        File.WriteAllText(Path.ChangeExtension(output.FileName, ".BJX"), text)
        text = String.Format(Globalization.CultureInfo.InvariantCulture,
            "DRAWING TEAMS_Setting plan{0}CIRCLE 0 0 {1}{0}CIRCLE 0 0 {2}{0}TEXT {3} {3} {4} Shell {5:0.###} x {6:0.###} {7}{0}END{0}" &
            "DRAWING TEAMS_Tubesheet layout{0}CIRCLE 0 0 {1}{0}LINE {3} 0 {1} 0{0}LINE 0 {3} 0 {1}{0}END{0}" &
            "DRAWING TEAMS_Bundle{0}CIRCLE 0 0 {2}{0}END{0}",
            vbLf, outer, r, -outer, outer / 10, d.Value, t, LengthUnits(units))
        File.WriteAllText(Path.ChangeExtension(output.FileName, ".BFD"), text)
        Return message
    End Function

End Class
