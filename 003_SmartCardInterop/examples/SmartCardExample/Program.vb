' Reads and writes a card through SmartCard and the cardprime.dll stand-in (stubs/cardprime),
' then polls for logins while the card file is removed and put back.
Imports SmartCardInterop
Imports System.ComponentModel

Module Program

    ' A console program has no form: the poll timer's events are raised on its own thread.
    Private Class NoSynchronization
        Implements ISynchronizeInvoke
        Public ReadOnly Property InvokeRequired As Boolean Implements ISynchronizeInvoke.InvokeRequired
            Get
                ' With False, a caller that checks InvokeRequired runs the delegate directly on
                ' its own thread, so BeginInvoke and EndInvoke are not expected to be reached.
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
            ' Runs the delegate at once on the calling thread. DynamicInvoke wraps any exception
            ' the delegate throws in a TargetInvocationException.
            Return method.DynamicInvoke(args)
        End Function
    End Class

    Sub Main()
        ' The stand-in's card is the content of this file; fields in the order of SmartCardStructure.
        Dim CardFile As String = IO.Path.GetFullPath("card.txt")
        ' The 38 fields are joined with Chr(28), the ASCII file separator. Index 2 holds the CSN
        ' 12345678 and index 12 holds the balance 10.00.
        Dim CardData As String = Join(New String() {"1", "1", "12345678", "0", "1", "0", "0", "0", "2030", "12", "31", "1", "10.00", "0042",
            "0000", "0", "2", "840", "2", "0000", "00", "00", "1", "2", "0", "0", "5678", "2000", "0", "0", "1234", "00", "00",
            "0000", "0", "0", "  0", "00"}, Chr(28))
        ' Set this before the first SmartCard is created. Without the variable, InitializeReader
        ' reports NoCardReaderFound.
        Environment.SetEnvironmentVariable("CARDPRIME_CARD_FILE", CardFile)
        IO.File.WriteAllText(CardFile, CardData)

        Using Card As New SmartCard()
            Console.WriteLine("InitializeReader: " & Card.InitializeReader().ErrorMessage)
            Console.WriteLine("ReadCard: " & Card.ReadCard().ErrorMessage)
            Console.WriteLine("ResidentID " & Card.ResidentID & ", Balance " & Card.Balance & ", LastLoadID " & Card.LastLoadID & ", CSN " & Card.CSN)
            ' Balance and LastLoadID are changed together on purpose. WriteCard refuses a new
            ' balance that keeps the LastLoadID it read, and answers InvalidLastLoadID.
            Card.Balance = "25.00"
            ' Twelve digits is the longest LastLoadID the setter accepts. 1000000000000 throws
            ' "LastLoadID Too Long".
            Card.LastLoadID = 123456789012
            Console.WriteLine("WriteCard: " & Card.WriteCard().ErrorMessage)
            ' WriteCard leaves IsValid False, so this second read is what makes the next line show
            ' the written values with IsValid True.
            Console.WriteLine("ReadCard: " & Card.ReadCard().ErrorMessage)
            Console.WriteLine("ResidentID " & Card.ResidentID & ", Balance " & Card.Balance & ", LastLoadID " & Card.LastLoadID & ", CSN " & Card.CSN & ", IsValid " & Card.IsValid)
        End Using

        Dim Sync As New NoSynchronization()
        Using Poller As New SmartCard(Sync)
            AddHandler Poller.CardInserted, Sub(sender, e) Console.WriteLine("CardInserted")
            AddHandler Poller.CardRemoved, Sub(sender, e) Console.WriteLine("CardRemoved")
            AddHandler Poller.LoginPollResult, Sub(sender, e) Console.WriteLine("LoginPollResult: " & e.SmartCardResult.ToString() & ", ResidentID " & e.ResidentID & ", Balance " & e.CurrentBalance & ", CSN " & e.CSN)
            ' The handlers run on the poll thread, because NoSynchronization answers False to
            ' InvokeRequired.
            Poller.StartLoginPolling(Sync)
            Threading.Thread.Sleep(2500)
            Console.WriteLine("Card file removed")
            IO.File.Delete(CardFile)
            Threading.Thread.Sleep(2500)
            Console.WriteLine("Card file put back")
            IO.File.WriteAllText(CardFile, CardData)
            ' Leaving the Using block disposes Poller. After Dispose, the tests see no further
            ' card events.
            Threading.Thread.Sleep(2500)
        End Using
    End Sub

End Module
