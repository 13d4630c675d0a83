' Stand-in for the batch engines of UnmanagedEngineWrapper.dll (part of the stand-in described in
' Engines.vb); written from this project's callers. ATVService.LoadAppVB creates
' UnmanagedEngineWrapper.<NAME>Wrapper and calls <NAME>(hWnd, progPath, inpFile, runOpt, nNum,
' monitor): the engine reads the input file the service wrote (SaveAppToEngFile, .BJT), works out
' its results and writes them beside it as the .BOU file LoadResultsFromFile reads (records of tag,
' value, count and count pairs of value and algorithm note; "Message" records go to the message
' array; an [EndApplication] line ends them). Values in both files are in the engine's unit set. Returns 0 on success, otherwise an
' execution error number.

Imports System.IO
Imports ATVInterfacesVB

' The inputs of one .BJT file: scalars (name -> value in engine units) and arrays.
Public Class EngineInputFile

    Public ReadOnly Scalars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Arrays As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Public Property AppName() As String = String.Empty
    ' The engine's unit set (1-3) the values are in.
    Public Property UnitSet() As Integer

    ' Reads the program and the engine's unit set from the [BeginApplication] line (its second and
    ' sixth fields) and the sections [Input-Scalar] and [Input-Array]: a scalar row is name, value,
    ' unit, text, number, value in engine units; an array header is name, "", unit, "", number,
    ' count, followed by count rows of value, text, value in engine units.
    Public Shared Function Read(ByVal fileName As String) As EngineInputFile
        Dim result As New EngineInputFile
        Dim section As String = String.Empty
        Dim lines As String() = File.ReadAllLines(fileName)
        Dim i As Integer = 0
        Do While i < lines.Length
            Dim fields As List(Of String) = SplitFields(lines(i))
            i += 1
            If fields.Count = 0 Then Continue Do
            If fields(0).StartsWith("[") Then
                section = fields(0)
                If section = "[BeginApplication]" AndAlso fields.Count > 5 Then
                    result.AppName = fields(1)
                    result.UnitSet = CInt(Val(fields(5)))
                End If
                Continue Do
            End If
            Select Case section
                Case "[Input-Scalar]"
                    If fields.Count >= 6 Then result.Scalars(fields(0)) = fields(5)
                Case "[Input-Array]"
                    If fields.Count >= 6 Then
                        Dim values As New List(Of String)
                        For n As Integer = 1 To CInt(Val(fields(5)))
                            If i >= lines.Length Then Exit For
                            Dim row As List(Of String) = SplitFields(lines(i))
                            i += 1
                            values.Add(If(row.Count >= 3, row(2), String.Empty))
                        Next
                        result.Arrays(fields(0)) = values
                    End If
            End Select
        Loop
        Return result
    End Function

    ' Number of a scalar, or Nothing when it is not in the file.
    Public Function Number(ByVal name As String) As Double?
        Dim text As String = Nothing
        If Not Scalars.TryGetValue(name, text) OrElse Not IsNumeric(text) Then Return Nothing
        Return Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' The fields of one line as the service writes them: comma-separated, text in double quotes.
    Public Shared Function SplitFields(ByVal line As String) As List(Of String)
        Dim fields As New List(Of String)
        Dim pos As Integer = 0
        Do While pos < line.Length
            Dim value As String
            If line(pos) = """"c Then
                Dim closing As Integer = line.IndexOf(""""c, pos + 1)
                If closing < 0 Then closing = line.Length
                value = line.Substring(pos + 1, closing - pos - 1)
                pos = line.IndexOf(","c, closing)
            Else
                Dim comma As Integer = line.IndexOf(","c, pos)
                value = If(comma < 0, line.Substring(pos), line.Substring(pos, comma - pos)).Trim()
                pos = comma
            End If
            fields.Add(value)
            If pos < 0 Then Exit Do
            pos += 1
        Loop
        Return fields
    End Function

End Class

' The result file of a batch run, written as LoadResults reads it.
Public Class EngineResultFile
    Implements IDisposable

    Private ReadOnly mWriter As StreamWriter
    Private ReadOnly mAppName As String
    Public ReadOnly FileName As String

    Public Sub New(ByVal fileName As String, ByVal appName As String)
        mWriter = New StreamWriter(fileName, False)
        mAppName = appName
        Me.FileName = fileName
    End Sub

    Public Sub Scalar(ByVal name As String, ByVal value As Double)
        mWriter.WriteLine(Quote(name) & "," & Quote(Format(value)) & ",0")
    End Sub

    Public Sub Array(ByVal name As String, ByVal values As IList(Of Double))
        Dim line As New Text.StringBuilder(Quote(name) & "," & Quote("") & "," & values.Count)
        For Each value As Double In values
            line.Append("," & Quote(Format(value)) & "," & Quote(""))
        Next
        mWriter.WriteLine(line.ToString())
    End Sub

    Public Sub Message(ByVal text As String)
        mWriter.WriteLine(Quote("Message") & "," & Quote(text.Replace("""", "'")) & ",0")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The end line: tag, program, count 0, then a field the reader skips as the rest of the line.
        mWriter.WriteLine(Quote("[EndApplication]") & "," & Quote(mAppName) & ",0,0")
        mWriter.Dispose()
    End Sub

    Private Shared Function Quote(ByVal text As String) As String
        Return """" & text & """"
    End Function

    Private Shared Function Format(ByVal value As Double) As String
        Return value.ToString("R", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

' One batch program: reads the input file, calculates, writes the result file.
Public MustInherit Class BatchEngine

    ' Execution error number when an input the calculation needs is missing.
    Public Const InputMissingError As Integer = 1250

    Protected ReadOnly ProgramName As String

    Protected Sub New(ByVal programName As String)
        Me.ProgramName = programName
    End Sub

    ' Works out the results from the inputs into the result file; returns 0 or an error number.
    Protected MustOverride Function Calculate(ByVal input As EngineInputFile, ByVal output As EngineResultFile, ByVal monitor As IEDRMonitor) As Integer

    Protected Function RunBatch(ByVal inpFile As String, ByVal monitor As IEDRMonitor) As Integer
        If Not File.Exists(inpFile) Then Return InputMissingError
        Dim input As EngineInputFile = EngineInputFile.Read(inpFile)
        If monitor IsNot Nothing Then monitor.WinMon("RUN", ProgramName & ": calculation started")
        Dim ret As Integer
        Using output As New EngineResultFile(Path.ChangeExtension(inpFile, ".BOU"), input.AppName)
            ret = Calculate(input, output, monitor)
        End Using
        If monitor IsNot Nothing Then monitor.WinMon("RUN", ProgramName & ": calculation ended with " & ret)
        Return ret
    End Function

End Class

' Physical properties program (Props): a table of temperature points from the inlet to the outlet
' temperature (5 points), in the engine's units.
Public Class PROPSWrapper
    Inherits BatchEngine

    Public Const Points As Integer = 5

    Public Sub New()
        MyBase.New("Props")
    End Sub

    Public Function PROPS(ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFile As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Return RunBatch(inpFile, monitor)
    End Function

    Protected Overrides Function Calculate(ByVal input As EngineInputFile, ByVal output As EngineResultFile, ByVal monitor As IEDRMonitor) As Integer
        Dim tIn As Double? = input.Number("TempIn")
        Dim tOut As Double? = input.Number("TempOut")
        If Not tIn.HasValue OrElse Not tOut.HasValue Then
            output.Message("Props: inlet and outlet temperatures are needed")
            Return InputMissingError
        End If
        Dim temps As New List(Of Double)
        For i As Integer = 0 To Points - 1
            temps.Add(tIn.Value + (tOut.Value - tIn.Value) * i / (Points - 1))
        Next
        output.Array("TemperaturePoints", temps)
        output.Message("Props: " & Points & " temperature points")
        Return 0
    End Function

End Class

' Batch programs whose calculation the stand-in does not have: they read the input and answer with
' a message and error 1250 (the calculation finished without results).
Public MustInherit Class NoCalculationBatchEngine
    Inherits BatchEngine

    Protected Sub New(ByVal programName As String)
        MyBase.New(programName)
    End Sub

    Protected Overrides Function Calculate(ByVal input As EngineInputFile, ByVal output As EngineResultFile, ByVal monitor As IEDRMonitor) As Integer
        output.Message(ProgramName & ": this engine stand-in has no calculation for the program (" & input.Scalars.Count & " inputs read)")
        Return InputMissingError
    End Function

End Class

Public Class HETRANWrapper
    Inherits NoCalculationBatchEngine
    Public Sub New()
        MyBase.New("Hetran")
    End Sub
    Public Function HETRAN(ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFile As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Return RunBatch(inpFile, monitor)
    End Function
End Class

Public Class AEROTRANWrapper
    Inherits NoCalculationBatchEngine
    Public Sub New()
        MyBase.New("Aerotran")
    End Sub
    Public Function AEROTRAN(ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFile As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Return RunBatch(inpFile, monitor)
    End Function
End Class

' Shell and tube mechanical program as a batch run (Teamsc): the Teams engine's model
' (AspenSTMechEngineWrapper.Design), its messages in the results file.
Public Class TEAMSWrapper
    Inherits BatchEngine
    Public Sub New()
        MyBase.New("Teamsc")
    End Sub
    Public Function TEAMS(ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFile As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Return RunBatch(inpFile, monitor)
    End Function
    Protected Overrides Function Calculate(ByVal input As EngineInputFile, ByVal output As EngineResultFile, ByVal monitor As IEDRMonitor) As Integer
        Return If(AspenSTMechEngineWrapper.Design(input, output).Code = AspenSTMechEngineWrapper.ThicknessMessage, 0, InputMissingError)
    End Function
End Class

Public Class ENSEAWrapper
    Inherits NoCalculationBatchEngine
    Public Sub New()
        MyBase.New("Ensea")
    End Sub
    Public Function ENSEA(ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFile As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Return RunBatch(inpFile, monitor)
    End Function
End Class

Public Class QCHEXWrapper
    Inherits NoCalculationBatchEngine
    Public Sub New()
        MyBase.New("Qchex")
    End Sub
    Public Function QCHEX(ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFile As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Return RunBatch(inpFile, monitor)
    End Function
End Class

Public Class METALSWrapper
    Inherits NoCalculationBatchEngine
    Public Sub New()
        MyBase.New("Metals")
    End Sub
    Public Function METALS(ByVal hWnd As Integer, ByVal progPath As String, ByVal inpFile As String, ByVal runOpt As String, ByVal nNum As Integer, ByVal monitor As IEDRMonitor) As Integer
        Return RunBatch(inpFile, monitor)
    End Function
End Class
