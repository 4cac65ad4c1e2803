Imports SmartCardInterop
Imports System.ComponentModel
Imports System.Threading
Imports Xunit
Imports ErrorCode = SmartCardInterop.SmartCard.SmartCardError.SmartCardErrorEnum

' Every test drives SmartCard through the cardprime.dll stand-in, whose card is the file below.
Public Class SmartCardTests
    Implements ISynchronizeInvoke

    Private ReadOnly CardFile As String = IO.Path.GetFullPath("card.txt")

    ' A card in the order of SmartCardStructure: InstallationID 1, CSN 12345678, Balance 10.00,
    ' ResidentID 42 (CBRDay, CBRTry, CBRCounter, PIN), Purse2Type 2, LastLoadID 12345678.
    Private Shared Function Fields() As String()
        ' Each call returns a new array, so a test can change fields without affecting other
        ' tests. ResidentID is spread over indexes 20, 21, 19 and 13, from high digits to low.
        ' LastLoadID is spread over 31, 32, 30 and 26.
        Return New String() {"1", "1", "12345678", "0", "1", "0", "0", "0", "2030", "12", "31", "1", "10.00", "0042",
            "0000", "0", "2", "840", "2", "0000", "00", "00", "1", "2", "0", "0", "5678", "2000", "0", "0", "1234", "00", "00",
            "0000", "0", "0", "  0", "00"}
    End Function

    Private Sub InsertCard(ByVal CardFields As String())
        IO.File.WriteAllText(CardFile, Join(CardFields, Chr(28)))
    End Sub

    Private Function CardOnFile() As String()
        Return IO.File.ReadAllText(CardFile).Split(Chr(28))
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for every test. Each test therefore starts with the variable set
    ''' and no card inserted.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("CARDPRIME_CARD_FILE", CardFile)
        IO.File.Delete(CardFile)
    End Sub

    Private Function ReadyCard(ByVal CardFields As String()) As SmartCard
        InsertCard(CardFields)
        Dim Card As New SmartCard()
        Assert.Equal(ErrorCode.Success, Card.InitializeReader().ErrorCode)
        Return Card
    End Function

    <Fact>
    Public Sub InitializeReaderFindsTheReaderOrReportsItsAbsence()
        ' Initialization succeeds even though the constructor deleted the card file: only the
        ' variable matters.
        Assert.Equal(ErrorCode.Success, New SmartCard().InitializeReader().ErrorCode)
        Environment.SetEnvironmentVariable("CARDPRIME_CARD_FILE", Nothing)
        Dim Result = New SmartCard().InitializeReader()
        Assert.Equal(ErrorCode.NoCardReaderFound, Result.ErrorCode)
        Assert.Equal("No Card Reader Found", Result.ErrorMessage)
    End Sub

    <Fact>
    Public Sub InitializeReaderReportsAFailingCall()
        ' In a domain whose folder lacks the library, the first call throws DllNotFoundException.
        Dim Folder = IO.Path.Combine(IO.Path.GetTempPath(), "no-cardprime")
        IO.Directory.CreateDirectory(Folder)
        For Each Name In {"SmartCardInterop.dll", "SmartCardInterop.Tests.dll"}
            IO.File.Copy(Name, IO.Path.Combine(Folder, Name), True)
        Next
        ' The new domain's ApplicationBase holds only the two copied assemblies. Loading
        ' cardprime.dll fails there.
        Dim Domain = AppDomain.CreateDomain("no-cardprime", Nothing, New AppDomainSetup With {.ApplicationBase = Folder})
        Domain.DoCallBack(AddressOf InitializeWithoutLibrary)
        ' Both sides use the number of GenericError, because & turns the enum value into its
        ' numeric text.
        Assert.StartsWith(ErrorCode.GenericError & " cardprime.dll", CStr(Domain.GetData("Result")))
        AppDomain.Unload(Domain)
    End Sub

    ''' <summary>
    ''' This method is Shared so that DoCallBack needs no test-class instance in the other domain.
    ''' The result comes back through SetData and GetData.
    ''' </summary>
    Private Shared Sub InitializeWithoutLibrary()
        Dim Result = New SmartCard().InitializeReader()
        AppDomain.CurrentDomain.SetData("Result", Result.ErrorCode & " " & Result.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ReadCardCachesTheFields()
        Dim Card = ReadyCard(Fields())
        Assert.False(Card.IsValid)
        Assert.Equal(ErrorCode.Success, Card.ReadCard().ErrorCode)
        Assert.True(Card.IsValid)
        Assert.Equal("12345678", Card.CSN)
        Assert.Equal("10.00", Card.Balance)
        Assert.Equal(42L, Card.ResidentID)
        Assert.Equal(12345678L, Card.LastLoadID)
    End Sub

    <Fact>
    Public Sub ReadCardRefusesAnInstallationIDOfZeroAndReportsReadErrors()
        Dim CardFields = Fields()
        ' An InstallationID of 0 makes ReadCard answer InvalidCardData.
        CardFields(0) = "0"
        Dim Card = ReadyCard(CardFields)
        Assert.Equal(ErrorCode.InvalidCardData, Card.ReadCard().ErrorCode)
        Assert.False(Card.IsValid)
        ' While IsValid is False, the field getters throw instead of returning stale values.
        Dim Ex = Assert.Throws(Of Exception)(Function() Card.Balance)
        Assert.Equal("Invalid Card Data", Ex.Message)

        IO.File.Delete(CardFile)
        Dim Result = Card.ReadCard()
        Assert.Equal(ErrorCode.GenericError, Result.ErrorCode)
        Assert.Equal("No Card In Reader", Result.ErrorMessage)
        ' After Dispose, ReadCard answers "DLL Not Initialized" even with a card inserted.
        Card.Dispose()
        InsertCard(Fields())
        Result = Card.ReadCard()
        Assert.Equal(ErrorCode.GenericError, Result.ErrorCode)
        Assert.Equal("DLL Not Initialized", Result.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ReadCardSetsUpTheHighValuePurse()
        Dim CardFields = Fields()
        ' With Purse2Type 1, ReadCard writes the card back with purse type 2 and LastLoadID fields
        ' zeroed. So LastLoadID reads 0 here, not 12345678.
        CardFields(23) = "1"
        Dim Card = ReadyCard(CardFields)
        Assert.Equal(ErrorCode.Success, Card.ReadCard().ErrorCode)
        Dim OnCard = CardOnFile()
        Assert.Equal("2", OnCard(23))
        Assert.Equal("0", OnCard(30))
        Assert.Equal(0L, Card.LastLoadID)
        Assert.True(Card.IsValid)

        ' The setup write is refused for a card with a balance and no resident, so purse 2 stays.
        Array.Copy(New String() {"0000", "00", "00"}, 0, CardFields, 19, 3)
        ' With indexes 19 to 21 zeroed as well, ResidentID becomes 0 while the balance stays
        ' 10.00.
        CardFields(13) = "0000"
        InsertCard(CardFields)
        Assert.Equal(ErrorCode.HighValuePurseSetup, Card.ReadCard().ErrorCode)
        Assert.False(Card.IsValid)
        Assert.Equal("1", CardOnFile()(23))
    End Sub

    <Fact>
    Public Sub FieldsAreSetAndJoinedBack()
        Dim Card = ReadyCard(Fields())
        Card.ReadCard()
        ' Balance is cleared first because ResidentID can't change while the balance is non-zero.
        Card.Balance = "0"
        Card.ResidentID = 123456789012
        Card.LastLoadID = 987654321098
        Assert.Equal(123456789012L, Card.ResidentID)
        Assert.Equal(987654321098L, Card.LastLoadID)
        Assert.Equal(ErrorCode.Success, Card.WriteCard().ErrorCode)
        Assert.False(Card.IsValid)
        Dim OnCard = CardOnFile()
        Assert.Equal(38, OnCard.Length)
        ' Worked example: ResidentID 123456789012 splits as index 20 "12", 21 "34", 19 "5678", 13
        ' "9012".
        Assert.Equal({"0", "9012", "5678", "12", "34"}, {OnCard(12), OnCard(13), OnCard(19), OnCard(20), OnCard(21)})
        ' LastLoadID 987654321098 splits as index 31 "98", 32 "76", 30 "5432", 26 "1098".
        Assert.Equal({"1098", "5432", "98", "76"}, {OnCard(26), OnCard(30), OnCard(31), OnCard(32)})
        Card.ReadCard()
        Assert.Equal(123456789012L, Card.ResidentID)
        Assert.Equal(987654321098L, Card.LastLoadID)
    End Sub

    <Fact>
    Public Sub FieldSettersRefuseInvalidValues()
        Dim Card = ReadyCard(Fields())
        ' Setters check IsValid too, so writing a field before ReadCard throws.
        Assert.Equal("Invalid Card Data", Assert.Throws(Of Exception)(Sub() Card.ResidentID = 1).Message)
        Card.ReadCard()
        Assert.Equal("Invalid Card Data", Assert.Throws(Of Exception)(Sub() Card.Balance = "-1").Message)
        Assert.Equal("ResidentID Too Long", Assert.Throws(Of Exception)(Sub() Card.ResidentID = 1000000000000).Message)
        Assert.Equal("LastLoadID Too Long", Assert.Throws(Of Exception)(Sub() Card.LastLoadID = 1000000000000).Message)
        Assert.Equal("Cannot Change ResidentID--Non-zero Card Balance", Assert.Throws(Of Exception)(Sub() Card.ResidentID = 43).Message)
        ' Setting the ResidentID the card already has is allowed despite the 10.00 balance.
        Card.ResidentID = 42
        Assert.Equal(42L, Card.ResidentID)
    End Sub

    <Fact>
    Public Sub WriteCardChecksTheCardBeforeWriting()
        Dim Card = ReadyCard(Fields())
        Assert.Equal(ErrorCode.InvalidCardData, Card.WriteCard().ErrorCode)

        Card.ReadCard()
        Card.Balance = "20.00"
        ' The new balance keeps the LastLoadID that was read, so nothing is written and the card
        ' still holds 10.00.
        Assert.Equal(ErrorCode.InvalidLastLoadID, Card.WriteCard().ErrorCode)
        Assert.Equal("10.00", CardOnFile()(12))

        Dim Swapped = Fields()
        Swapped(2) = "87654321"
        InsertCard(Swapped)
        ' A new LastLoadID is given so that only the CSN check can fail.
        Card.LastLoadID = 12345679
        Assert.Equal(ErrorCode.CardSwapped, Card.WriteCard().ErrorCode)
        Assert.Equal("10.00", CardOnFile()(12))

        InsertCard(Fields())
        ' The values set before the refused writes are still pending, so putting the original card
        ' back lets the same write succeed.
        Assert.Equal(ErrorCode.Success, Card.WriteCard().ErrorCode)
        Assert.Equal("20.00", CardOnFile()(12))
    End Sub

    <Fact>
    Public Sub IsCardPresentFollowsTheCard()
        Dim Card As New SmartCard()
        ' IsCardPresent works without InitializeReader.
        Assert.False(Card.IsCardPresent())
        InsertCard(Fields())
        Assert.True(Card.IsCardPresent())
    End Sub

    <Fact>
    Public Sub SmartCardErrorTexts()
        Dim Status As New SmartCard.SmartCardError()
        ' Before any ErrorCode is set, the message is "Unknown Error".
        Assert.Equal("Unknown Error", Status.ErrorMessage)
        Dim Texts As New List(Of String)
        For Each Code As ErrorCode In [Enum].GetValues(GetType(ErrorCode))
            Status.ErrorCode = Code
            Texts.Add(Status.ErrorMessage)
        Next
        Assert.Equal({"Success", "No Card Reader Found", "Failed to Initialize Reader", "Generic Error", "Failed to Set Up High Value Purse",
            "Invalid Card Data", "Card Swapped Mid-Transaction", "Invalid LastLoadID"}, Texts)
        ' A message of only spaces does not replace the text of the current code.
        Status.ErrorMessage = "  "
        Assert.Equal("Invalid LastLoadID", Status.ErrorMessage)
    End Sub

    <Fact>
    Public Sub LoginPollingRaisesTheCardEvents()
        Dim Events As New List(Of String)
        Dim Poller As New SmartCard(Me)
        ' Events arrive on the poll thread, so the list is locked both while recording and while
        ' asserting.
        Dim Record = Sub(Text As String)
                         SyncLock Events
                             Events.Add(Text)
                         End SyncLock
                     End Sub
        AddHandler Poller.CardInserted, Sub(s, e) Record("inserted")
        AddHandler Poller.CardRemoved, Sub(s, e) Record("removed")
        AddHandler Poller.LoginPollResult, Sub(s, e) Record(e.SmartCardResult & " " & e.ResidentID & " " & e.CurrentBalance & " " & e.CSN)
        Poller.StartLoginPolling(Me)
        ' Another instance finalizes the library: the login read re-initializes it once.
        Call New SmartCard().Dispose()
        InsertCard(Fields())
        ' Each sleep gives the poller time to notice the change before the next one.
        Thread.Sleep(1600)
        IO.File.Delete(CardFile)
        Thread.Sleep(1200)
        ' A card that can't be read is reported with its error code.
        Dim Unreadable = Fields()
        Unreadable(0) = "0"
        InsertCard(Unreadable)
        Thread.Sleep(1200)
        IO.File.Delete(CardFile)
        Thread.Sleep(1200)
        Poller.StopLoginPolling()
        InsertCard(Fields())
        Thread.Sleep(1200)
        Poller.Dispose()
        IO.File.Delete(CardFile)
        Thread.Sleep(1200)
        SyncLock Events
            ' In "0 42 10 12345678", the code 0 is Success and the balance appears as 10, not
            ' 10.00. The unreadable card gives code 5, InvalidCardData, with an empty ResidentID
            ' and CSN. "inserted" still follows StopLoginPolling, but nothing follows Dispose.
            Assert.Equal({"inserted", "0 42 10 12345678", "removed", "inserted", "5  0 ", "removed", "inserted"}, Events)
        End SyncLock
    End Sub

    ' The poll timer's events are raised on its own thread.
    Public ReadOnly Property InvokeRequired As Boolean Implements ISynchronizeInvoke.InvokeRequired
        Get
            ' False makes callers raise the events directly on the timer thread, so only Invoke is
            ' ever expected to run.
            Return False
        End Get
    End Property
    Public Function BeginInvoke(method As [Delegate], args() As Object) As IAsyncResult Implements ISynchronizeInvoke.BeginInvoke
        Throw New NotSupportedException()
    End Function
    Public Function EndInvoke(result As IAsyncResult) As Object Implements ISynchronizeInvoke.EndInvoke
        Throw New NotSupportedException()
    End Function
    Public Function Invoke(method As [Delegate], args() As Object) As Object Implements ISynchronizeInvoke.Invoke
        Return method.DynamicInvoke(args)
    End Function
End Class
