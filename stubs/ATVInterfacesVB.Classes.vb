' Stand-in for the classes of the outside library ATVInterfacesVB (shared helpers and event
' arguments of the ATV contract library); written from this project's callers. The interfaces
' and enumerations of that library are in ATVInterfacesVB.vb.

Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports Microsoft.Win32

Namespace ATVInterfacesVB

    ' Registry access for the program settings. Subkeys passed to ReadValue, WriteValue and
    ' SetBjacString are relative to the program's own key under the current user (Mono keeps a
    ' registry of its own).
    Public Class CRegAid

        Private Const ProgramKey As String = "Software\ATVDataServer\"

        Private Shared Function KeyPath(ByVal subKey As String) As String
            Return ProgramKey & If(subKey, "").Trim("\"c)
        End Function

        ' Reads a setting; defaultValue when it is missing.
        Public Function ReadValue(ByVal subKey As String, ByVal valueName As String, ByVal defaultValue As String) As String
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath(subKey))
                If key Is Nothing Then Return defaultValue
                Return CStr(key.GetValue(valueName, defaultValue))
            End Using
        End Function

        ' Writes a setting.
        Public Sub WriteValue(ByVal subKey As String, ByVal valueName As String, ByVal value As String)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyPath(subKey))
                key.SetValue(valueName, If(value, ""))
            End Using
        End Sub

        ' Writes a setting in a section of the program's key.
        Public Sub SetBjacString(ByVal section As String, ByVal valueName As String, ByVal value As String)
            WriteValue(section, valueName, value)
        End Sub

        ' Reads a value from any hive; Nothing when it is missing. An empty value name reads the
        ' key's default value.
        Public Function GetRegistryValue(ByVal hive As RegistryHive, ByVal keyPath As String, ByVal valueName As String) As Object
            Using root As RegistryKey = RegistryKey.OpenBaseKey(hive, RegistryView.Default)
                Using key As RegistryKey = root.OpenSubKey(keyPath)
                    If key Is Nothing Then Return Nothing
                    Return key.GetValue(If(valueName = "", Nothing, valueName))
                End Using
            End Using
        End Function

    End Class

    ' Number conversions that do not depend on the user's regional settings: numbers in files
    ' and databases are written with "." as the decimal separator.
    Public Class CIntlSafeConversion

        ' Prepares the conversions; called once when the service starts.
        Public Shared Sub CIntlSetup()
        End Sub

        ' Converts a value to Double. Strings are read with the invariant culture first and the
        ' current culture second; empty or unreadable text gives 0.
        Public Shared Function CIntlSafeDbl(ByVal value As Object) As Double
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            If TypeOf value Is String Then
                Dim text As String = CStr(value).Trim()
                Dim result As Double
                If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then Return result
                If Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, result) Then Return result
                Return 0
            End If
            Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
        End Function

        ' Rewrites a number written with the invariant culture in the current culture; text that
        ' is not a number is returned unchanged.
        Public Shared Function CConvertStringCulture(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim result As Double
            If Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then
                Return result.ToString(CultureInfo.CurrentCulture)
            End If
            Return value
        End Function

    End Class

    ' A list of XML elements returned by the DBS2 exchanger's element searches.
    Public Class DBS2NodeList

        Private ReadOnly mNodes As New List(Of XmlElement)

        Public Sub New()
        End Sub

        Public Sub New(ByVal nodes As IEnumerable(Of XmlElement))
            mNodes.AddRange(nodes)
        End Sub

        Public ReadOnly Property Length() As Integer
            Get
                Return mNodes.Count
            End Get
        End Property

        Public ReadOnly Property NodeList() As List(Of XmlElement)
            Get
                Return mNodes
            End Get
        End Property

    End Class

    ' Arguments of IATVService.Init, raised when a run starts.
    Public Class InitEventArgs
        Inherits EventArgs

        Public Property AppName() As String = String.Empty
        Public Property Service() As ATVInterfacesVB.IATVService

    End Class

    ' Arguments of IATVService.SendMsg: a status message.
    Public Class SendMsgEventArgs
        Inherits EventArgs

        Private ReadOnly mMessage As String

        Public Sub New(ByVal message As String)
            mMessage = message
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return mMessage
            End Get
        End Property

    End Class

    ' Arguments of IATVService.SendApp: the application being run.
    Public Class SendAppEventArgs
        Inherits EventArgs

        Private ReadOnly mApp As ATVInterfacesVB.IATVApp

        Public Sub New(ByVal app As ATVInterfacesVB.IATVApp)
            mApp = app
        End Sub

        Public ReadOnly Property App() As ATVInterfacesVB.IATVApp
            Get
                Return mApp
            End Get
        End Property

    End Class

    ' Arguments of IATVService.RunAppCompleted: whether the status form should close.
    Public Class RunAppCompletedEventArgs
        Inherits EventArgs

        Private ReadOnly mCloseStatusForm As Boolean

        Public Sub New(ByVal closeStatusForm As Boolean)
            mCloseStatusForm = closeStatusForm
        End Sub

        Public ReadOnly Property CloseStatusForm() As Boolean
            Get
                Return mCloseStatusForm
            End Get
        End Property

    End Class

    ' Compresses long text values (RTF data) for storage in case files: UTF-8, GZip, Base64.
    Public Class StringCompressor

        Public Shared Function Compress(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then Return String.Empty
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            Using output As New MemoryStream()
                Using zip As New GZipStream(output, CompressionMode.Compress)
                    zip.Write(bytes, 0, bytes.Length)
                End Using
                Return Convert.ToBase64String(output.ToArray())
            End Using
        End Function

        Public Shared Function Decompress(ByVal compressedText As String) As String
            If String.IsNullOrEmpty(compressedText) Then Return String.Empty
            Dim bytes As Byte() = Convert.FromBase64String(compressedText)
            Using input As New MemoryStream(bytes)
                Using zip As New GZipStream(input, CompressionMode.Decompress)
                    Using reader As New StreamReader(zip, Encoding.UTF8)
                        Return reader.ReadToEnd()
                    End Using
                End Using
            End Using
        End Function

    End Class

    ' A data group of the DBS2 exchanger (for example a tube layout).
    Public Class _IDataGroup

        ' Clears the group's data; all = True clears the sub-groups too.
        Public Overridable Sub Reset(ByVal all As Boolean)
        End Sub

    End Class

    ' Licence key check for calling programs.
    Public Class aproplic

        ' True when key is a valid licence key.
        Public Shared Function ValidateKey(ByVal key As String) As Boolean
            Return False
        End Function

    End Class

End Namespace
