' Stand-in for the outside library Configuration (BelneLia.EDR.Components.Configuration, program
' settings kept in the user's configuration file); written from this project's callers.

Namespace BelneLia.EDR.Components.Configuration

    ' Entry point to the program settings. GetConfigHeper (spelled as the callers spell it)
    ' returns one shared helper.
    Public Class ConfigHelper

        Private Shared ReadOnly mHelper As New ConfigHelper
        Private ReadOnly mSettingsSection As New ProgSettingsConfigSection

        Protected Sub New()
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
        End Sub

    End Class

    ' The configuration section that holds the program settings.
    Public Class ProgSettingsConfigSection

        Private ReadOnly mSettings As New ProgSettingsElement

        Public ReadOnly Property Settings() As ProgSettingsElement
            Get
                Return mSettings
            End Get
        End Property

    End Class

    ' The program settings read (and, for CustomizedDatabaseFolder, written) by this project.
    ' Flags are integers where nonzero means on.
    Public Class ProgSettingsElement

        Public Property PageFormat() As Integer
        Public Property DefaultUnits() As Integer
        Public Property AutoSave() As Integer
        Public Property SaveWhenStarts() As Integer
        Public Property ExecutionControl() As Integer
        Public Property ShowVariableAttributes() As Integer
        Public Property PrintFontName() As String = String.Empty
        Public Property VarDragDropType() As Integer
        Public Property PrintHeadings() As Integer
        Public Property NozzleSizeSpecType() As Integer
        Public Property ExpandedBrowser() As Integer
        Public Property CustomizedDatabaseFolder() As String = String.Empty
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
