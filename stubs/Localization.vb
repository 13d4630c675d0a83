' Stand-in for the outside library Localization (BelneLia.EDR.Resources, the program's message
' texts); written from this project's callers. The texts are this stand-in's own wording; the
' numbered placeholders match the String.Format calls of the callers.

Namespace BelneLia.EDR.Resources

    Public Class Localization

        ' Texts used by this data server.
        Public Class ATVDataServer

            ' {0} = application name.
            Public Shared Property AppNotSupported() As String = "The application {0} is not supported."

            ' {0} = database file path.
            Public Shared Property ChangeDatabaseLocation() As String = "The database {0} could not be opened. Do you want to choose another location for the database files?"

            ' {0} = name of the other program.
            Public Shared Property ConnectionTimeOut() As String = "The connection to the database timed out. Close {0} and any other program using the database, then try again."

            ' Upper-case part of the host program's process name; only such a process tests the
            ' database connection and shows the database dialogs.
            Public Shared Property ExeNameUpperInvariant() As String = "EDR"

            ' {0} = unit, {1} = variable type, {2} = variable name.
            Public Shared Property UOMMissing() As String = "The unit {0} of type {1} for variable {2} was not found; the default unit is used."

        End Class

        ' Texts of the program settings.
        Public Class ProgramSettings

            Public Shared Property msg_Caption() As String = "Program Settings"

        End Class

        ' Texts of the host shell.
        Public Class ShellApp

            Public Shared Property HtmlHelpNotSetUp() As String = "The online help is not set up."

            ' {0} = licence error description.
            Public Shared Property msg_FailedLicense() As String = "A licence could not be obtained: {0}"

        End Class

    End Class

End Namespace
