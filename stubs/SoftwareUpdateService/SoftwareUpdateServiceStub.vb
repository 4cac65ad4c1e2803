' Stand-in for the software update web service that UpdateService pulls its updates from: a
' small working replacement hosting ISoftwareUpdateService (Reference.vb of 004) on 127.0.0.1.
' Usage: SoftwareUpdateService.exe ZIPFILE TARGETVERSION TOKEN [ADDRESS]
Imports System.ServiceModel
Imports UpdateService.SoftwareUpdateService
Imports Status = UpdateService.Service1.UpdateStatus

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class SoftwareUpdateServiceStub
    Implements ISoftwareUpdateService

    Public Const DefaultAddress As String = "http://127.0.0.1:8733/SoftwareUpdateService"

    ' Each kiosk's current operation (Service1.UpdateStatus) and last verified version, by identifier.
    Public ReadOnly Operations As New Dictionary(Of String, Integer)
    Public ReadOnly Versions As New Dictionary(Of String, String)
    Private ReadOnly Zip As Byte()
    Private ReadOnly TargetVersion As String
    Private ReadOnly Token As String

    Public Sub New(ByVal Zip As Byte(), ByVal TargetVersion As String, ByVal Token As String)
        Me.Zip = Zip
        Me.TargetVersion = TargetVersion
        Me.Token = Token
    End Sub

    ' Prints the call; answers False with a message for a wrong token.
    Private Function Accept(ByVal Description As String, ByVal GivenToken As String, ByRef Message As String) As Boolean
        Console.WriteLine(Description)
        Message = If(GivenToken = Token, "", "Invalid security token")
        Return GivenToken = Token
    End Function

    Private Function Operation(ByVal Identifier As String) As Integer
        SyncLock Operations
            If Not Operations.ContainsKey(Identifier) Then Operations(Identifier) = Status.UpdateResquested
            Return Operations(Identifier)
        End SyncLock
    End Function

    Private Sub SetOperation(ByVal Identifier As String, ByVal Value As Integer)
        SyncLock Operations
            Operations(Identifier) = Value
        End SyncLock
    End Sub

    Public Function CheckForUpdate(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Version As String) As wsUpdateResponse Implements ISoftwareUpdateService.CheckForUpdate
        Dim Response As New wsUpdateResponse
        Response.Success = Accept("CheckForUpdate " & Type & " " & Identifier & " " & Version, Token, Response.Message)
        If Response.Success Then Response.File = If(Version = TargetVersion, New Byte() {}, Zip)
        Return Response
    End Function

    Public Function GetCurrentOperation(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String) As wsUpdateGetOperationResponse Implements ISoftwareUpdateService.GetCurrentOperation
        Dim Response As New wsUpdateGetOperationResponse
        Response.Success = Accept("GetCurrentOperation " & Type & " " & Identifier, Token, Response.Message)
        If Response.Success Then Response.Operation = Operation(Identifier)
        Return Response
    End Function

    Public Function OperationComplete(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Operation As Integer) As wsUpdateOperationCompleteReponse Implements ISoftwareUpdateService.OperationComplete
        Dim Response As New wsUpdateOperationCompleteReponse
        Response.Success = Accept("OperationComplete " & Type & " " & Identifier & " " & CType(Operation, Status).ToString(), Token, Response.Message)
        If Response.Success Then SetOperation(Identifier, Operation)
        Return Response
    End Function

    Public Function VerifyUpdate(ByVal Token As String, ByVal Type As Integer, ByVal Identifier As String, ByVal Version As String) As wsUpdateVerificationReponse Implements ISoftwareUpdateService.VerifyUpdate
        Dim Response As New wsUpdateVerificationReponse
        Response.Success = Accept("VerifyUpdate " & Type & " " & Identifier & " " & Version, Token, Response.Message)
        If Response.Success Then
            SyncLock Operations
                Versions(Identifier) = Version
            End SyncLock
            SetOperation(Identifier, Status.Idle)
            Response.Message = If(Version = TargetVersion, "Version " & Version & " matches the target", "Version " & Version & " does not match the target " & TargetVersion)
            Console.WriteLine(Response.Message)
        End If
        Return Response
    End Function

    ' Hosts the service on the binding that UpdateService.exe.config's customBinding talks to.
    Public Shared Function Open(ByVal Service As SoftwareUpdateServiceStub, ByVal Address As String) As ServiceHost
        Dim Host As New ServiceHost(Service, New Uri(Address))
        Dim Binding As New WSHttpBinding(SecurityMode.None)
        Binding.MaxReceivedMessageSize = Integer.MaxValue
        Binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
        Host.AddServiceEndpoint(GetType(ISoftwareUpdateService), Binding, "")
        Host.Open()
        Return Host
    End Function

    Public Shared Sub Main(ByVal args As String())
        Dim Address As String = If(args.Length > 3, args(3), DefaultAddress)
        Open(New SoftwareUpdateServiceStub(IO.File.ReadAllBytes(args(0)), args(1), args(2)), Address)
        Console.WriteLine("SoftwareUpdateService stand-in listening on " & Address)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Class
