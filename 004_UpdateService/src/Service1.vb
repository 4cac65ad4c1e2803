Imports UpdateService.SoftwareUpdateService
Imports log4net
Imports System.ServiceProcess
Imports System.Timers
Imports System.Runtime.InteropServices
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.IO
Imports System.IO.Compression


''' <summary>
''' Polls the update web service on a timer and performs at most one update step per tick. The step
''' is chosen from the operation the server reports: unpack the downloaded archive, run the
''' pre-update script, run the post-update script, or verify the installed version. Each step it
''' performs is reported back through OperationComplete, so the server's state, not local state,
''' decides what the next tick does.
''' </summary>
Public Class Service1

    ''' <summary>
    ''' Values are cast from Configuration.Type. Only PodKioskShell (1) has branches below, so any
    ''' other number skips the type-specific work without error.
    ''' </summary>
    Public Enum SoftwareType
        PodKioskShell = 1
    End Enum

    ''' <summary>
    ''' These numbers travel to and from the web service as plain integers. The server's current
    ''' operation names the last step completed, and a tick performs the step after it. For example,
    ''' an Operation of 2 (UpdateDownloaded) makes the tick run the pre-update script and report 3.
    ''' </summary>
    Public Enum UpdateStatus
        Idle = 0
        UpdateResquested = 1
        UpdateDownloaded = 2
        PreUpdateScript = 3
        PostUpdateScript = 4
        UpdateFailed = 5
    End Enum

    ''' <summary>
    ''' Members take the implicit values 0 to 7 and are used as line indexes into config.ini, so
    ''' KioskGuid (1) reads the second line.
    ''' </summary>
    Public Enum KioskIniConfigFormat
        Url
        KioskGuid
        RebootTime
        Version
        FocusOverride
        FocusStart
        FocusMax
        FocusStep
    End Enum

    ''' <summary>
    ''' Assigned in OnStart before the timer starts, so every tick finds it set.
    ''' </summary>
    Public _log As ILog

    ''' <summary>
    ''' Passed as the first argument of every web service call.
    ''' </summary>
    Private Const SecurityToken As String = "YOUR_SECURITY_TOKEN"

    ''' <summary>
    ''' Archives are unpacked here and both update scripts are run from this folder; its files are
    ''' deleted before each unpack.
    ''' </summary>
    Private Const KioskTempPath As String = "C:\install\temp"

    ''' <summary>
    ''' Timer intervals in milliseconds: 30,000 and 300,000.
    ''' </summary>
    Private Const ThirtySeconds As Integer = (1000 * 30)
    Private Const FiveMinutes As Integer = (1000 * 60 * 5)
    ''' <summary>
    ''' WithEvents lets the Handles clause on timUpdateTimer_tick bind to Elapsed. The timer is
    ''' created with a 30 second interval but only started at the end of OnStart, and ticks then
    ''' switch Interval between 30 seconds and five minutes.
    ''' </summary>
    Private WithEvents timUpdateTimer As Timer = New Timer(ThirtySeconds)


    ''' <summary>
    ''' Loaded in OnStart. Path names the file whose version is reported, and Type is sent as the
    ''' software type in every call.
    ''' </summary>
    Private Configuration As Config
    ''' <summary>
    ''' Four-part dotted version set by SetFileVersion, sent to CheckForUpdate and VerifyUpdate.
    ''' </summary>
    Private FileVersion As String
    ''' <summary>
    ''' Taken from the second line of config.ini; identifies this machine in every web service call.
    ''' </summary>
    Private Identifier As String
    ''' <summary>
    ''' Set from the server's reply at the start of a tick and read only within that tick.
    ''' </summary>
    Private LastCompletedOperation As UpdateStatus

    ''' <summary>
    ''' Set while a tick does its work; a tick that fires while another is still running only logs
    ''' and returns.
    ''' </summary>
    Private ProcessingTask As Boolean = False

    ''' <summary>
    ''' Counts consecutive failures. Any successful OperationComplete resets it to 0, and at 3 or
    ''' more the tick's Finally block reports UpdateFailed.
    ''' </summary>
    Private FailedAttempts As Integer = 0

    ''' <summary>
    ''' Unpacks an in-memory zip archive into outFolder, recreating subfolders from entry names, and
    ''' throws on the first entry whose full path falls outside outFolder. An empty password means
    ''' entries are read without one, and an empty outFolder means the current directory. Files
    ''' written before a throw stay on disk.
    ''' </summary>
    Public Sub ExtractZipFile(ByVal archiveFileIn As [Byte](), ByVal password As String, ByVal outFolder As String)
        Dim zf As ZipFile = Nothing
        Try
            ' Wrapping the downloaded bytes avoids writing the archive itself to disk.
            Dim fs As New MemoryStream(archiveFileIn)
            zf = New ZipFile(fs)
            If Not [String].IsNullOrEmpty(password) Then
                zf.[Password] = password
                ' AES encrypted entries are handled automatically
            End If
            ' Normalised to end in exactly one separator, so "C:\install\temp" becomes
            ' "C:\install\temp\". The prefix test below then cannot accept a sibling path such as
            ' "C:\install\temp2\x".
            Dim baseFolder As String = Path.GetFullPath(If([String].IsNullOrEmpty(outFolder), ".", outFolder))
            baseFolder = baseFolder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            For Each zipEntry As ZipEntry In zf
                ' Directory entries are skipped; folders are created from the file paths instead.
                If Not zipEntry.IsFile Then
                    Continue For
                    ' Ignore directories
                End If
                Dim entryFileName As [String] = zipEntry.Name
                ' The unpacked length is available in the zipEntry.Size property.
                Dim buffer As [Byte]() = New [Byte](4095) {}
                ' 4K is optimum
                Dim zipStream As Stream = zf.GetInputStream(zipEntry)

                ' Manipulate the output filename here as desired.
                Dim fullZipToPath As [String] = Path.GetFullPath(Path.Combine(outFolder, entryFileName))
                ' With outFolder "C:\install\temp", an entry named "..\run.bat" resolves to
                ' "C:\install\run.bat". That path lacks the prefix, so extraction stops here.
                If Not fullZipToPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception("Archive entry resolves outside the output folder: " & entryFileName)
                End If
                Dim directoryName As String = Path.GetDirectoryName(fullZipToPath)
                ' Creates any missing parent folders; existing ones are left as they are.
                If directoryName.Length > 0 Then Directory.CreateDirectory(directoryName)

                ' Unzip file in buffered chunks. This is just as fast as unpacking
                ' to a buffer the full size of the file, but does not waste memory.
                ' The "Using" will close the stream even if an exception occurs.
                Using streamWriter As FileStream = File.Create(fullZipToPath)
                    ' Streams the entry through the 4 KB buffer; File.Create above truncates any
                    ' existing file of the same name.
                    StreamUtils.Copy(zipStream, streamWriter, buffer)
                End Using
            Next
        Catch ex As Exception
            ' Rethrows to the tick handler, which logs it and counts a failed attempt.
            Throw ex
        Finally
            If zf IsNot Nothing Then
                ' Making the ZipFile own the MemoryStream means Close releases both, on success
                ' and on failure.
                zf.IsStreamOwner = True
                ' Makes close also shut the underlying stream
                zf.Close()
                ' Ensure we release resources
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only builds components; logging, configuration and the timer wait for OnStart.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads the version resource of the file at Configuration.Path into FileVersion. It throws if
    ''' the file is missing, so OnStart fails or the tick counts a failure.
    ''' </summary>
    Private Sub SetFileVersion()
        Dim file As New FileInfo(Configuration.Path)

        If file.Exists Then
            Dim InfoFile As FileVersionInfo = FileVersionInfo.GetVersionInfo(file.FullName)
            Me.FileVersion = InfoFile.FileMajorPart & "." & InfoFile.FileMinorPart & "." & InfoFile.FileBuildPart & "." & InfoFile.FilePrivatePart
        Else
            Throw New Exception("Configuration error. Could not find file at " & file.FullName)
        End If

    End Sub

    ''' <summary>
    ''' Performs an update status call
    ''' </summary>
    ''' <param name="UpdateService">SoftwareUpdateService.SoftwareUpdateServiceClient</param>
    ''' <returns>wsUpdateOperationCompleteReponse</returns>
    Private Function SendStatusUpdate(ByRef UpdateService As SoftwareUpdateService.SoftwareUpdateServiceClient, ByVal SecurityToken As String, ByVal Type As Integer, ByVal Identifier As String, ByVal UpdateStatus As Integer) As wsUpdateOperationCompleteReponse
        ' A reply with Success False raises FailedAttempts, while a true one clears it. Exceptions
        ' from the call pass to the caller unchanged.
        Dim Status As wsUpdateOperationCompleteReponse = UpdateService.OperationComplete(SecurityToken, Type, Identifier, UpdateStatus)

        If Status.Success Then
            Me.FailedAttempts = 0
        Else
            Me.FailedAttempts += 1
        End If

        Return Status
    End Function

    ''' <summary>
    ''' On service start, start the update timer which will send a full stack of
    ''' events to start this process
    ''' </summary>
    ''' <param name="args">String[]</param>
    Protected Overrides Sub OnStart(ByVal args As String())
        ' log4net is configured from the application config before the logger is fetched.
        log4net.Config.XmlConfigurator.Configure()
        _log = LogManager.GetLogger(Me.GetType())

        Configuration = Config.ConfigFile

        Try
            ' A number outside the enum still converts; it just matches no Case, so Identifier is
            ' never set.
            Dim ConfiguredType As SoftwareType = CType(Configuration.Type, SoftwareType)

            Select Case ConfiguredType
                Case SoftwareType.PodKioskShell
                    Dim PodKioskShellConfigFileInfo As New FileInfo("C:\install\config.ini")
                    If PodKioskShellConfigFileInfo.Exists Then
                        Dim FileContents As String() = File.ReadAllLines(PodKioskShellConfigFileInfo.FullName)

                        ' A file with fewer than two lines throws here, and the Catch turns that
                        ' into a failed start.
                        Identifier = FileContents(KioskIniConfigFormat.KioskGuid)
                        _log.Info("Kiosk GUID: " & Identifier)
                    Else
                        Throw New Exception("Type is pod kiosk shell but C:\install\config.ini does not exist.")
                    End If

            End Select

            ' Runs before the timer starts so the first tick already has a version to send.
            SetFileVersion()
            Me.timUpdateTimer.Start()
            _log.Info("Update Timer Tick: " & Me.timUpdateTimer.Interval & " Processing Task: " & ProcessingTask)
        Catch ex As Exception
            _log.[Error](ex.Message & vbCrLf & ex.StackTrace)
            ' Throwing from OnStart makes the service fail to start; the details are only in the
            ' log.
            Throw New Exception("Check update service log.")
        End Try

    End Sub

    ''' <summary>
    ''' Timer Tick Event Handler
    ''' </summary>
    Private Sub timUpdateTimer_tick(ByVal sender As Object, ByVal e As EventArgs) Handles timUpdateTimer.Elapsed
        ' Each tick asks the server for the current operation, performs the next step, and may
        ' change the interval for the following tick. The interval is 30 seconds while an update
        ' is in progress or a message is pending, and five minutes when idle.
        Dim UpdateService As SoftwareUpdateService.SoftwareUpdateServiceClient
        _log.Info("Update Timer Tick: " & Me.timUpdateTimer.Interval & " Processing Task: " & ProcessingTask)

        If Not ProcessingTask Then

            ProcessingTask = True
            Dim Status As wsUpdateOperationCompleteReponse
            Try
                ' Creates a new client on every tick, configured by the named endpoint in the
                ' application config.
                UpdateService = New SoftwareUpdateServiceClient("WSHttpBinding_ISoftwareUpdateService")
                Dim GetUpdateStatus As wsUpdateResponse
                Dim CurrentOperation As wsUpdateGetOperationResponse
                Dim TempDirectory As String = ""
                CurrentOperation = UpdateService.GetCurrentOperation(SecurityToken, Configuration.Type, Identifier)
                ' Idle and UpdateFailed mean there is no work; any other successful reply keeps
                ' polling every 30 seconds.
                If CurrentOperation.Success AndAlso CurrentOperation.Operation <> UpdateStatus.Idle AndAlso CurrentOperation.Operation <> UpdateStatus.UpdateFailed Then
                    Me.timUpdateTimer.Interval = ThirtySeconds
                    LastCompletedOperation = CType(CurrentOperation.Operation, UpdateStatus)

                    Select Case LastCompletedOperation
                            ''        Updated Needs to be downloaded
                        Case UpdateStatus.UpdateResquested
                            ' Sends the current version; a non-empty File is the update archive.
                            GetUpdateStatus = UpdateService.CheckForUpdate(SecurityToken, Configuration.Type, Identifier, Me.FileVersion)
                            If GetUpdateStatus.Success Then
                                ' An empty File means the target version is already installed, so
                                ' the version is re-read and verified. The failed attempt counted
                                ' here makes three such ticks in a row report UpdateFailed. A File
                                ' of Nothing throws and is counted by the Catch.
                                If GetUpdateStatus.File.Length > 0 Then
                                    Select Case CType(Me.Configuration.Type, SoftwareType)
                                        Case SoftwareType.PodKioskShell
                                            TempDirectory = KioskTempPath
                                            Dim dir As New DirectoryInfo(TempDirectory)
                                            If Not dir.Exists Then Directory.CreateDirectory(TempDirectory)
                                            ' Delete files in the temp folder.
                                            For Each file As FileInfo In dir.GetFiles("*", SearchOption.AllDirectories)
                                                ' Delete failures are ignored so one locked file
                                                ' does not block the update; subfolders themselves
                                                ' remain.
                                                Try
                                                    file.Delete()
                                                Catch ex As Exception
                                                End Try
                                            Next
                                            ' If extraction throws, UpdateDownloaded is not sent
                                            ' and the server still reports UpdateResquested, so
                                            ' the next tick downloads again.
                                            Me.ExtractZipFile(GetUpdateStatus.File, "", KioskTempPath)
                                            Status = Me.SendStatusUpdate(UpdateService, SecurityToken, Configuration.Type, Identifier, UpdateStatus.UpdateDownloaded)
                                    End Select
                                Else
                                    _log.Info("The software update's targeted version is already in place.")
                                    Me.SetFileVersion()
                                    UpdateService.VerifyUpdate(SecurityToken, Configuration.Type, Identifier, FileVersion)
                                    Me.FailedAttempts += 1
                                End If
                            Else
                                Throw New Exception("Check for update web service call returned an error: " & GetUpdateStatus.Message)
                            End If

                            ''  Updated, needs to run the update script.
                        Case UpdateStatus.UpdateDownloaded
                            ' Reports PreUpdateScript before starting the script, and starts it
                            ' only when the server accepted the report. The tick does not wait for
                            ' the script to exit.
                            Select Case CType(Me.Configuration.Type, SoftwareType)
                                Case SoftwareType.PodKioskShell
                                    Dim ScriptFile As FileInfo
                                    TempDirectory = KioskTempPath

                                    ScriptFile = New FileInfo(Path.Combine(TempDirectory, "PreUpdateScript.bat"))
                                    If ScriptFile.Exists Then
                                        Dim PreUpdateStartInfo As New ProcessStartInfo()
                                        PreUpdateStartInfo.WorkingDirectory = TempDirectory
                                        PreUpdateStartInfo.FileName = Path.Combine(TempDirectory, "PreUpdateScript.bat")
                                        PreUpdateStartInfo.CreateNoWindow = True
                                        Status = Me.SendStatusUpdate(UpdateService, SecurityToken, Configuration.Type, Identifier, UpdateStatus.PreUpdateScript)
                                        If Status.Success Then
                                            Process.Start(PreUpdateStartInfo)
                                        End If
                                    Else
                                        ' A missing script counts as a failed attempt, so three
                                        ' ticks without it lead to UpdateFailed.
                                        Throw New Exception("Could not find " & ScriptFile.FullName)
                                    End If
                            End Select

                            ''  Update script has been run, now we need to copy over the software update.
                        Case UpdateStatus.PreUpdateScript
                            ' After the pre-update step, the post-update script is run the same
                            ' way, reporting PostUpdateScript first.
                            Select Case CType(Me.Configuration.Type, SoftwareType)
                                Case SoftwareType.PodKioskShell
                                    Dim ScriptFile As FileInfo
                                    TempDirectory = KioskTempPath

                                    ScriptFile = New FileInfo(Path.Combine(TempDirectory, "PostUpdateScript.bat"))
                                    If ScriptFile.Exists Then

                                        Dim PostUpdateStartInfo As New ProcessStartInfo()
                                        PostUpdateStartInfo.WorkingDirectory = TempDirectory
                                        PostUpdateStartInfo.FileName = Path.Combine(TempDirectory, "PostUpdateScript.bat")
                                        PostUpdateStartInfo.CreateNoWindow = True
                                        Status = Me.SendStatusUpdate(UpdateService, SecurityToken, Configuration.Type, Identifier, UpdateStatus.PostUpdateScript)
                                        If Status.Success Then
                                            Process.Start(PostUpdateStartInfo)
                                        End If
                                    Else
                                        Throw New Exception("Could not find " & ScriptFile.FullName)
                                    End If
                            End Select

                        Case UpdateStatus.PostUpdateScript
                            ' Blocks this tick for 30 seconds, with ProcessingTask still set so
                            ' other ticks skip. It then reads the new version and verifies it, and
                            ' the server decides what follows.
                            System.Threading.Thread.Sleep(ThirtySeconds)
                            Me.SetFileVersion()
                            UpdateService.VerifyUpdate(SecurityToken, Configuration.Type, Identifier, FileVersion)
                    End Select
                Else
                    ' A failed call throws and is counted. A success with a message keeps the 30
                    ' second interval, and a success without one drops to five minutes.
                    If Not CurrentOperation.Success Then
                        Throw New Exception("Get current operation web service call returned an error: " & CurrentOperation.Message)
                    ElseIf CurrentOperation.Success AndAlso CurrentOperation.Message <> String.Empty Then
                        Me.timUpdateTimer.Interval = ThirtySeconds
                        _log.Info(CurrentOperation.Message)
                    Else
                        Me.timUpdateTimer.Interval = FiveMinutes
                    End If
                End If

            Catch ex As Exception
                ' Every exception in the tick counts, including web service faults and script or
                ' extraction errors.
                Me.FailedAttempts += 1
                _log.[Error](ex.Message & vbCrLf & ex.StackTrace)
            Finally
                Try
                    ' Time to set the status to update failed.
                    If Me.FailedAttempts >= 3 Then
                        Status = UpdateService.OperationComplete(SecurityToken, Configuration.Type, Identifier, UpdateStatus.UpdateFailed)
                        If Status.Success Then
                            Me.FailedAttempts = 0
                        End If
                    End If
                Catch ex As Exception
                End Try
                ' Cleared in Finally so an exception cannot leave every later tick skipping its
                ' work.
                Me.ProcessingTask = False
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Windows Service Stop Point
    ''' </summary>
    Protected Overrides Sub OnStop()
    End Sub

End Class
