' Shared helpers and declarations for the application. They cover native entry points for license
' checks and file conversion, locale-aware reading of numbers from text, translation between
' stored text and typed values by category code, and file helpers for temp folders, unique names
' and a file's description text. Number parsing (CDouble) and validation (IsNum) each find the
' current locale's decimal separator once, by formatting Val("1.1"), and cache it: a Static in
' CDouble and module fields in IsNum. GetCategory turns a type-name prefix into codes 0 to 8,
' which GetData and GetStringData switch on; codes 0 to 6 follow AtvDataType's order. The
' undefined sentinels mark missing numbers in the Trim helpers and in GetData, and CorrectUnit
' relies on GetMajorVersion to read a file's version.
Option Strict Off
Option Explicit On
Imports ATVPropertiesHelper
Imports ATVInterfaces
Imports ATVInterfacesVB
Imports ATVService
Imports ATVApp
Imports System.Runtime.InteropServices
Imports System.IO
Imports ATVDB2Exchanger
Imports System.Text.RegularExpressions
Module modCommon
    ''' <summary>
    ''' The fifteen LF_ field constants take each value from 1 to 15 once, so LF_COLS, also 15,
    ''' matches their count.
    ''' </summary>
    Public Const LF_TUBETYPE As Short = 14
    Public Const LF_VENDOR As Short = 9
    Public Const LF_FINSPERINCH As Short = 3
    Public Const LF_FINHEIGHT As Short = 6
    Public Const LF_FINTHICKNESS As Short = 7
    Public Const LF_TUBEOD As Short = 1
    Public Const LF_TUBEROOTDIAMETER As Short = 5
    Public Const LF_TUBETHICKNESSUNDERFINS As Short = 4
    Public Const LF_TUBEWALLTHICKNESS As Short = 2
    Public Const LF_MATERIALS As Short = 15
    Public Const LF_AOAI As Short = 8
    Public Const LF_AO As Short = 11
    Public Const LF_AI As Short = 12
    Public Const LF_CATALOGUENO As Short = 10
    Public Const LF_FINSECTIONID As Short = 13
    Public Const LF_COLS As Short = 15
    Public Const PHYSICALHEIGHT As Short = 111
    Public Const PHYSICALWIDTH As Short = 110
    Public Const GWL_WNDPROC As Short = -4
    Private Const WM_USER As Integer = 1024


    ''' <summary>
    ''' These values are the Windows system-color indexes; COLOR_ADJ_MAX and COLOR_ADJ_MIN bound an
    ''' adjustment range of -100 to 100.
    ''' </summary>
    Public Const COLOR_WINDOWTEXT As Short = 8
    Public Const COLOR_WINDOWFRAME As Short = 6
    Public Const COLOR_WINDOW As Short = 5
    Public Const COLOR_MENU As Short = 4
    Public Const COLOR_INACTIVECAPTIONTEXT As Short = 19
    Public Const COLOR_INACTIVECAPTION As Short = 3
    Public Const COLOR_INACTIVEBORDER As Short = 11
    Public Const COLOR_HIGHLIGHTTEXT As Short = 14
    Public Const COLOR_HIGHLIGHT As Short = 13
    Public Const COLOR_GRAYTEXT As Short = 17
    Public Const COLOR_CAPTIONTEXT As Short = 9
    Public Const COLOR_BTNTEXT As Short = 18
    Public Const COLOR_BTNSHADOW As Short = 16
    Public Const COLOR_BTNHIGHLIGHT As Short = 20
    Public Const COLOR_BTNFACE As Short = 15
    Public Const COLOR_BACKGROUND As Short = 1
    Public Const COLOR_APPWORKSPACE As Short = 12
    Public Const COLOR_ACTIVEBORDER As Short = 10
    Public Const COLOR_ACTIVECAPTION As Short = 2
    Public Const COLOR_ADJ_MAX As Short = 100
    Public Const COLOR_ADJ_MIN As Short = -100

    ''' <summary>
    ''' Sentinels meaning "no value": TrimSingle and TrimReal return ATVUndefinedSingle, and GetData
    ''' returns ATVUndefinedInt, including for the text "-1E+35".
    ''' </summary>
    Public Const ATVUndefinedInt As Short = -30000
    Public Const ATVUndefinedSingle As Double = -1E+35


    'Helper macros for signature definition to used in Aspen EDR for new design eval file and export file
    Public Const FileSignature As String = "AspenTech/EDR"
    Public Const OldFileSignature As String = "AspenTech/B-JAC"

    Private mPreMP As Integer
    ''' <summary>
    ''' Cache for IsNum: nDecimal is 0 until the first numeric check, which then sets it to the
    ''' separator's length and stores the separator in sDecimal.
    ''' </summary>
    Private sDecimal As String
    Private nDecimal As Short

    Private mPreMsgWinProc As Integer
    Private mMsgForm As Object

    Delegate Function SetWindowCallback(ByVal hw As Integer, ByVal uMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    ''' <summary>
    ''' Each native entry point is bound by its exact name with ANSI strings, and SetLastError lets
    ''' callers read the Win32 error code through Marshal.GetLastWin32Error after a call.
    ''' </summary>
    <DllImport("SecuChk.dll",
    entrypoint:="SecurityLoginVB",
    ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)> Public Function SecurityLoginVB(service As Integer) As Integer
    End Function

    <DllImport("SecuChk.dll",
    entrypoint:="SecurityLogout",
    ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)> Public Sub SecurityLogout()
    End Sub
    <DllImport("SecuChk.dll",
    entrypoint:="AppLogout",
    ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)> Public Sub AppLogout(AppType As Integer)
    End Sub
    <DllImport("SecuChk.dll",
    entrypoint:="GetKeyTypeSetting",
    ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)> Public Function GetKeyTypeSetting() As Integer
    End Function
    <DllImport("SecuChk.dll",
    entrypoint:="GetHaspLastStatus",
    ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)> Public Function GetHaspLastStatus() As Integer
    End Function
    ''' <summary>
    ''' VBByRefStr passes the String by reference, so text written by the native function comes back
    ''' in the caller's variable.
    ''' </summary>
    <DllImport("SecuChk.dll",
    entrypoint:="GetLMMessage",
    ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)> Public Function GetLMMessage(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef LMMessage As String) As Integer

    End Function

    <DllImport("SecuChk.dll",
    entrypoint:="GetLMStatus",
    ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
    SetLastError:=True)> Public Function GetLMStatus() As Integer

    End Function

    <DllImport("SecuChk.dll",
 entrypoint:="SetBJACPath",
 ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
 SetLastError:=True)> Public Sub SetBJACPath(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef sPath As String)

    End Sub

    ''' <summary>
    ''' Both converters take the input file name and a temp file name as by-reference strings plus
    ''' an integer argument, and return an integer status.
    ''' </summary>
    <DllImport("HTRI2BJAC.dll",
 entrypoint:="HTRI2BJAC",
 ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
 SetLastError:=True)>
    Public Function HTRI2BJAC(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef HTRIName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef TempFile As String, ByVal Prog As Integer) As Integer
    End Function

    <DllImport("TASC2TEAMS.dll",
       entrypoint:="TASC2TEAMS",
       ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
       SetLastError:=True)>
    Public Function TASC2TEAMS(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef TASCName As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef TempFile As String, ByVal Prog As Integer) As Integer
    End Function

    <DllImport("regaid.dll", entrypoint:="CHECKASPENPLUS", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> Public Function CHECKASPENPLUS() As Integer

    End Function

    ' This functions Returns a unique string name with fileName(prefix + unique number).file Extension
    Public Function GetUniqueFileName(fileLocation As String, preSz As String, fileExtension As String) As [String]

        ' fileLocation is joined by plain concatenation, so it must end in a path separator, as
        ' the path from GetBjacTempPath does.
        Dim possibleName As [String] = fileLocation & GetUniqueName(preSz) & fileExtension
        Dim index As Integer = 1

        While File.Exists(possibleName) AndAlso index <= 5
            possibleName = fileLocation & GetUniqueName(preSz & index) & fileExtension
        End While

        Return possibleName
    End Function
    Public Function GetUniqueName(preSz As Object) As String

        ' The seed mixes the millisecond tick count with the process Id, and the hex of the seed
        ' is also appended to the name.
        Dim tickCount As Integer = Environment.TickCount + Process.GetCurrentProcess().Id

        ' initiate the generator with seed value = tickcount. This will always generate a unique number
        ' because we add current process Id to tick count
        Dim r As Random = New Random(tickCount)

        ' generate next random number
        Dim rInt As String = Hex(r.Next(1, 999999999)) & Hex(tickCount)
        ' Only the first two characters of preSz survive, so a prefix "TMPFILE" gives "TM"
        ' followed by the hex digits of the random number and the seed.
        Return Left(preSz, 2) & rInt
    End Function

    'sValue should enough precise been converted into Single
    'or there is DataError , e.g. "92888623.333333333333333" => 9.288862466430664E+07
    Public Function CSingle(sValue As String) As Single
        ' Narrowing CDouble's Double to Single keeps about seven significant digits.
        Return CDouble(sValue)
    End Function

    Public Function CDouble(sValue As String) As Double
        Static decimalSeparator As Char
        ' A Char field starts as character 0, so the separator is worked out on the first call
        ' only and then reused for the life of the process.
        If Asc(decimalSeparator) = 0 Then
            ' Val always reads "1.1" with a dot, but CStr formats the result with the current
            ' culture, so the second character is the locale's decimal separator.
            decimalSeparator = Mid(CStr(Val("1.1")), 2, 1)
        End If
        If decimalSeparator = "." Then
            'US Region setting
            Return Val(sValue)
        Else
            Dim s As String = sValue
            Dim i As Short

            Dim sUS As String = "."
            ' Only the first locale separator is swapped for a dot, because Val reads dots only.
            ' Under a comma locale, "3,5" becomes "3.5" and gives 3.5, and Val stops at the first
            ' character it cannot read.
            i = InStr(1, sValue, decimalSeparator.ToString)
            If i > 0 Then Mid(s, i, 1) = sUS
            Return Val(s)
        End If
    End Function

    Public Function TrimNull(v As Object, Optional ByRef sDef As String = "") As String
        ' Any non-string value, such as a number, returns sDef just as Nothing and DBNull do; a
        ' string comes back unchanged.
        If (v Is Nothing Or IsDBNull(v)) Or (VarType(v) <> Microsoft.VisualBasic.VariantType.String) Then
            Return sDef
        Else
            Return v
        End If
    End Function

    Public Function TrimSingle(v As Object) As Single
        ' DBNull and anything that fails IsNum, including text with the wrong decimal separator
        ' for the locale, give ATVUndefinedSingle.
        If IsDBNull(v) Or Not IsNum(v) Then
            Return ATVUndefinedSingle
        Else
            Return CType(v, Single)
        End If
    End Function

    ''' <summary>
    ''' An invalid v returns the supplied default converted to Single, or ATVUndefinedSingle when no
    ''' default is passed.
    ''' </summary>
    Public Function TrimReal(v As Object, Optional ByVal Default_Renamed As Object = Nothing) As Single
        If IsDBNull(v) Or Not IsNum(v) Then
            If (IsNothing(Default_Renamed)) Or (IsNothing(Default_Renamed)) Then
                Return ATVUndefinedSingle
            Else : Return CType(Default_Renamed, Single)
            End If
        End If
        Return CType(v, Single)
    End Function

    ''' <summary>
    ''' CType to Short rounds fractions to the nearest even integer and throws OverflowException
    ''' outside -32768 to 32767; TrimLng does the same for the Integer range.
    ''' </summary>
    Public Function TrimInt(v As Object, Optional Default_Renamed As Short = 0) As Short
        If IsDBNull(v) Or Not IsNum(v) Then
            Return Default_Renamed
        Else
            Return CType(v, Short)
        End If
    End Function

    Public Function TrimLng(v As Object, Optional Default_Renamed As Integer = 0) As Integer
        If IsDBNull(v) Or Not IsNum(v) Then
            Return Default_Renamed
        Else
            Return CType(v, Integer)
        End If
    End Function

    Public Function GetCategory(vData As String) As Short
        Dim sType As String = Left(vData, 2).ToUpperInvariant
        ' Matching uses the first two letters in upper case, so "list" and "LIST" both give 1. Any
        ' other prefix, including an empty string, assigns nothing and returns the Short default
        ' 0, the same code as PQ.
        Select Case sType
            Case "PQ"
                GetCategory = CShort(0)
            Case "LI"
                GetCategory = CShort(1)
            Case "NU"
                GetCategory = CShort(2)
            Case "ST"
                GetCategory = CShort(3)
            Case "BO"
                GetCategory = CShort(4)
            Case "VO"
                GetCategory = CShort(5)
            Case "ME"
                GetCategory = CShort(6)
            Case "IN"
                GetCategory = CShort(7)
            Case "UN"
                GetCategory = CShort(8)
        End Select
    End Function

    ''' <summary>
    ''' Turns stored text into a typed value using a code from GetCategory: a Single for codes 0 and
    ''' 2, an Integer for 1, a Boolean for 4, and a String otherwise.
    ''' </summary>
    Public Function GetData(v As Object, Category As Short) As Object
        Select Case Category
            Case 0, 2 'ATV_CATEGORY_PQ 
                ' Text that does not begin with a number makes Val return 0. CSingle then reads
                ' the leading number with the locale separator normalized, so "12.5abc" gives 12.5
                ' and "abc" gives 0.
                If Not IsNum(CStr(Val(v))) Then
                    Return 0
                Else
                    Return CSingle(v)
                End If
            ' Empty text and the text of ATVUndefinedSingle both map to ATVUndefinedInt, so a
            ' missing value keeps its "undefined" meaning when read as an integer.
            Case 1 'ATV_CATEGORY_ARRAY_VOCAB
                ' Handle empty string returned from Text Scalar and List vocabs
                If (String.IsNullOrEmpty(v)) Then
                    Return ATVUndefinedInt
                End If
                ' Handle numbers returned from Text Scalar and List vocabs
                If Not (IsNum(CStr(Val(v)))) Then
                    Return ATVUndefinedInt
                Else
                    If (Trim(v) = "-1E+35") Then
                        Return ATVUndefinedInt
                    End If
                    Return CInt(v)
                End If
            Case 4 'ATV_CATEGORY_BOOL
                ' Only the exact text "1" is True; "True", "0" and "" all give False.
                If (CType(v, String) = "1") Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return CStr(v)
        End Select
    End Function

    ''' <summary>
    ''' Reverse of GetData: a typed value becomes the text that is stored. Codes 0, 1 and 2 give an
    ''' empty string for anything IsNum rejects.
    ''' </summary>
    Public Function GetStringData(v As Object, Category As Short) As String
        Dim s As String
        Select Case Category
            Case 0, 2, 1 'ATV_CATEGORY_PQ 
                If Not IsNum(v) Then
                    s = ""
                Else
                    s = CType(v, String)
                End If
            Case 4 'ATV_CATEGORY_BOOL
                s = CType(v, String)
                ' Booleans are stored as "1" for any value other than "", "0" and "False". "False"
                ' becomes "0", while "" and "0" both become empty, which GetData later reads as
                ' False.
                If ((s = "") Or (s = "0")) Then
                    s = ""
                ElseIf (s = "False") Then
                    s = "0"
                Else
                    s = "1"
                End If
            Case Else
                s = CType(v, String)
        End Select
        Return s
    End Function

    ''' <summary>
    ''' Math.Round rounds half to even and accepts 0 to 15 digits. Rounding 3.14159 to 2 places
    ''' gives "3.14", formatted with the current culture; a non-numeric DecimalPt returns the full
    ''' value as text.
    ''' </summary>
    Public Function TrimDecimal(Dat As Double, DecimalPt As Object) As String
        If IsNum(DecimalPt) Then
            Return Math.Round(Dat, CInt(DecimalPt))
        Else
            Return Dat
        End If
    End Function

    ''' <summary>
    ''' The fixed-point format pads with zeros to the requested places, so 2.5 with 3 places gives
    ''' "2.500" where TrimDecimal gives "2.5".
    ''' </summary>
    Function TrimDecimalKeepTrailingZeroes(ByVal Dat As Double, ByVal DecimalPt As Object) As String
        If IsNum(DecimalPt) Then
            Dim dp As Integer = CType(DecimalPt, Integer)
            Dim dpFmt = "F" & dp.ToString.Trim
            Return Math.Round(Dat, CInt(DecimalPt)).ToString(dpFmt)
        Else
            Return Dat
        End If
    End Function

    ''' <summary>
    ''' Splits on delimit, matching it case-insensitively, and trims each piece. An empty input
    ''' returns Nothing, not an empty list.
    ''' </summary>
    Function ParseString(ByVal str_Renamed As String, ByVal delimit As String) As List(Of String)
        Dim ReturnVal As New List(Of String)
        Dim numCharacter, i, Len_Renamed As Short

        Len_Renamed = CShort(Len(str_Renamed))
        numCharacter = 1
        i = 0

        If Len_Renamed = 0 Then Return Nothing

        Do While True
            ' Tracing "a, b,,c," on ",": the matches at 2, 5, 6 and 8 give "a", "b", "" for the
            ' adjacent delimiters, and "c". A delimiter as the last character adds no trailing
            ' empty entry.
            i = InStr(numCharacter, str_Renamed, delimit, vbTextCompare)

            If i = 0 Then
                If numCharacter <= Len_Renamed Then
                    ReturnVal.Add(Trim(Mid(str_Renamed, numCharacter)))
                End If
                Exit Do
            Else
                If i > numCharacter Then
                    ReturnVal.Add(Trim(Mid(str_Renamed, numCharacter, i - numCharacter)))
                ElseIf i = numCharacter Then
                    ReturnVal.Add("")
                End If
            End If

            ' Scanning resumes one character past the match position.
            numCharacter = i + 1

            If i = Len_Renamed Then
                Exit Do
            End If
        Loop

        Return ReturnVal
    End Function

    ''' <summary>
    ''' Returns a "BJACTEMP" folder path with a trailing backslash. It lives under the user temp
    ''' path, or under SystemRoot when that path is empty, and falls back to C:\BJACTEMP\ last.
    ''' </summary>
    Public Function GetBjacTempPath() As String
        Dim bjacTempPath As String = System.IO.Path.GetTempPath()

        Dim bPath As Boolean = String.IsNullOrEmpty(bjacTempPath)
        If Not (bPath) Then
            If Not (System.IO.Directory.Exists(bjacTempPath)) Then
                System.IO.Directory.CreateDirectory(bjacTempPath)
            End If

            bjacTempPath = System.IO.Path.Combine(bjacTempPath, "BJACTEMP\")
        Else
            bjacTempPath = System.Environment.GetEnvironmentVariable("SystemRoot")
            bPath = String.IsNullOrEmpty(bjacTempPath)
            If (bPath) Then
                'final fall back
                bjacTempPath = "C:\BJACTEMP\"
            Else
                bjacTempPath = System.IO.Path.Combine(bjacTempPath, "BJACTEMP\")
            End If
        End If

        ' Creation failures are swallowed, so the returned path may not exist; callers that write
        ' there must handle that.
        If Not (System.IO.Directory.Exists(bjacTempPath)) Then
            Try
                System.IO.Directory.CreateDirectory(bjacTempPath)
            Catch ex As Exception
            End Try
        End If

        Return bjacTempPath
    End Function

    ''' <summary>
    ''' Accepts only values IsNumeric accepts that also contain no dot or comma other than the
    ''' locale's own decimal separator. Under a dot locale "1,000" is rejected, and under a comma
    ''' locale "1.5" is rejected.
    ''' </summary>
    Public Function IsNum(vData As Object) As Boolean
        Dim s As String

        If Not (IsNumeric(vData)) Then
            Return False
        Else
            If nDecimal = 0 Then
                s = Val("1.1")
                nDecimal = CShort(Len(s) - 2)
                sDecimal = Mid(s, 2, 1)
            End If

            ' The dot and comma checks run only when the separator is a single character.
            If nDecimal > 1 Then
                Return True
            Else
                If sDecimal <> "." Then
                    If InStr(CStr(vData), ".") <> 0 Then
                        Return False
                    End If
                End If

                If sDecimal <> "," Then
                    If InStr(CStr(vData), ",") <> 0 Then
                        Return False
                    End If
                End If

                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' VBFixedArray gives each array's upper bound, so Data holds 61 values, and the Char arrays
    ''' marshal inline at their SizeConst lengths; changing a size or order changes the record
    ''' layout.
    ''' </summary>
    Public Structure TMatRec
        <VBFixedArray(60)> Public Data() As Single
        <VBFixedString(80), MarshalAs(UnmanagedType.ByValArray, SizeConst:=80)> Public LongName() As Char
        <VBFixedString(40), MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)> Public MiddleName() As Char
        <VBFixedString(80), MarshalAs(UnmanagedType.ByValArray, SizeConst:=80)> Public ShortName() As Char
        <VBFixedString(40), MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)> Public SecondMiddleName() As Char
        <VBFixedArray(25)> Public ThermCond() As Single
        <VBFixedArray(35)> Public AllowableStress() As Single
        <VBFixedArray(25)> Public YieldStrength() As Single
        <VBFixedArray(25)> Public CoeffThermExp() As Single
        <VBFixedArray(20)> Public ModOfElast() As Single
        <VBFixedArray(30)> Public StressIntensity() As Single
        <VBFixedArray(25)> Public TensileStrength() As Single

        ''' <summary>
        ''' Initialize does nothing, so every array field stays Nothing until the caller assigns
        ''' one.
        ''' </summary>
        Public Sub Initialize()
        End Sub
    End Structure

    ''' <summary>
    ''' The fixed Char lengths and the field order set the record's layout for marshaling and VB
    ''' record I/O, so fields must not be reordered or resized.
    ''' </summary>
    Public Structure MASTERDATA2
        Public BJACNo As Integer
        <VBFixedString(80), MarshalAs(UnmanagedType.ByValArray, SizeConst:=80)> Public BJACMatName() As Char
        Public BJACMatClass As Integer
        Public BJACMatType As Integer
        Public MaterialID As Integer
        <VBFixedString(4), MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Addenda() As Char
        <VBFixedString(40), MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)> Public Composition() As Char
        <VBFixedString(32), MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)> Public ProductForm() As Char
        <VBFixedString(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public SpecNo() As Char
        <VBFixedString(16), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public Grade() As Char
        <VBFixedString(8), MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public UNSNo() As Char
        <VBFixedString(28), MarshalAs(UnmanagedType.ByValArray, SizeConst:=28)> Public Class_Renamed() As Char
        <VBFixedString(20), MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> Public Size() As Char
        <VBFixedString(4), MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public PNo() As Char
        Public GroupNo As Integer
        Public MinTensilStrength As Single
        Public MinYieldStrength As Single
        <VBFixedString(12), MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)> Public ExtPresCharNo() As Char
        Public BJACExtPresChartNo As Integer
        <VBFixedString(40), MarshalAs(UnmanagedType.ByValArray, SizeConst:=40)> Public Notes() As Char
        Public PageNo As Integer
        Public LineNo As Integer
        Public RowNo As Integer
        Public MinSize As Single
        Public MaxSize As Single
        Public SmallerSizeBJACNo As Integer
        Public LargerSizeBJACNo As Integer
        Public StressTbl As Integer
        Public StressPtr As Integer
        Public YieldPtr As Integer
        Public TensilStrengthPtr As Integer
        Public StressIntensityTbl As Integer
        Public StressIntensityPtr As Integer
        Public ThermalCondPtr As Integer
        Public ThermalExpPtr As Integer
        Public ModulusElasticityPtr As Integer
        Public FlangeGroup As Single
        Public BJACFlangeGroup As Integer
        Public Density As Single
        Public PoissonRatio As Single
        Public Price As Single
        Public MeanStress As Single
    End Structure

    ''' <summary>
    ''' Repeats the first four fields of MASTERDATA2 with the same types and name length.
    ''' </summary>
    Public Structure MASTERDATASEARCH
        Public BJACNo As Integer
        <VBFixedString(80), MarshalAs(UnmanagedType.ByValArray, SizeConst:=80)> Public BJACMatName() As Char
        Public BJACMatClass As Integer
        Public BJACMatType As Integer
    End Structure

    Public Structure ScalarData
        Public Name As String
        Public Value As String
        Public Uom As String
        Public Text As String
        Public Source As Short
        Public PureSIValue As String
    End Structure

    ''' <summary>
    ''' The first seven members take values 0 to 6, matching the codes GetCategory returns for PQ
    ''' through ME.
    ''' </summary>
    Public Enum AtvDataType
        adPQ
        adList
        adNumeric
        adString
        adBool
        adVocab
        adMessage
        ' Further names used for the same categories: numeric kinds, text kinds, and the field
        ' kinds of the engine's result files (REAL with a unit, STR and CHAR as text).
        adDouble = adNumeric
        adSingle = adNumeric
        adInteger = adNumeric
        adBoolean = adBool
        adCode = adVocab
        adHiddenValue = adMessage
        REAL = adPQ
        [CHAR] = adList
        STR = adString
    End Enum

    Public Structure ArrayHead
        Dim Name As String
        Dim Uom As String
        Dim Size As Short
    End Structure

    ''' <summary>
    ''' Holds one element's fields; the name, unit and element count are kept once in ArrayHead.
    ''' </summary>
    Public Structure ArrayData
        Dim Value As String
        Dim Text As String
        Dim Source As Short
        Dim PureSIValue As String
    End Structure

    ''' <summary>
    ''' Starts as True, so a missing file or a path that cannot be read is reported as read-only.
    ''' </summary>
    Public Function IsReadOnly(ByRef Filename As String) As Boolean
        Dim fileAttr As FileAttributes
        IsReadOnly = True
        Try
            fileAttr = IO.File.GetAttributes(Filename)
            IsReadOnly = ((fileAttr And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
        Catch
        End Try

    End Function
    ''' <summary>
    ''' Any exception from Dir gives Nothing, which compares equal to "" in VB, so callers can test
    ''' for "" to cover both no match and an error.
    ''' </summary>
    Public Function MyDir(ByRef sPathName As String, Optional ByRef Attr As FileAttribute = 0) As String
        Try
            MyDir = Dir(sPathName, Attr)
        Catch
            MyDir = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces every occurrence of fromDeli with toDeli, so "a\nb" with "\n" and vbCrLf gives two
    ''' lines. Input that is blank or only spaces returns "".
    ''' </summary>
    Public Function ConvertDesc(ByVal sDesc As String, ByVal fromDeli As String, ByVal toDeli As String) As String
        Dim i, j, k As Integer
        Dim ReturnVal As String
        Dim vStr As String
        Dim len_fromDeli As Integer
        len_fromDeli = Len(fromDeli)
        ReturnVal = ""

        If Trim(sDesc) = "" Then Return ReturnVal

        vStr = ""
        j = 1
        ' j jumps past the whole matched delimiter, so multi-character delimiters are replaced in
        ' full.
        Do While True
            k = InStr(j, sDesc, fromDeli)
            If k = 0 Then
                ReturnVal = vStr & Mid(sDesc, j)
                Exit Do
            Else
                vStr = vStr & Mid(sDesc, j, k - j) & toDeli
            End If
            j = k + len_fromDeli
        Loop
        ConvertDesc = ReturnVal
    End Function
    ''' <summary>
    ''' Reads the description stored in a saved file's text. It scans up to 300 lines after the
    ''' first record and returns "" when the file is missing, cannot be opened, or has no
    ''' description.
    ''' </summary>
    Public Function GetFileDesc(ByRef sFileName As String) As Object
        Dim iFile As Short
        Dim D1, D2, D3, D4, D5, D7 As Object
        Dim FileDesc, DBDesc, DBDescLines As Object
        Dim Temp As String
        Dim TextLine, i_Renamed As String
        Dim DBStr As Object
        Dim iPtr As Integer
        Dim j, NumDBDescLines As Integer
        Dim i As Integer = 0
        Dim sDelimit As String = ""","
        FileDesc = ""

        If MyDir(sFileName) = "" Then Return FileDesc

        Try
            iFile = FreeFile()
            FileOpen(iFile, sFileName, OpenMode.Input)
        Catch
            FileClose(iFile)
            Return FileDesc
        End Try


        Try
        ' The first line is skipped. Input then takes one comma-delimited field, so the loop's
        ' first LineInput returns what is left of that record.
        D7 = LineInput(iFile)
        Input(iFile, D5)


        For i = 1 To 300
            If EOF(iFile) Then Exit For
            Temp = LineInput(iFile)
            ' Fields are split on a quote followed by a comma, and Mid(..., 2) drops each field's
            ' leading quote before matching.
            DBStr = Split(Temp, sDelimit)

            Select Case Mid(DBStr(0), 2)


                Case "[FileDescription]"
                    ' The description is stored on one line with literal "\n" markers, which are
                    ' turned into real line breaks.
                    FileDesc = ConvertDesc(Mid(DBStr(1), 2), "\n", vbCrLf)
                    Exit For


                Case "Heading"
                    ' When the fifth field starts with 13001, its last character gives the line
                    ' count; for 3, three records are read, and only the first field of each is
                    ' kept, joined by line breaks.
                    If Left(DBStr(4), 5) = "13001" Then
                        DBDescLines = ""
                        NumDBDescLines = Right(DBStr(4), 1)
                        For j = 1 To NumDBDescLines
                            Input(iFile, D5)
                            Input(iFile, D7)
                            Input(iFile, D4)
                            If DBDescLines <> "" Then
                                DBDescLines = DBDescLines & vbCrLf & D5
                            Else
                                DBDescLines = D5
                            End If
                        Next
                        FileDesc = DBDescLines

                        Exit For

                    End If
            End Select
        Next
        Finally
            ' Closing in Finally releases the file number even when a read throws.
            FileClose(iFile)
        End Try


        GetFileDesc = FileDesc
    End Function

    Public Function IgnoreMismatchSizePerSet(mApp As ATVApp, VarName As String) As Boolean
        ' If varName is found on the list then return True else False.
        Dim varList As String() = New String() {
                                                "PipeIn_ElementDp",
                                                "PipeIn_ElementType",
                                                "PipeIn_EntryDp",
                                                "PipeOut_ElementDp",
                                                "PipeOut_ElementType",
                                                "PipeOut_EntryDp",
                                                "PipeOut_FlowPattern",
                                                "PipeOut_VoidFraction"
                                               }
        ' Both conditions are always evaluated; the name match is exact and case-sensitive, so
        ' only the PlateFin application ignores size mismatches for these variables.
        If mApp.Name = "PlateFin" And varList.Contains(VarName) Then Return True

        Return False

    End Function

    Public Function CorrectUnit(Service As ATVService, Unit As String, VariableType As String) As String
        Dim uom As String = Unit

        'changing m/c unit of measure used for display
        If GetMajorVersion(Service.FileVersion) < CDec(38) Then
            If Unit = "N/m2" AndAlso VariableType = "Elasticity" Then
                uom = "N/mm2"
            End If
        End If

        Return uom
    End Function

    Public Function GetMajorVersion(FileVersion As String) As Decimal
        Dim returnValue As Decimal = 10000
        ' This takes the first digits, a dot and digits after the first "(", past any words, so
        ' "(37.1.2)" and "(Created by ... 37.1.2.)" give 37.1. With no match the result stays 10000.
        ' A match that TryParse cannot read gives 0.
        Dim verPattern As New Regex("[(][^().]*?(\d+[.]\d+)")
        If (verPattern.IsMatch(FileVersion)) Then
            Dim versionnumber As String = verPattern.Match(FileVersion).Groups(1).Value
            ' InvariantCulture makes "37.1" parse as 37.1 under any locale, matching the dot that
            ' the pattern requires.
            Decimal.TryParse(versionnumber, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, returnValue)
        End If
        Return returnValue
    End Function

End Module
