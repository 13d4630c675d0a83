' Stand-in for the outside library Configuration (BelneLia.EDR.Components.Configuration, program
' settings kept in the user's configuration file); written from this project's callers.

Namespace BelneLia.EDR.Components.Configuration

    ' Entry point to the program settings. GetConfigHeper (spelled as the callers spell it)
    ' returns one shared helper, which reads the user's settings file if there is one.
    Public Class ConfigHelper

        ' The user's settings file; its folder is also the default folder of the user's databases.
        Public Shared ReadOnly SettingsFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ATVDataServer")
        Private Shared ReadOnly SettingsFile As String = IO.Path.Combine(SettingsFolder, "ProgSettings.config")
        Private Shared ReadOnly mHelper As New ConfigHelper
        Private ReadOnly mSettingsSection As New ProgSettingsConfigSection

        Protected Sub New()
            If IO.File.Exists(SettingsFile) Then
                Using reader As IO.Stream = IO.File.OpenRead(SettingsFile)
                    mSettingsSection.Settings = CType(New Xml.Serialization.XmlSerializer(GetType(ProgSettingsElement)).Deserialize(reader), ProgSettingsElement)
                End Using
            End If
        End Sub

        Public Shared Function GetConfigHeper() As ConfigHelper
            Return mHelper
        End Function

        Public ReadOnly Property SettingsSection() As ProgSettingsConfigSection
            Get
                Return mSettingsSection
            End Get
        End Property

        ' Writes the settings back to the configuration file.
        Public Sub Save()
            IO.Directory.CreateDirectory(SettingsFolder)
            Using writer As IO.Stream = IO.File.Create(SettingsFile)
                Call New Xml.Serialization.XmlSerializer(GetType(ProgSettingsElement)).Serialize(writer, mSettingsSection.Settings)
            End Using
        End Sub

    End Class

    ' The configuration section that holds the program settings.
    Public Class ProgSettingsConfigSection

        Public Property Settings() As New ProgSettingsElement

    End Class

    ' The program settings read (and, for CustomizedDatabaseFolder, written) by this project.
    ' Flags are integers where nonzero means on.
    Public Class ProgSettingsElement

        Public Property PageFormat() As Integer = 1
        Public Property DefaultUnits() As Integer = 1
        Public Property AutoSave() As Integer
        Public Property SaveWhenStarts() As Integer
        Public Property ExecutionControl() As Integer
        Public Property ShowVariableAttributes() As Integer
        Public Property PrintFontName() As String = "Arial"
        Public Property VarDragDropType() As Integer
        Public Property PrintHeadings() As Integer = 1
        Public Property NozzleSizeSpecType() As Integer
        Public Property ExpandedBrowser() As Integer
        Public Property CustomizedDatabaseFolder() As String = ConfigHelper.SettingsFolder
        Public Property ShowTrailingZeros() As Integer
        Public Property CloseStatusForm() As Integer
        Public Property UseRTF() As Integer

        ' Name of the form shown after a run, per program; empty means the program's default.
        Public Property ApleResultFormAfterRun() As String = String.Empty
        Public Property FireResultFormAfterRun() As String = String.Empty
        Public Property PlateFinResultFormAfterRun() As String = String.Empty
        Public Property TeamsResultFormAfterRun() As String = String.Empty
        Public Property TascResultFormAfterRun() As String = String.Empty
        Public Property AcolResultFormAfterRun() As String = String.Empty
        Public Property CoilWoundResultFormAfterRun() As String = String.Empty

    End Class

End Namespace
