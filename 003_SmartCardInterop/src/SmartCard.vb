''' <summary>
''' Bridges the application to a native smart-card reader library: ReadCard pulls one
''' separator-delimited record off the card into an array of fields, the field properties read and
''' edit that array, and WriteCard joins the fields in the same order and writes them back. Every
''' field property throws unless the last ReadCard succeeded, and WriteCard clears that validity
''' flag, so the working order is InitializeReader, ReadCard, property changes, WriteCard, then
''' ReadCard again before reading any field. Before writing, WriteCard re-reads the card and refuses
''' if the CSN changed, or if the balance changed while the load ID did not. An optional one-second
''' timer polls card presence, raises CardInserted and CardRemoved on each change, and, while login
''' polling is enabled, reads the card on insertion and reports the outcome through LoginPollResult.
''' Dispose stops that timer and finalizes the native library.
''' </summary>
Public Class SmartCard
    Implements IDisposable

    ''' <summary>
    ''' Raised from the poll timer handler when the card goes from present to absent; when a
    ''' synchronizing object was supplied, the timer runs that handler through it, so subscribers
    ''' run on that object's thread.
    ''' </summary>
    Public Shadows Event CardRemoved(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised once per insertion while login polling is enabled, for success and failure alike;
    ''' subscribers must check SmartCardResult before using ResidentID, CurrentBalance or CSN, which
    ''' are filled only on success.
    ''' </summary>
    Public Shadows Event LoginPollResult(ByVal sender As Object, ByVal e As LoginPollResultEventArgs)
    ''' <summary>
    ''' Raised on each absent-to-present change seen by the poll timer, before any login read is
    ''' attempted for that insertion.
    ''' </summary>
    Public Shadows Event CardInserted(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' Buffer handed to ReadCardString, which fills it with the raw record; its Length is reset to
    ''' zero before each read so text from an earlier read cannot trail new data.
    ''' </summary>
    Private _CardString As New System.Text.StringBuilder(300)
    ''' <summary>
    ''' Card fields indexed by SmartCardStructure; the setters edit this array in place and
    ''' WriteCard rebuilds the record from it, so edits reach the card only through WriteCard.
    ''' </summary>
    Private _CardStringSplit() As String
    ''' <summary>
    ''' Gate for every field property. A ReadCard leaves it True only when the read returned ERR_OK,
    ''' InstallationID is above zero and any purse 2 setup was confirmed; it is set back to False on
    ''' read failures, on exceptions in ReadCard and just before each WriteCardString call.
    ''' </summary>
    Private _IsCardValid As Boolean = False

    ''' <summary>
    ''' Each native call returns an Integer status that the code compares with ERR_OK; any other
    ''' value is treated as a failure.
    ''' </summary>
    Private Declare Function ReadCardString Lib "cardprime.dll" (ByVal CardString As System.Text.StringBuilder) As Integer
    Private Declare Function CreateInstallation Lib "cardprime.dll" (ByVal InstallationID As UInt16, ByVal InstallationName As System.Text.StringBuilder) As Integer
    Private Declare Function CardPresent Lib "cardprime.dll" () As Integer
    Private Declare Function GetReaderPort Lib "cardprime.dll" (ByVal ReaderPort As System.Text.StringBuilder) As Integer
    ''' <summary>
    ''' Takes the port text produced by GetReaderPort; InitializeReader passes the same buffer
    ''' straight through.
    ''' </summary>
    Private Declare Function Initialize Lib "cardprime.dll" (ByVal ComPort As System.Text.StringBuilder) As Integer
    Private Declare Function WriteCardString Lib "cardprime.dll" (ByVal CardString As System.Text.StringBuilder) As Integer
    ''' <summary>
    ''' Aliased because the export is named Finalize, a name that would clash with Object.Finalize
    ''' inside a class; it is called at the start of InitializeReader and in Dispose.
    ''' </summary>
    Private Declare Function FinalizeCard Lib "cardprime.dll" Alias "Finalize" () As Integer
    ''' <summary>
    ''' InitializeReader calls these Set functions with 0 for the dialogs and progress bars and 1
    ''' for the balance display; their return values are not examined.
    ''' </summary>
    Private Declare Function SetAllowInsertCardDialog Lib "cardprime.dll" (ByVal Flag As Integer) As Integer
    Private Declare Function SetAllowRemoveCardDialog Lib "cardprime.dll" (ByVal Flag As Integer) As Integer
    Private Declare Function SetAllowReadCardProgressBar Lib "cardprime.dll" (ByVal Flag As Integer) As Integer
    Private Declare Function SetAllowWriteCardProgressBar Lib "cardprime.dll" (ByVal Flag As Integer) As Integer
    Private Declare Function SetAllowSystemKeyConfirmation Lib "cardprime.dll" (ByVal Flag As Integer) As Integer
    Private Declare Function SetEnableBalanceDisplay Lib "cardprime.dll" (ByVal Flag As Integer) As Integer
    Private Declare Function SetEnableReturnButton Lib "cardprime.dll" (ByVal Flag As Integer) As Integer
    ''' <summary>
    ''' Writes the text for a failed status code into the buffer, bounded by MaxLen; ReadCard and
    ''' WriteCard pass 300 to match their 300-capacity buffers, and that text becomes the
    ''' SmartCardError message.
    ''' </summary>
    Private Declare Function GetError Lib "cardprime.dll" (ByVal ErrorNumber As Integer, ByVal CardString As System.Text.StringBuilder, ByVal MaxLen As UInt16) As Integer

    ''' <summary>
    ''' Success status of the native library; the % suffix types it as Integer so it compares
    ''' directly with the Integer results of the Declare functions.
    ''' </summary>
    Private Const ERR_OK% = &H20000000
    ''' <summary>
    ''' Delimiter between fields in the card record, used both when splitting a read and when
    ''' joining fields for a write.
    ''' </summary>
    Private Const Field_Separator As Char = Chr(28)

    ''' <summary>
    ''' Zero-based positions of the 38 fields in the card record, InstallationID at 0 through
    ''' P2ISOCurrencyExp at 37. The order must match the concatenation in WriteCard, and LastLoadID
    ''' relies on P2CBRCounter + 1 and + 2 landing on P2CBRDay and P2CBRTry, so inserting or
    ''' reordering members shifts those fields.
    ''' </summary>
    Private Enum SmartCardStructure
        InstallationID
        CardType
        CSN
        CIB
        CardStatus
        LockStatus
        Language
        GroupCode
        ExpirationYear
        ExpirationMonth
        ExpirationDay
        Purse1Type
        Balance
        PIN
        MDBCountryCode
        MDBScaleFactor
        MDBNumDecimals
        ISOCountryCode
        ISOCurrencyExp
        CBRCounter
        CBRDay
        CBRTry
        Purse1Status
        Purse2Type
        Purse2Balance
        Purse2Status
        P2PIN
        P2ExpirationYear
        P2ExpirationMonth
        P2ExpirationDay
        P2CBRCounter
        P2CBRDay
        P2CBRTry
        P2MDBCountryCode
        P2MDBScaleFactor
        P2MDBNumDecimals
        P2ISOCountryCode
        P2ISOCurrencyExp
    End Enum

    ''' <summary>
    ''' Result returned by the reader operations: a code plus a message. Setting ErrorCode clears
    ''' any custom message so ErrorMessage falls back to the code's fixed text; code that wants
    ''' library or exception text must set ErrorMessage after ErrorCode, as ReadCard and WriteCard
    ''' do.
    ''' </summary>
    Public Class SmartCardError
        ''' <summary>
        ''' A fresh instance reports GenericError with this text until ErrorCode is assigned,
        ''' because a non-empty message takes precedence over the per-code text.
        ''' </summary>
        Private _ErrorMessage As String = "Unknown Error"
        Private _ErrorCode As SmartCardErrorEnum = SmartCardErrorEnum.GenericError
        Public Enum SmartCardErrorEnum As Integer
            Success = 0
            NoCardReaderFound = 1
            FailedToInitializeReader = 2
            GenericError = 3
            HighValuePurseSetup = 4
            InvalidCardData = 5
            CardSwapped = 6
            InvalidLastLoadID = 7
        End Enum

        Public Property ErrorCode() As SmartCardErrorEnum
            Get
                Return _ErrorCode
            End Get
            Set(ByVal Value As SmartCardErrorEnum)
                ' Without this, a message from an earlier failure would stay attached to a later
                ' code such as Success.
                _ErrorMessage = ""
                _ErrorCode = Value
            End Set
        End Property

        Public Property ErrorMessage() As String
            Get
                Dim MyErrorMessage As String = ""
                ' A message of only spaces counts as empty and falls back to the per-code text.
                If _ErrorMessage.Trim.Length > 0 Then
                    MyErrorMessage = _ErrorMessage
                Else
                    ' Fixed text per code; a code value outside the enum matches no case and the
                    ' property returns an empty string.
                    Select Case ErrorCode
                        Case SmartCardErrorEnum.Success
                            MyErrorMessage = "Success"
                        Case SmartCardErrorEnum.NoCardReaderFound
                            MyErrorMessage = "No Card Reader Found"
                        Case SmartCardErrorEnum.FailedToInitializeReader
                            MyErrorMessage = "Failed to Initialize Reader"
                        Case SmartCardErrorEnum.GenericError
                            MyErrorMessage = "Generic Error"
                        Case SmartCardErrorEnum.HighValuePurseSetup
                            MyErrorMessage = "Failed to Set Up High Value Purse"
                        Case SmartCardErrorEnum.InvalidCardData
                            MyErrorMessage = "Invalid Card Data"
                        Case SmartCardErrorEnum.CardSwapped
                            MyErrorMessage = "Card Swapped Mid-Transaction"
                        Case SmartCardErrorEnum.InvalidLastLoadID
                            MyErrorMessage = "Invalid LastLoadID"
                    End Select
                End If
                Return MyErrorMessage
            End Get
            Set(ByVal Value As String)
                _ErrorMessage = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Creates no timer and does not initialize the reader; callers must call InitializeReader
    ''' before ReadCard, or StartLoginPolling with a synchronizing object to get both.
    ''' </summary>
    Public Sub New()
    End Sub

    'Creates an instance of the SmartCard object using a SynchronizingObject for the LoginPoll timer.
    Public Sub New(ByVal PollSyncObject As Object)
        ' With Nothing this does nothing, so the instance behaves as if built with the
        ' parameterless constructor.
        StartPollTimer(PollSyncObject)
    End Sub

    ''' <summary>
    ''' Creates the one-second timer on first use only, so repeated calls never attach a second
    ''' Elapsed handler. Each call still replaces the synchronizing object and reinitializes the
    ''' reader before starting the timer. A Nothing argument skips all of it, including the
    ''' initialization.
    ''' </summary>
    Private Sub StartPollTimer(ByVal PollSyncObject As Object)

        If (Not PollSyncObject Is Nothing) Then
            If (_PollTimer Is Nothing) Then
                _PollTimer = New Timers.Timer(1000)
                AddHandler _PollTimer.Elapsed, AddressOf _PollTimer_Elapsed
            End If
            ' The argument must implement ISynchronizeInvoke for this implicit conversion to
            ' succeed; Elapsed is then marshalled through it, so the events reach subscribers on
            ' that object's thread rather than on a pool thread.
            _PollTimer.SynchronizingObject = PollSyncObject
            ' The initialization result is only written to debug output; the timer starts even
            ' when the reader failed, and the poll loop retries initialization when a read reports
            ' "DLL Not Initialized".
            Dim Res As SmartCardError = InitializeReader()
            System.Diagnostics.Debug.WriteLine("Initializing reader: " & Res.ErrorMessage)
            _PollTimer.Start()
        End If


    End Sub

    Public ReadOnly Property LoginPollingEnabled() As Boolean
        Get
            Return _LoginPollingEnabled
        End Get
    End Property

    'Starts continuous polling for valid cards when enabled.
    Public Sub StartLoginPolling(ByVal SynchronizingObject As Object)
        System.Diagnostics.Debug.WriteLine("StartLoginPolling Called")
        If _PollTimer Is Nothing Then
            StartPollTimer(SynchronizingObject)
        End If
        _LoginPollingEnabled = True
    End Sub

    ''' <summary>
    ''' Only clears the flag; the timer keeps running, so CardInserted and CardRemoved still fire
    ''' but no login read happens.
    ''' </summary>
    Public Sub StopLoginPolling()
        _LoginPollingEnabled = False
    End Sub

    Private _LoginPollingEnabled As Boolean
    Private _PollTimer As System.Timers.Timer
    ''' <summary>
    ''' Counts ticks and wraps to zero on every fifth tick, so it cycles 1, 2, 3, 4, 0.
    ''' </summary>
    Private _TimerCount As Integer = 0
    ''' <summary>
    ''' Last presence seen by the timer. Starting False means a card already in the reader at the
    ''' first tick counts as an insertion and triggers the login read.
    ''' </summary>
    Private _CardPresent As Boolean = False

    ''' <summary>
    ''' One poll tick: stop the timer, compare presence with the previous tick, raise events and
    ''' optionally read the card, then restart the timer in Finally.
    ''' </summary>
    Private Sub _PollTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        System.Diagnostics.Debug.WriteLine("Poll Timer Elapsed")
        ' Skips ticks delivered after the timer was stopped, for instance by Dispose, so such a
        ' tick cannot restart it through the Finally below.
        If _PollTimer.Enabled Then
            Try
                ' Stopping first keeps the next tick from starting while this one is still reading
                ' or writing the card.
                _PollTimer.Stop()
                _TimerCount = _TimerCount + 1
                Dim CardPresent As Boolean = IsCardPresent()
                ' Events fire only on a change; a card left in the reader raises nothing further
                ' and is read only once.
                If CardPresent <> _CardPresent Then 'State Change
                    _CardPresent = CardPresent
                    If CardPresent = False Then
                        'Card removed
                        System.Diagnostics.Debug.WriteLine("Raising card removed event.")
                        RaiseEvent CardRemoved(Me, EventArgs.Empty)
                    End If
                    If CardPresent = True Then
                        'Card inserted
                        System.Diagnostics.Debug.WriteLine("Raising card inserted event.")
                        RaiseEvent CardInserted(Me, EventArgs.Empty)
                        ' The login read happens only on the insertion tick; enabling polling
                        ' while a card is already seated has no effect until it is removed and
                        ' reinserted.
                        If _LoginPollingEnabled Then
                            Dim LoginPolled As Boolean = False
                            Dim LoginMessagePosted As Boolean = False
                            ' Runs at most two reads: the first, and one more after reinitializing
                            ' the reader if that read failed with the text "DLL Not Initialized".
                            ' Any other failure, or a second such failure, ends the loop.
                            Do Until LoginPolled
                                Dim ReadStatus As SmartCardError = ReadCard()
                                System.Diagnostics.Debug.WriteLine(ReadStatus.ErrorMessage)
                                Dim RaiseEventArgs As New LoginPollResultEventArgs
                                ' The code is always set; ResidentID, CurrentBalance and CSN stay
                                ' at their defaults on failure.
                                RaiseEventArgs.SmartCardResult = ReadStatus.ErrorCode
                                If ReadStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.Success Then
                                    RaiseEventArgs.ResidentID = ResidentID
                                    ' Balance is a String converted to the Integer property here,
                                    ' so "12.75" becomes 13, and text that does not convert throws
                                    ' into the Catch below, in which case no LoginPollResult is
                                    ' raised for that insertion.
                                    RaiseEventArgs.CurrentBalance = Balance
                                    RaiseEventArgs.CSN = CSN
                                    System.Diagnostics.Debug.WriteLine("Raising Login Poll Event.  ResidentID: " & RaiseEventArgs.ResidentID & " Balance: " & RaiseEventArgs.CurrentBalance & " CSN: " & RaiseEventArgs.CSN)
                                    LoginPolled = True
                                    RaiseEvent LoginPollResult(Me, RaiseEventArgs)
                                Else
                                    System.Diagnostics.Debug.WriteLine("Smart Card Read Error " & ReadStatus.ErrorCode & ": " & ReadStatus.ErrorMessage)
                                    ' Matches the library's error text that ReadCard copies from
                                    ' GetError; only this exact message triggers a retry, and only
                                    ' once per insertion.
                                    If (ReadStatus.ErrorMessage = "DLL Not Initialized") And (LoginMessagePosted = False) Then
                                        ' The initialization result replaces ReadStatus only for
                                        ' logging; LoginPolled stays False, so the loop reads the
                                        ' card again.
                                        ReadStatus = InitializeReader()
                                        LoginMessagePosted = True
                                        System.Diagnostics.Debug.WriteLine("Trying initialization: " & ReadStatus.ErrorMessage)
                                    Else
                                        ' Raises the failure with its code; consumers see codes
                                        ' such as GenericError, InvalidCardData or
                                        ' HighValuePurseSetup, not the message text.
                                        LoginPolled = True
                                        RaiseEvent LoginPollResult(Me, RaiseEventArgs)
                                    End If
                                End If
                            Loop
                        End If
                    End If
                End If
                ' Keeps the counter within 0 to 4.
                If _TimerCount Mod 5 = 0 Then
                    _TimerCount = 0
                End If
            Catch TimerEx As Exception
                ' Exceptions thrown by event subscribers also land here and are only logged, so
                ' the remaining steps of this tick are skipped.
                System.Diagnostics.Debug.WriteLine("Poll timer error: " & TimerEx.ToString)
            Finally
                ' Restarting in Finally keeps polling alive after an exception.
                _PollTimer.Start()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Resets and opens the reader: finalizes any previous session, asks the library for the reader
    ''' port, initializes on that port and switches the library's own dialogs and progress bars off.
    ''' Returns NoCardReaderFound or FailedToInitializeReader for the first step that fails, Success
    ''' otherwise, and GenericError with the exception text if a native call throws.
    ''' </summary>
    Public Function InitializeReader() As SmartCardError
        Dim MyStatus As New SmartCardError
        Dim MyBuffer As New System.Text.StringBuilder(260)

        Try

            Dim MyRetValue As Integer
            'Sometimes, after a MissionControl crash, the cardprime instance remains initialized.  We'll unintialize just to be safe.
            MyRetValue = FinalizeCard()
            ' The FinalizeCard result above is ignored, so a failure there does not stop
            ' initialization; the port text written into MyBuffer here is passed unchanged to
            ' Initialize.
            MyRetValue = GetReaderPort(MyBuffer)
            If MyRetValue <> ERR_OK Then
                MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.NoCardReaderFound
            Else
                MyRetValue = Initialize(MyBuffer)
                If MyRetValue <> ERR_OK Then
                    MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.FailedToInitializeReader
                Else
                    'Since we use our own screens, we don't need any system dialogs.  Also, it hangs on
                    'the logged-in-2-machine dialog.  That said, we do want to display low balance and negative
                    'balance warnings as these warnings are a contractual obligation.
                    SetAllowInsertCardDialog(0)
                    SetAllowReadCardProgressBar(0)
                    SetAllowRemoveCardDialog(0)
                    SetAllowWriteCardProgressBar(0)
                    SetAllowSystemKeyConfirmation(0)
                    ' Only the balance display is turned on; the setter results are not checked,
                    ' so Success reflects Initialize alone.
                    SetEnableBalanceDisplay(1)
                    SetEnableReturnButton(0)
                    MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.Success
                End If
            End If

        Catch GenericError As Exception
            ' Covers exceptions from the native calls, such as the library failing to load.
            MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.GenericError
            MyStatus.ErrorMessage = GenericError.Message
        End Try

        Return MyStatus

    End Function

    ''' <summary>
    ''' Reads the card record and decides validity. A successful read with InstallationID above zero
    ''' is valid; if its Purse2Type is not "2", the method sets up purse 2, writes the card,
    ''' re-reads it and reports HighValuePurseSetup unless the re-read shows "2". A zero or negative
    ''' InstallationID gives InvalidCardData, a native failure gives GenericError with the library's
    ''' text, and any exception gives GenericError with its message and leaves the data invalid.
    ''' </summary>
    Public Function ReadCard() As SmartCardError

        Dim MyStatus As New SmartCardError

        Try

            'Make sure the card data is marked invalid
            _IsCardValid = False
            ' Clearing the buffer keeps text from an earlier read from mixing with this one.
            _CardString.Length = 0 'Reset buffer
            'Read the data from the smart card
            Dim MyRetValue As Integer
            MyRetValue = ReadCardString(_CardString)
            If MyRetValue = ERR_OK Then
                _CardStringSplit = SplitCard(_CardString.ToString) 'Copy data into an array for manipulation
                _IsCardValid = True 'Flag the card data as valid

                'Check for high value purse
                If (CDbl(InstallationID) > 0) Then
                    ' Setup happens only when the type is not yet "2"; on a card already set up
                    ' the Else branch just reports success.
                    If Purse2Type <> "2" Then
                        'If set up high value, write to the card
                        Purse2Type = "2"
                        'This is borrowed from the card setup form.  Which I feel is fairly evil.
                        'A better way to set up the card.  But, ain't working any money into it, either.
                        P2CBRCounter = 0
                        P2CBRDay = "0"
                        P2CBRTry = 0
                        P2ExpirationYear = "2000"
                        P2ExpirationMonth = "0"
                        P2ExpirationDay = "0"
                        P2ISOCountryCode = "  0"
                        P2ISOCurrencyExp = "00"
                        P2MDBCountryCode = "0000"
                        P2MDBNumDecimals = "0"
                        P2MDBScaleFactor = "0"
                        ' With P2CBRDay, P2CBRTry, P2CBRCounter and P2PIN all "0", LastLoadID
                        ' reads back as 0 after this setup.
                        P2PIN = 0
                        ' CBRDay is the first segment of ResidentID, so this setup also changes
                        ' the ResidentID read from the card.
                        CBRDay = "0"
                        Purse2Status = 0 '(LOCKED)
                        ' WriteCard applies its own checks and ends with the data marked invalid
                        ' and _CardString cleared; its status is replaced by the check below. The
                        ' load-ID check passes here because Balance was not changed.
                        MyStatus = WriteCard()
                        ' Re-reads into the buffer WriteCard just cleared; success is judged by
                        ' Purse2Type in the fresh data, not by the status of the write or of this
                        ' read.
                        MyRetValue = ReadCardString(_CardString)
                        _CardStringSplit = SplitCard(_CardString.ToString) 'Copy data into an array for manipulation
                        ' Validity must be True before the Purse2Type getter below, or that getter
                        ' would throw.
                        _IsCardValid = True 'Flag the card data as valid
                        If Purse2Type <> "2" Then
                            MyRetValue = 0
                            _IsCardValid = False
                            MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.HighValuePurseSetup
                        Else
                            _IsCardValid = True
                            MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.Success
                        End If
                    Else
                        _IsCardValid = True
                        MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.Success
                    End If
                Else
                    _IsCardValid = False
                    MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.InvalidCardData
                End If
            Else
                ' This message is the text the poll handler compares with "DLL Not Initialized".
                MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.GenericError
                Dim Buffer As New System.Text.StringBuilder(300)
                GetError(MyRetValue, Buffer, 300)
                MyStatus.ErrorMessage = Buffer.ToString
            End If

        Catch ex As Exception
            ' Leaves the card data unusable after any exception, including one thrown partway
            ' through the purse setup.
            _IsCardValid = False
            MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.GenericError
            MyStatus.ErrorMessage = ex.Message
        End Try

        Return MyStatus

    End Function

    ''' <summary>
    ''' Writes the in-memory fields back to the card. It requires valid data and refuses a positive
    ''' Balance when ResidentID is below 1. It then re-reads the card and returns CardSwapped if the
    ''' CSN differs from the one in memory, or InvalidLastLoadID if the balance changed while
    ''' LastLoadID still equals the load ID on the card. Otherwise it joins all fields and calls
    ''' WriteCardString. Any exception, for example from converting a field, becomes GenericError.
    ''' </summary>
    Public Function WriteCard() As SmartCardError

        Dim MyStatus As New SmartCardError

        Try

            ' Example: ResidentID 0 with Balance "25" is rejected as InvalidCardData, while
            ' ResidentID 0 with Balance "0" may be written.
            If Not _IsCardValid OrElse (ResidentID < 1 And CDbl(Balance) > 0) Then
                MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.InvalidCardData
            Else
                ' Every write marks purse 2 as type "2", whatever was read.
                Purse2Type = "2"
                Dim MyBuffer As New System.Text.StringBuilder(300)
                Dim MyRetValue As Integer
                ' Reads into a separate buffer so the fresh card data can be compared without
                ' touching the edited fields in _CardStringSplit.
                MyRetValue = ReadCardString(MyBuffer)
                Dim CurrentCardSplit As String()
                CurrentCardSplit = SplitCard(MyBuffer.ToString)

                ' Leading and trailing spaces are ignored, so only a different CSN counts as a
                ' swap.
                If CurrentCardSplit(SmartCardStructure.CSN).Trim <> CSN.Trim Then
                    'After asking which card to load, the site if sabotaging the CSN
                    MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.CardSwapped
                Else
                    'Logic here is a probabilistic check of the LastLoadID.
                    'The likelihood of it being off by a dollar without any purchases is very small.
                    'If the LastLoadID is off by a dollar, then either the balance is different by a dollar
                    'or a purchase has been made (which is further verified by CBRCounter check) and we can
                    'assume a query was not carried out or returned a failed/corrupt result in which case
                    'the LastLoadID should not be updated until an error free query can return the correct
                    'information.
                    Dim LoadIDString As String
                    System.Diagnostics.Debug.WriteLine("LastLoadID Before Write: " & LastLoadID)
                    System.Diagnostics.Debug.WriteLine("CardStringSplit LoadID" & _CardStringSplit(SmartCardStructure.P2CBRCounter + 1) & _CardStringSplit(SmartCardStructure.P2CBRCounter + 2) & _CardStringSplit(SmartCardStructure.P2CBRCounter) & _CardStringSplit(SmartCardStructure.P2PIN))

                    'LastLoadID may be impossibly large for a Long; use String concatenation
                    'Loadid = Vendor id(2 byte) + ControlFile id(2 byte) + LoadIDCounter(4 byte) + PIN(4 byte)
                    LoadIDString = CurrentCardSplit(SmartCardStructure.P2CBRCounter + 1) & CurrentCardSplit(SmartCardStructure.P2CBRCounter + 2) & CurrentCardSplit(SmartCardStructure.P2CBRCounter) & CurrentCardSplit(SmartCardStructure.P2PIN)
                    ' An empty concatenation becomes "0" so it compares as zero.
                    If LoadIDString = "" Then LoadIDString = "0"
                    ' VB compares this String with the Long LastLoadID numerically, so leading
                    ' zeros don't matter, while the balances are compared as exact strings.
                    ' Example: the card holds load ID 000000123456 and Balance "500"; if the
                    ' caller set Balance to "700" but left LastLoadID at 123456, this returns
                    ' InvalidLastLoadID, and setting LastLoadID to any other value lets the write
                    ' proceed.
                    If (LoadIDString = LastLoadID) And Not (CurrentCardSplit(SmartCardStructure.Balance) = Balance) Then
                        MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.InvalidLastLoadID
                    Else
                        Dim WriteString As New System.Text.StringBuilder
                        ' Fields joined in SmartCardStructure order with one separator between
                        ' each, 38 fields in all; extra empty entries from SplitCard padding are
                        ' not written. Adding a field needs a matching enum member, property and
                        ' entry here in the same position.
                        WriteString.Append(InstallationID & Field_Separator & CardType & Field_Separator & CSN & Field_Separator & CIB & Field_Separator & CardStatus & Field_Separator & LockStatus & Field_Separator & Language & Field_Separator & GroupCode & Field_Separator & ExpirationYear & Field_Separator & ExpirationMonth & Field_Separator & ExpirationDay & Field_Separator & Purse1Type & Field_Separator & Balance & Field_Separator & PIN & Field_Separator & MDBCountryCode & Field_Separator & MDBScaleFactor & Field_Separator & MDBNumDecimals & Field_Separator & ISOCountryCode & Field_Separator & ISOCurrencyExp & Field_Separator & CBRCounter & Field_Separator & CBRDay & Field_Separator & CBRTry & Field_Separator & Purse1Status & Field_Separator & Purse2Type & Field_Separator & Purse2Balance & Field_Separator & Purse2Status & Field_Separator & P2PIN & Field_Separator & P2ExpirationYear & Field_Separator & P2ExpirationMonth & Field_Separator & P2ExpirationDay & Field_Separator & P2CBRCounter & Field_Separator & P2CBRDay & Field_Separator & P2CBRTry & Field_Separator & P2MDBCountryCode & Field_Separator & P2MDBScaleFactor & Field_Separator & P2MDBNumDecimals & Field_Separator & P2ISOCountryCode & Field_Separator & P2ISOCurrencyExp)
                        ' From here on the data is invalid whether or not the write succeeds, so
                        ' callers must ReadCard again before using any field property.
                        _IsCardValid = False
                        _CardString.Length = 0 'Reset buffer
                        MyRetValue = WriteCardString(WriteString)
                        If MyRetValue = ERR_OK Then
                            MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.Success
                        Else
                            MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.GenericError
                            Dim Buffer As New System.Text.StringBuilder(300)
                            ' Same GetError path as ReadCard: the library's text becomes the
                            ' message under GenericError.
                            GetError(MyRetValue, Buffer, 300)
                            MyStatus.ErrorMessage = Buffer.ToString
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            MyStatus.ErrorCode = SmartCardError.SmartCardErrorEnum.GenericError
            MyStatus.ErrorMessage = ex.Message
        End Try

        Return MyStatus

    End Function

    ''' <summary>
    ''' Reflects the last ReadCard; it is False again after any WriteCard that reached the write
    ''' step.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _IsCardValid
        End Get
    End Property

    ''' <summary>
    ''' Payload of LoginPollResult; the poll handler fills SmartCardResult on every read and the
    ''' other three only on Success.
    ''' </summary>
    Public Class LoginPollResultEventArgs

        Private _ResidentID As String
        ''' <summary>
        ''' Integer, so a fractional card balance arrives rounded by the conversion in the poll
        ''' handler.
        ''' </summary>
        Private _CurrentBalance As Integer
        Private _CSN As String
        Private _SmartCardResult As SmartCardError.SmartCardErrorEnum

        Public Property ResidentID() As String
            Get
                Return _ResidentID
            End Get
            Set(ByVal Value As String)
                _ResidentID = Value
            End Set
        End Property

        Public Property CurrentBalance() As Integer
            Get
                Return _CurrentBalance
            End Get
            Set(ByVal Value As Integer)
                _CurrentBalance = Value
            End Set
        End Property

        Public Property CSN() As String
            Get
                Return _CSN
            End Get
            Set(ByVal Value As String)
                _CSN = Value
            End Set
        End Property

        Public Property SmartCardResult() As SmartCardError.SmartCardErrorEnum
            Get
                Return _SmartCardResult
            End Get
            Set(ByVal Value As SmartCardError.SmartCardErrorEnum)
                _SmartCardResult = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' True only when the library's presence call returns ERR_OK; any other status, or any
    ''' exception such as the library failing to load, reads as no card, which the poll timer treats
    ''' as a removal if a card was present.
    ''' </summary>
    Public Function IsCardPresent() As Boolean
        Try
            Dim MyRetValue As Integer = CardPresent()
            If MyRetValue = ERR_OK Then
                Return True
            End If
            Return False
        Catch Generic As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits a raw record into fields after appending a run of separators, so a record missing
    ''' trailing fields still produces extra empty entries instead of a shorter array, and those
    ''' padded entries read as empty strings.
    ''' </summary>
    Private Function SplitCard(ByVal CardString As String) As String()

        Dim PaddedCardString As String = CardString & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator & Field_Separator
        Return Split(PaddedCardString, Field_Separator)

    End Function

    'Card Properties.  Will throw an error if card is NOT valid, or when attempting to write a card that has not been read
    Private ReadOnly Property InstallationID() As String
        Get
            ' The same guard opens every field property: use without valid data throws "Invalid
            ' Card Data"; inside ReadCard and WriteCard the Catch turns that into GenericError,
            ' and other callers receive the exception.
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.InstallationID)
            End If
        End Get
    End Property
    Private ReadOnly Property CardType() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.CardType)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Copied into LoginPollResult and compared by WriteCard with a fresh read to detect a card
    ''' swap.
    ''' </summary>
    Public ReadOnly Property CSN() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.CSN)
            End If
        End Get
    End Property
    Private ReadOnly Property CIB() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.CIB)
            End If
        End Get
    End Property
    Private ReadOnly Property CardStatus() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.CardStatus)
            End If
        End Get
    End Property
    Private ReadOnly Property LockStatus() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.LockStatus)
            End If
        End Get
    End Property
    Private ReadOnly Property Language() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.Language)
            End If
        End Get
    End Property
    Private ReadOnly Property GroupCode() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.GroupCode)
            End If
        End Get
    End Property
    Private ReadOnly Property ExpirationYear() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.ExpirationYear)
            End If
        End Get
    End Property
    Private ReadOnly Property ExpirationMonth() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.ExpirationMonth)
            End If
        End Get
    End Property
    Private ReadOnly Property ExpirationDay() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.ExpirationDay)
            End If
        End Get
    End Property
    Private ReadOnly Property Purse1Type() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.Purse1Type)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Kept as the card's text; WriteCard compares it as a string with the balance on the card when
    ''' checking LastLoadID.
    ''' </summary>
    Public Property Balance() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.Balance)
            End If
        End Get
        Set(ByVal Value As String)
            ' OrElse keeps the conversion from running on invalid data; a non-numeric value throws
            ' from CDbl rather than with "Invalid Card Data", a negative value is refused and "0"
            ' is accepted.
            If Not _IsCardValid OrElse CDbl(Value) < 0 Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.Balance) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' PIN is the last segment of ResidentID; ResidentID's getter left-pads it to four digits.
    ''' </summary>
    Private Property PIN() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.PIN)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.PIN) = Value
            End If
        End Set
    End Property
    Private ReadOnly Property MDBCountryCode() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.MDBCountryCode)
            End If
        End Get
    End Property
    Private ReadOnly Property MDBScaleFactor() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.MDBScaleFactor)
            End If
        End Get
    End Property
    Private ReadOnly Property MDBNumDecimals() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.MDBNumDecimals)
            End If
        End Get
    End Property
    Private ReadOnly Property ISOCountryCode() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.ISOCountryCode)
            End If
        End Get
    End Property
    Private ReadOnly Property ISOCurrencyExp() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.ISOCurrencyExp)
            End If
        End Get
    End Property
    ''' <summary>
    ''' CBRDay, CBRTry and CBRCounter hold the first three segments of ResidentID; setting them here
    ''' skips the 12-digit and balance checks made by the ResidentID setter.
    ''' </summary>
    Private Property CBRCounter() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.CBRCounter)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.CBRCounter) = Value
            End If
        End Set
    End Property
    Private Property CBRDay() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.CBRDay)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.CBRDay) = Value
            End If
        End Set
    End Property
    Private Property CBRTry() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.CBRTry)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.CBRTry) = Value
            End If
        End Set
    End Property
    Private ReadOnly Property Purse1Status() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.Purse1Status)
            End If
        End Get
    End Property
    ''' <summary>
    ''' The P2 fields from here on are reset by ReadCard's purse 2 setup before its write.
    ''' </summary>
    Private Property P2ExpirationYear() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2ExpirationYear)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2ExpirationYear) = Value
            End If
        End Set
    End Property
    Private Property P2ExpirationMonth() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2ExpirationMonth)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2ExpirationMonth) = Value
            End If
        End Set
    End Property
    Private Property P2ExpirationDay() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2ExpirationDay)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2ExpirationDay) = Value
            End If
        End Set
    End Property
    Private Property P2MDBCountryCode() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2MDBCountryCode)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2MDBCountryCode) = Value
            End If
        End Set
    End Property
    Private Property P2MDBScaleFactor() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2MDBScaleFactor)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2MDBScaleFactor) = Value
            End If
        End Set
    End Property
    Private Property P2MDBNumDecimals() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2MDBNumDecimals)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2MDBNumDecimals) = Value
            End If
        End Set
    End Property
    Private Property P2ISOCountryCode() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2ISOCountryCode)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2ISOCountryCode) = Value
            End If
        End Set
    End Property
    Private Property P2ISOCurrencyExp() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2ISOCurrencyExp)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2ISOCurrencyExp) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' P2PIN holds the last four digits of LastLoadID, written by the LastLoadID setter.
    ''' </summary>
    Private Property P2PIN() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2PIN)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2PIN) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' P2CBRCounter holds digits five to eight of LastLoadID; the indexes one and two above it are
    ''' P2CBRDay and P2CBRTry, its first four digits.
    ''' </summary>
    Private Property P2CBRCounter() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2CBRCounter)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2CBRCounter) = Value
            End If
        End Set
    End Property
    Private Property P2CBRDay() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2CBRDay)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2CBRDay) = Value
            End If
        End Set
    End Property
    Private Property P2CBRTry() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.P2CBRTry)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.P2CBRTry) = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' ReadCard reads this to decide on purse 2 setup and to verify it; WriteCard sets it to "2"
    ''' before every write.
    ''' </summary>
    Private Property Purse2Type() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.Purse2Type)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.Purse2Type) = Value
            End If
        End Set
    End Property
    Private ReadOnly Property Purse2Balance() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                ' Returns 0 regardless of the card, which converts to "0", so every WriteCard
                ' writes purse 2's balance as "0".
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Twelve-digit ID kept on the card as four text segments; the getter joins them, the setter
    ''' splits a value back out, and WriteCard compares it with the ID on the card.
    ''' </summary>
    Public Property LastLoadID() As Long 'Digit stream is 12 digits, must make use of string concatenation to avoid Long errors
        Get
            'Loadid = Vendor id + ControlFile id + CBRCounter + PIN
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Dim sIntermediateResult As String
                ' Joined as P2CBRDay, P2CBRTry, P2CBRCounter, P2PIN, since P2CBRCounter + 1 and +
                ' 2 are those first two fields. Example: segments "00", "00", "0012", "3456" give
                ' "000000123456", which reads as 123456.
                sIntermediateResult = _CardStringSplit(SmartCardStructure.P2CBRCounter + 1) & _CardStringSplit(SmartCardStructure.P2CBRCounter + 2) & _CardStringSplit(SmartCardStructure.P2CBRCounter) & _CardStringSplit(SmartCardStructure.P2PIN)
                ' Assigning to the property name sets the getter's return value. CLng throws if
                ' the joined text is empty or not a number, for example when these fields are
                ' blank.
                LastLoadID = CLng(sIntermediateResult)
            End If
        End Get
        Set(ByVal Value As Long)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            ElseIf Not IsNumeric(Value) Then
                Throw New Exception("Invalid LastLoadID")
            ElseIf Value > 999999999999 Then
                Throw New Exception("LastLoadID Too Long")
            Else
                'Write Logic
                Dim s As String
                s = Value.ToString
                ' Example: 123456 becomes "000000123456", stored as "00", "00", "0012" and "3456".
                s = s.PadLeft(12, "0")

                _CardStringSplit(SmartCardStructure.P2CBRCounter + 1) = s.Substring(0, 2)
                _CardStringSplit(SmartCardStructure.P2CBRCounter + 2) = s.Substring(2, 2)
                _CardStringSplit(SmartCardStructure.P2CBRCounter) = s.Substring(4, 4)
                _CardStringSplit(SmartCardStructure.P2PIN) = s.Substring(8, 4)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Twelve digits stored in CBRDay, CBRTry, CBRCounter and PIN; the setter refuses to change the
    ''' value while the balance is positive.
    ''' </summary>
    Public Property ResidentID() As Long 'Digit stream is 12 digits, must make use of string concatenation to avoid Long errors
        Get
            'ResidentID = Installation + Week + RandomNum + PIN
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Dim sIntermediateResult As String
                'Needed to malform this as a long read instead of a comprehensive class
                sIntermediateResult = _CardStringSplit(SmartCardStructure.CBRDay) & _CardStringSplit(SmartCardStructure.CBRTry) & _CardStringSplit(SmartCardStructure.CBRCounter) & _CardStringSplit(SmartCardStructure.PIN).PadLeft(4, "0")
                ' CLng throws on empty or non-numeric text, which sends WriteCard and the poll
                ' handler into their Catch blocks.
                ResidentID = CLng(sIntermediateResult)
            End If
        End Get
        Set(ByVal Value As Long)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            ElseIf Value > 999999999999 Then
                Throw New Exception("ResidentID Too Long")
            ElseIf CDbl(Balance) > 0 AndAlso Value <> ResidentID Then
                Throw New Exception("Cannot Change ResidentID--Non-zero Card Balance")
            Else
                'Write Logic
                Dim s As String
                s = Value.ToString
                s = s.PadLeft(12, "0")

                ' Same split as LastLoadID: 10203040506 pads to "010203040506" and is stored as
                ' "01", "02", "0304" and "0506".
                _CardStringSplit(SmartCardStructure.CBRDay) = s.Substring(0, 2)
                _CardStringSplit(SmartCardStructure.CBRTry) = s.Substring(2, 2)
                _CardStringSplit(SmartCardStructure.CBRCounter) = s.Substring(4, 4)
                _CardStringSplit(SmartCardStructure.PIN) = s.Substring(8, 4)

            End If
        End Set
    End Property

    ''' <summary>
    ''' ReadCard sets this to 0 during purse 2 setup, before the write.
    ''' </summary>
    Private Property Purse2Status() As String
        Get
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                Return _CardStringSplit(SmartCardStructure.Purse2Status)
            End If
        End Get
        Set(ByVal Value As String)
            If Not _IsCardValid Then
                Throw New Exception("Invalid Card Data")
            Else
                _CardStringSplit(SmartCardStructure.Purse2Status) = Value
            End If
        End Set
    End Property
#Region "IDisposable Support"
    ' To detect redundant calls
    Private Disposed As Boolean = False
    ''' <summary>
    ''' Stops the poll timer and finalizes the native library; after the first call the Disposed
    ''' flag makes further calls do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private Sub Dispose(ByVal disposing As Boolean)
        If Not Me.Disposed Then
            If disposing Then
                If Not _PollTimer Is Nothing Then
                    ' Once stopped, a late tick fails the Enabled check in the handler and neither
                    ' polls nor restarts the timer.
                    _PollTimer.Stop()
                End If
            End If

            ' Closes the native session, so InitializeReader must run again before any later
            ' ReadCard.
            FinalizeCard()
            Me.Disposed = True
        End If
    End Sub
#End Region
End Class
