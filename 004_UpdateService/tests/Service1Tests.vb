Imports System.Reflection
Imports System.ServiceModel
Imports ICSharpCode.SharpZipLib.Zip
Imports UpdateWebService = SoftwareUpdateServiceStub.SoftwareUpdateServiceStub
Imports UpdateService
Imports Xunit
Imports Status = UpdateService.Service1.UpdateStatus

' The service's C:\install\ paths are file names in the working folder under Mono (see the README);
' the update web service is the stand-in, hosted on the address of the service's App.config.
Public Class Service1Tests
    Implements IDisposable

    ''' <summary>
    ''' The subclass gives the tests access to OnStart, which is Protected on Service1.
    ''' </summary>
    Private Class KioskUpdateService
        Inherits Service1
        Public Sub Start()
            OnStart(New String() {})
        End Sub
    End Class

    ''' <summary>
    ''' A new identifier for each test. The stub files its operations and versions under the
    ''' identifier the service reads from config.ini.
    ''' </summary>
    Private ReadOnly Kiosk As String = Guid.NewGuid().ToString()
    Private Host As ServiceHost

    Public Sub New()
        ' The second line is the kiosk identifier that the service sends to the web service.
        IO.File.WriteAllLines("C:\install\config.ini", {"http://kiosk/page.aspx", Kiosk, "3", "1000"})
        ' The installed software whose FileVersion (1.0.0.0) the service reports.
        IO.File.Copy("SoftwareUpdateService.exe", "C:\install\PodKioskShell.exe", True)
        ' Removes a temp folder left by an earlier test, since
        ' AnUpdateAlreadyInPlaceVerifiesAtOnce asserts that none is made.
        If IO.Directory.Exists("C:\install\temp") Then IO.Directory.Delete("C:\install\temp", True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the host frees DefaultAddress, so the next test can open a stub on it.
        If Host IsNot Nothing Then Host.Close()
    End Sub

    Private Shared Function MakeZip(ByVal Password As String, ByVal ParamArray Names As String()) As Byte()
        Dim Buffer As New IO.MemoryStream()
        ' Ending the Using closes the zip stream, which completes the archive before ToArray.
        ' ToArray still works on the closed MemoryStream.
        Using Zip As New ZipOutputStream(Buffer)
            Zip.Password = Password
            For Each Name In Names
                Zip.PutNextEntry(New ZipEntry(Name))
                Dim Content = Text.Encoding.ASCII.GetBytes("content of " & Name)
                Zip.Write(Content, 0, Content.Length)
            Next
        End Using
        Return Buffer.ToArray()
    End Function

    Private Function StartStub(ByVal Zip As Byte(), ByVal TargetVersion As String) As UpdateWebService
        ' The token must match the one the service sends; otherwise every stub call answers
        ' Success False.
        Dim Stub As New UpdateWebService(Zip, TargetVersion, "YOUR_SECURITY_TOKEN")
        Host = UpdateWebService.Open(Stub, UpdateWebService.DefaultAddress)
        Return Stub
    End Function

    ' The timer's Elapsed handler, called as the timer calls it.
    Private Shared Sub Tick(ByVal Service As Service1)
        ' The handler is private, so it is called through reflection, with no sender and empty
        ' event arguments.
        GetType(Service1).GetMethod("timUpdateTimer_tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Service, {Nothing, EventArgs.Empty})
    End Sub

    Private Shared Function Timer(ByVal Service As Service1) As Timers.Timer
        Return CType(GetType(Service1).GetField("_timUpdateTimer", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Service), Timers.Timer)
    End Function

    ' Starts the service and stops its timer, so that the test steps the ticks itself.
    Private Function StartedService() As KioskUpdateService
        Dim Service As New KioskUpdateService()
        Service.Start()
        ' Stopping the timer keeps real ticks from racing the ones the test runs.
        Timer(Service).Stop()
        Return Service
    End Function

    <Fact>
    Public Sub ExtractZipFileExtractsFilesInFolders()
        Dim Folder = IO.Path.GetFullPath("extracted")
        Dim Service As New Service1()
        Service.ExtractZipFile(MakeZip(Nothing, "a.txt", "scripts/b.txt"), "", Folder)
        Assert.Equal("content of a.txt", IO.File.ReadAllText(IO.Path.Combine(Folder, "a.txt")))
        Assert.Equal("content of scripts/b.txt", IO.File.ReadAllText(IO.Path.Combine(Folder, "scripts", "b.txt")))

        Service.ExtractZipFile(MakeZip("secret", "locked.txt"), "secret", Folder)
        Assert.Equal("content of locked.txt", IO.File.ReadAllText(IO.Path.Combine(Folder, "locked.txt")))

        ' An entry whose path leaves the output folder is refused before anything is written, as
        ' the next assert checks.
        Dim Ex = Assert.Throws(Of Exception)(Sub() Service.ExtractZipFile(MakeZip(Nothing, "../outside.txt"), "", Folder))
        Assert.Equal("Archive entry resolves outside the output folder: ../outside.txt", Ex.Message)
        Assert.False(IO.File.Exists("outside.txt"))
    End Sub

    <Fact>
    Public Sub OnStartFailsWithoutTheKioskConfig()
        IO.File.Delete("C:\install\config.ini")
        ' Without config.ini, OnStart fails with a general message that points to the service log.
        Dim Ex = Assert.Throws(Of Exception)(Sub() Call New KioskUpdateService().Start())
        Assert.Equal("Check update service log.", Ex.Message)
    End Sub

    <Fact>
    Public Sub TheTimerRunsTheWholeUpdateCycle()
        Dim Stub = StartStub(MakeZip(Nothing, "PreUpdateScript.bat", "PostUpdateScript.bat"), "2.0.0.0")
        Dim Service As New KioskUpdateService()
        Service.Start()
        ' The first tick comes from the timer that OnStart started, for the kiosk id of config.ini.
        Dim Waited = Stopwatch.StartNew()
        ' Waits up to 45 seconds for the started timer's own tick to download the update.
        Do Until Stub.Operations.ContainsKey(Kiosk) AndAlso Stub.Operations(Kiosk) = Status.UpdateDownloaded
            Assert.True(Waited.Elapsed.TotalSeconds < 45, "no tick downloaded the update")
            Threading.Thread.Sleep(200)
        Loop
        Timer(Service).Stop()
        ' The download is extracted into C:\install\temp.
        Assert.True(IO.File.Exists(IO.Path.Combine("C:\install\temp", "PreUpdateScript.bat")))

        ' Mono starts C:\install\temp/X.bat as /install/temp/X.bat, in the working folder that it
        ' names C:/install/temp: there each script leaves a file, by a path relative to where it runs.
        If IO.Directory.Exists("C:") Then IO.Directory.Delete("C:", True)
        IO.Directory.CreateDirectory("C:/install/temp")
        IO.Directory.CreateDirectory("/install/temp")
        For Each Script In {"PreUpdateScript", "PostUpdateScript"}
            ' Each .bat is a shell script that touches a marker file in its working directory.
            IO.File.WriteAllText("/install/temp/" & Script & ".bat", "#!/bin/sh" & vbLf & "touch " & Script & ".ran" & vbLf)
            Process.Start("chmod", "+x /install/temp/" & Script & ".bat").WaitForExit()
        Next
        ' Each tick advances one step: the pre-update script, then the post-update script, then
        ' verification.
        Tick(Service)
        Assert.Equal(Status.PreUpdateScript, CType(Stub.Operations(Kiosk), Status))
        WaitForFile("C:/install/temp/PreUpdateScript.ran")
        Tick(Service)
        Assert.Equal(Status.PostUpdateScript, CType(Stub.Operations(Kiosk), Status))
        WaitForFile("C:/install/temp/PostUpdateScript.ran")
        Tick(Service)
        Assert.Equal(Status.Idle, CType(Stub.Operations(Kiosk), Status))
        Assert.Equal("1.0.0.0", Stub.Versions(Kiosk))
        Assert.Equal(30000.0, Timer(Service).Interval)
        Tick(Service)
        ' After verification, the interval is 30000 ms. One further tick sets it to 300000 ms.
        Assert.Equal(300000.0, Timer(Service).Interval)
    End Sub

    Private Shared Sub WaitForFile(ByVal Name As String)
        Dim Waited = Stopwatch.StartNew()
        Do Until IO.File.Exists(Name)
            Assert.True(Waited.Elapsed.TotalSeconds < 10, Name & " was not made")
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    <Fact>
    Public Sub AnUpdateAlreadyInPlaceVerifiesAtOnce()
        ' The target equals the installed version, so the stub answers with an empty file and the
        ' service verifies without extracting anything.
        Dim Stub = StartStub(MakeZip(Nothing, "PreUpdateScript.bat"), "1.0.0.0")
        Tick(StartedService())
        Assert.Equal(Status.Idle, CType(Stub.Operations(Kiosk), Status))
        Assert.Equal("1.0.0.0", Stub.Versions(Kiosk))
        Assert.False(IO.Directory.Exists("C:\install\temp"))
    End Sub

    <Fact>
    Public Sub ThreeFailedAttemptsReportUpdateFailed()
        Dim Stub = StartStub(MakeZip(Nothing, "readme.txt"), "2.0.0.0")
        Dim Service = StartedService()
        Tick(Service)
        Assert.Equal(Status.UpdateDownloaded, CType(Stub.Operations(Kiosk), Status))
        ' The update holds no PreUpdateScript.bat: each tick fails.
        Tick(Service)
        Tick(Service)
        Assert.Equal(Status.UpdateDownloaded, CType(Stub.Operations(Kiosk), Status))
        Tick(Service)
        Assert.Equal(Status.UpdateFailed, CType(Stub.Operations(Kiosk), Status))
    End Sub
End Class
