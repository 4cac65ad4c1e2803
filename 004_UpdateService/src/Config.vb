''' <summary>
''' The update service's settings, read once from the appSettings of its own config file
''' (UpdateService.exe.config).
''' </summary>
Public Class Config

    ' Handle to the singleton instance
    Private Shared instance As Config
    Private _Type As Integer
    Private _Path As String

    Private Sub New()
        _Type = CInt(ConfigurationManager.AppSettings("Type"))
        _Path = ConfigurationManager.AppSettings("Path")
    End Sub

    Public Shared ReadOnly Property ConfigFile() As Config
        Get
            If instance Is Nothing Then
                instance = New Config()
            End If
            Return instance
        End Get
    End Property

    ''' <summary>
    ''' The SoftwareType of the software this service updates (1 = PodKioskShell).
    ''' </summary>
    Public ReadOnly Property Type() As Integer
        Get
            Return _Type
        End Get
    End Property

    ''' <summary>
    ''' The file of the installed software whose FileVersion the service reports.
    ''' </summary>
    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property

End Class
