Imports System.Configuration

Namespace CustomizedApplication

    ''' <summary>
    ''' Reads the edition and the title of this build from the program's settings (appSettings
    ''' "SoftwareVersion" and "SoftwareTitle").
    ''' </summary>
    Public Class TitleCustomizationManager

        ''' <summary>
        ''' The edition: "lslink", "taxright", or another value for the ACA edition. Nothing when the
        ''' setting is missing.
        ''' </summary>
        Public Function GetSoftwareVersion() As String
            Return ConfigurationManager.AppSettings("SoftwareVersion")
        End Function

        ''' <summary>
        ''' The program's title. Nothing when the setting is missing.
        ''' </summary>
        Public Function GetTitle() As String
            Return ConfigurationManager.AppSettings("SoftwareTitle")
        End Function

    End Class

End Namespace
