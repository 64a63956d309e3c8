Public Class DrataVex

#Region "Private Variables"

    ''' <summary>
    ''' Every call in this class goes through this one control instance, including the calls made on
    ''' the background reader thread. A call that fills its Result String and the read of that string
    ''' are made together under SyncLock gwscPort, so the two threads do not take each other's text.
    ''' </summary>
    Private gwscPort As New wscClass(0) '- WINSERCTRLCTRL.wscClass
    Private gPort As Integer '- Port Number To Open
    Private gPortError As Integer '- Last Operations Response to Port
    Private gException As Exception '- General Exseption Return
    Private gErrorString As String '- Last Error String Response
    ''' <summary>
    ''' Busy flag shared by SerialInit, SerialWriteData and SerialReadData. It is a plain Boolean,
    ''' so it only keeps out calls that come after it has been set. Every error path in those
    ''' functions clears it again.
    ''' </summary>
    Private gCommumicating As Boolean = False '- Lock For Communication
    Private tReadThread As System.Threading.Thread '- Continual Thread
    ''' <summary>
    ''' Handshake flag between the reader thread and the callers. While it is True the thread does
    ''' not poll the port, and callers wait before they touch ReadBuffer.
    ''' </summary>
    Private gReadBufferInUse As Boolean '- Lock For Read Thread
    Private gbLog As Boolean '- Call to Log Errors to Data Grid
    ''' <summary>
    ''' Stays Nothing until the reader thread first appends to it. VB string concatenation treats
    ''' Nothing as an empty string, so the first append still works.
    ''' </summary>
    Private gsReadBuffer As String
    Private giReadError As SerialError
    Private gsReadErrorString As String
    Private Const giTimeoutDelay As Integer = 20 '- Amount of time in Milliseconds the Serial Read Thread Delays

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Public so the reader thread, which reaches this instance through oSelf, uses the same flag
    ''' as the callers.
    ''' </summary>
    Public Property ReadBufferInUse() As Boolean
        Get
            Return gReadBufferInUse
        End Get
        Set(ByVal bInUse As Boolean)
            gReadBufferInUse = bInUse
        End Set
    End Property

    Public Property ReadBuffer() As String
        Get
            Return gsReadBuffer
        End Get
        Set(ByVal sBuffer As String)
            gsReadBuffer = sBuffer
        End Set
    End Property

    Public Property ReadErrorString() As String
        Get
            Return gsReadErrorString
        End Get
        Set(ByVal sErrorString As String)
            gsReadErrorString = sErrorString
        End Set
    End Property

    Public Property ReadError() As SerialError
        Get
            Return giReadError
        End Get
        Set(ByVal sError As SerialError)
            giReadError = sError
        End Set
    End Property

    ''' <summary>
    ''' These values are returned by every public Serial function. None (0) is also the value a
    ''' Function returns when it leaves through Exit Function without setting a result.
    ''' </summary>
    Enum SerialError
        None = 0 '- No Serial Error, Success
        SoftwareError = 1 '- A Software Error Was Produced
        Reset = 2 '- Unable to Reset Serial Port 
        Baud = 3 '- Unable to Set Buad Rate
        DTR = 4 '- Unable to set DTR pins
        RTS = 5 '- Unable to set RTS Pins
        CTS = 6 '- Unable to set CTS Pins
        Timeout = 7 '- Unable to set Timeout Values of Serial Port
        Params = 8 '- Unable to set Parameters of Serial Port
        RxClear = 9 '- Unable to clear out Rx of Serial Port 
        TxClear = 10 '- Unable to clear out Tx of Serial Port
        Done = 11 '- Unable to close out Serial Port
        PutS = 12 '- Unable to write data out Serial Port PUTS
        GetS = 13 '- Unable to write data out Serial Port GETS
        BadKeyCode = 14 '- Invalid Key Code Sent with Serial Reset
        NoReadThread = 15 '- Unable to create thread
        Version = 16 '- Unable to Call Version Function
        ''' <summary>
        ''' Set only by SerialReadThread when fGets fails. SerialReadData hands it back to the
        ''' caller.
        ''' </summary>
        ThreadRead = 17 '- Should Never Get Here, Unknown Error Reported by 
        '                  Serial Thread Function
    End Enum

#End Region

#Region "Serial Return Codes"
    ''' <summary>
    ''' These are single-bit flags, so they can be combined with Or.
    ''' </summary>
    Public Const EV_RXCHAR As Integer = &H1 '-  Any Character received 
    Public Const EV_RXFLAG As Integer = &H2 '-  Received certain character 
    Public Const EV_TXEMPTY As Integer = &H4 '-  Transmit Queue Empty 
    Public Const EV_CTS As Integer = &H8 '-  CTS changed state 
    Public Const EV_DSR As Integer = &H10 '-  DSR changed state 
    Public Const EV_RLSD As Integer = &H20 '-  RLSD changed state 
    Public Const EV_BREAK As Integer = &H40 '-  BREAK received 
    Public Const EV_ERR As Integer = &H80 '-  Line status error occurred 
    Public Const EV_RING As Integer = &H100 '-  Ring signal detected 
    Public Const EV_PERR As Integer = &H200 '-  Printer error occured 
    Public Const EV_RX80FULL As Integer = &H400 '-  Receive buffer is 80 percent full 
    Public Const EV_EVENT1 As Integer = &H800 '-  Reserve1
    Public Const EV_EVENT2 As Integer = &H1000 '-  Reserve2
#End Region

#Region "Public Functions"

    ' - This Function Initilalizes The Serial Port To the requested Baud Rate
    '   The Serial Port is a Constant Read Process with Timeouts 
    '   of 2 Seconds

    Public Function SerialInit(ByVal iComPort As Integer, ByVal iBaudRate As Integer) As SerialError

        ' Each setup step below is checked in order, and the first one that fails returns its own
        ' SerialError. Every failure path first calls fWinError and fGetResultString so that
        ' ErrorMessage can add the control's text. It also clears gCommumicating so the next call
        ' is not refused.
        Try

            '- This is a table of Baud Rate Reference Numbers Used to set the Baud Rate
            Dim iBaudRateTable As Integer
            Dim KeyCodeReturn As Integer

            ' If another call holds the lock, Exit Function returns the default value 0, which is
            ' SerialError.None. The port is not set up in that case.
            If gCommumicating = True Then Exit Function '- Make sure were not already doing communication

            gCommumicating = True '- Lock the Commumication So only one task can use this call.

            ' The user-facing COM number is 1-based and the control's port index is 0-based. For
            ' example, COM3 gives gPort = 2.
            gPort = iComPort - 1 '- This is set to 1 less than the com port ( port1 = 0 and port2 = 1, WinSer Reference)
            gErrorString = "" '- Set initial Error Response String to Empty
            ReadError = SerialError.None '- Reset Initial Read Thread Error to No Error
            ReadBufferInUse = False '- Reset Read Thread Buffer Lock So it is not locked

            '- Set the Proper Baud Rate from Baud Rate Table
            Select Case iBaudRate
                ' Only 9600 and 19200 are mapped. Any other rate leaves iBaudRateTable at 0, and
                ' fBaud receives that 0.
                Case 9600
                    iBaudRateTable = 5
                Case 19200
                    iBaudRateTable = 6
            End Select

            '- Set the Key Code to the WinSer32 Control And Set Response 
            '   We Do This FIRST! - Reference WinSer Documentation Does not Mention that Fact.
            KeyCodeReturn = gwscPort.fKeyCode(0) '- Licensed WinSer key code (placeholder)

            '- If Returned Value is negetive then there was an error setting the KeyCode
            If KeyCodeReturn < 0 Then
                '- Report Error with WinSer Error Handler and Return Serial Error
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    ' The fKeyCode call above has to run before any other call on the control.
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.BadKeyCode '- Return with Error
            End If

            '- Reset All Serial Functions and Pins To Default Settings
            '   Reference WinSer Documentation
            gPortError = gwscPort.fReset(gPort, EV_RING, EV_RING)

            '- If Error Reset Error and Report
            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.Reset '- Return with Error
            End If

            '- Set the Baud Rate, If Error Reset Error and Report
            gPortError = gwscPort.fBaud(gPort, iBaudRateTable)

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.Baud '- Return with Error
            End If

            '- Set the value of the DTR signal line of the port, Convert return ASCII value to Bytes
            '   After that, check for errors if found Reset and Report
            gPortError = gwscPort.fDTR(gPort, System.Text.Encoding.ASCII.GetBytes("S")(0))

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.DTR '- Return with Error
            End If

            '- Set the value of the RTS signal line of the port, Convert return ASCII value to Bytes
            '   After that, check for errors if found Reset and Report
            gPortError = gwscPort.fRTS(gPort, System.Text.Encoding.ASCII.GetBytes("S")(0))

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.RTS '- Return with Error
            End If

            '- Read the CTS (Clear To Send) Status, If Error Reset Error and Report
            gPortError = gwscPort.fCTS(gPort)

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.CTS '- Return with Error
            End If

            '- Timeout Function Set the read and write timeout values, the timeout values based 
            '   on milliseconds. The values for timeout refer to the characters on the buffer. 
            '   If Error Reset Error and Report
            gPortError = gwscPort.fSetTimeouts(gPort, -1, 0, 0, 1, 2000)
            ' A negative return from the control means failure. This rule is used for every call
            ' on the control in this class.
            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.Timeout '- Return with Error
            End If

            '- Adjust Serial Parameter Settings, If Error Reset Error and Report
            '  Reference Microsoft Serial Documentation
            '          WinSer32 Reference
            gPortError = gwscPort.fParms(gPort, 0, 0, 8)

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.Params '- Return with Error
            End If

            '- Clear The Receive Buffer, If Error Reset Error and Report
            gPortError = gwscPort.fRxClear(gPort)

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.RxClear '- Return with Error
            End If

            '- Clear The Transmit Buffer, If Error Reset Error and Report
            gPortError = gwscPort.fTxClear(gPort)

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.TxClear '- Return with Error
            End If

            '- If there is a thread we stop or release it, so that we can
            '   start a new thread with the port re-initialized
            If tReadThread Is Nothing = False Then
                ' A thread that has ended cannot be restarted, so a live thread is stopped and a
                ' dead one dropped here before the new one is created.
                If tReadThread.IsAlive Then
                    tReadThread.Abort() '- Stop it so it is not left polling beside the new one
                Else
                    tReadThread = Nothing
                End If
            End If

            '- Start a contineous thread that constantly scans the read buffer
            '   If data is put in the read buffer, then it is continually taken and
            '   placed into the ReadBuffer
            '- First we need to create the thread, then we need to set the thread as
            '   a background thread so we can kill it at will, finally we must start the
            '   thread
            tReadThread = New System.Threading.Thread(AddressOf SerialReadThread)
            If tReadThread Is Nothing = False Then
                If tReadThread.IsAlive = False Then
                    ' As a background thread it does not keep the process alive once the
                    ' foreground threads have ended.
                    tReadThread.IsBackground = True
                    ' Me is passed in so the thread reads and writes this instance's buffer
                    ' properties through oSelf.
                    tReadThread.Start(Me)
                Else
                    '- Should Never Get Here
                    gErrorString = ""
                    Return SerialError.NoReadThread '- Return with Error
                End If
            Else
                '- Should Never Get Here
                gErrorString = ""
                Return SerialError.NoReadThread '- Return with Error
            End If

            '- Unlock Communication
            gCommumicating = False

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            gCommumicating = False
            gErrorString = ""
            Return SerialError.SoftwareError

        End Try

        '- If Nothing Goes Wrong Return None
        Return SerialError.None

    End Function

    ' - This Function Closes the WinSer Serial Control, Makes sure to kill the 
    '   thread that is spawned upon initialization

    Public Function SerialClose() As SerialError

        ' tReadThread is Nothing if SerialInit has not started a thread or the thread has ended.
        ' The port is closed in either case.
        Try

            '- Kill Thread

            If tReadThread Is Nothing = False Then tReadThread.Abort()

            '- Set Thread Variable to Null/Nothing

            tReadThread = Nothing

            '- Close The Serial Port

            gPortError = gwscPort.fDone(gPort)

            '- Check For Errors

            If gPortError < 0 Then
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                Return SerialError.Done '- Return with Error
            End If

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            ' Also clears the busy flag, so a failed close does not block later calls.
            gCommumicating = False
            gErrorString = ""
            Return SerialError.SoftwareError

        End Try

        '- If Nothing Goes Wrong Return None
        Return SerialError.None


    End Function

    '- This Function returns a Boolean If The port is Open or Closed

    Public Function SerialIsOpen() As Boolean

        '- Initialize Variable To Hold Status of Serial Port
        Dim iStatus As Integer

        ' Only the return code of fStatus decides the result. The status word in iStatus is
        ' ignored here.
        Try

            '- Check To Make Sure Serial Object exists and is not equal to null
            If gwscPort Is Nothing = False Then

                '- Gets the status of the COM port, returns the status as a value indicating 
                '   "true" (port already open) or "false" (port is not open currently). Also if
                '   an error code < 0, then something went wrong
                gPortError = gwscPort.fStatus(gPort, iStatus)
                '- If error then port is either not open or is unreachable via current port
                '   number
                Return gPortError >= 0

            End If

        Catch MyException As Exception
            Return False
        End Try

        Return False
    End Function

    ' - This Function Returns if the Serial Port Status System has any Errors or 
    '   problems with the communication to the Serial Port

    Public Function SerialStatus(ByRef bRxOver As Boolean, ByRef bOverRun As Boolean, ByRef bParity As Boolean, ByRef bFrame As Boolean, ByRef bBreak As Boolean, ByRef bTxFull As Boolean) As Boolean

        '- Initialize Variable To Hold Status of Serial Port
        Dim iStatus As Integer

        Try

            '- Gets the status of the port, returns the status as a value indicating "true" 
            '   (port already open) or "false" (port is not open currently)
            gPortError = gwscPort.fStatus(gPort, iStatus)

            ' Each output flag is one bit of the status word: &H1, &H2, &H4, &H8, &H10 and &H100.
            ' The flags are set from iStatus even when fStatus reported an error.
            bRxOver = (iStatus And &H1) <> 0
            bOverRun = (iStatus And &H2) <> 0
            bParity = (iStatus And &H4) <> 0
            bFrame = (iStatus And &H8) <> 0
            bBreak = (iStatus And &H10) <> 0
            bTxFull = (iStatus And &H100) <> 0

            '- If error then port is either not open or is unreachable via current port
            '   number
            Return gPortError >= 0

        Catch MyException As Exception
            Return False
        End Try

        Return False
    End Function

    ' - This Function Outputs Data to the Serial Port

    Public Function SerialWriteData(ByVal sData As String) As SerialError

        Try

            '- Make Sure Were Not Already Doing Communication
            If gCommumicating Then

                '- Let user know we are busy
                gErrorString = ""
                ' When the port is busy, nothing is written, but the call still returns None.
                Return SerialError.None

            End If

            '- Lock the Commumication So only one task can use this call.
            gCommumicating = True

            '- Puts a string to the port pointed to by the port variable.
            gPortError = gwscPort.fPuts(gPort, sData, sData.Length())
            ' The write is logged whether or not fPuts succeeded.
            LogAdd("Write [" & sData & "]")

            '- Since error codes are negitive numbers, Check for Errors
            If gPortError < 0 Then

                '- Retrieve Error Reason
                SyncLock gwscPort
                    gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                    gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                End SyncLock
                gCommumicating = False '- Unlock Communication
                Return SerialError.PutS '- Return with Error

            End If

            '- Unlock Communication
            gCommumicating = False

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            gCommumicating = False
            gErrorString = ""
            Return SerialError.SoftwareError

        End Try

        '- If Nothing Goes Wrong Return None
        gErrorString = ""
        Return SerialError.None

    End Function

    ' - This Function Retrieves whats in the Hardware Constant Read Buffer 
    '   and Returns back to main program 

    Public Function SerialReadData(ByRef sData As String, ByVal iLength As Integer, ByRef sLog As String, ByVal iMillisecondTimeout As Integer) As SerialError

        Try

            '- Set Outpost variables to empty
            sData = ""
            ' The out parameters are cleared before any early return, so the caller never sees the
            ' previous call's data.
            sLog = ""

            '- If No Exceptions Make Sure Data Is Actually Being Requested
            If iLength = 0 Then Return SerialError.None '- Giving Us Nothing, Take Nothing

            '- Make Sure Were Not Already Doing communication
            If gCommumicating Then

                ' This branch returns None with empty sData.
                LogAdd("Communication In Use") '- Already Doing Something
                Return SerialError.None

            End If

            '- Lock the Commumication So only one task can use this call.
            gCommumicating = True

            '- Check to make sure the read thread is running, it should be
            If tReadThread Is Nothing = False Then

                '- Make sure the thread is still alive
                If tReadThread.IsAlive = False Then

                    LogAdd("Thread Dead")
                    gCommumicating = False
                    Return SerialError.NoReadThread

                End If

            Else

                LogAdd("No Thread")
                gCommumicating = False
                Return SerialError.NoReadThread

            End If

            ' The time counted here is the sum of the sleeps only. Time spent inside the calls is
            ' not counted, so the real wait is longer than iMillisecondTimeout.
            Dim iMilliSeconds As Integer '- Counts how many milliseconds the Timed Task has elapsed
            Dim bTimedOut As Boolean = False '- Holds Time Out Interrupt
            Dim bDone As Boolean = False '- Holds Whether Expected Data Return has been found
            Dim i, ii As Integer '- Used for Logging

            iMilliSeconds = 0 '- Reset MilliSeconds
            bTimedOut = False '- Reset TimeOut
            bDone = False '- Reset Done
            i = 0 '- Reset the Loop Counter
            ii = 0

            'ReadBuffer Scan Loop! If timed out or if data is available
            'we will exit out of loop.
            Do

                '- Count the passes through this loop for logging
                i = i + 1
                ' ii counts the waits in the current pass only. It is reset on every pass and used
                ' only in the log lines.
                ii = 0
                '- Wait while the Serial Read Thread has ReadBufferInUse, the time out will
                '   cause us to exit the loop anyway.
                Do Until ReadBufferInUse = False Or bTimedOut = True

                    ' Each wait on the thread's lock adds 20 ms to the total, against the same
                    ' limit as the idle steps below.
                    ii = ii + 1

                    '- Sleep a Step, so the other code (Serial Thread) gets a Chance to unlock ReadBufferInUse
                    System.Threading.Thread.Sleep(giTimeoutDelay)
                    iMilliSeconds = iMilliSeconds + giTimeoutDelay

                    '- If Total Time is More than maximum time we need to stop trying so exit the do loop
                    If iMilliSeconds >= iMillisecondTimeout Then

                        '- Set Timeout Flag
                        bTimedOut = True

                    End If

                Loop

                '- Verify We did not TimeOut, Meaning ReadBufferInUse Went to False and did not stay
                '   Permententally in a Lock Mode
                If bTimedOut = False Then

                    If Not ReadBuffer Is Nothing Then

                        ' The buffer is taken and cleared under SyncLock Me, which the reader
                        ' thread's append also takes, so no append falls between the two.
                        If ReadBuffer.Length > 0 Then

                            SyncLock Me
                                '- Need to Set ReadBufferInUse because if we read in buffer then
                                '   Serial Read Thread will continue to write to ReadBuffer
                                ReadBufferInUse = True

                                '- Read Data Has Come In, So Lets Read it for a while and collect all the data
                                '   then push it back to ReadData
                                sData = sData & ReadBuffer

                                '- We must reset the ReadBuffer after fetching from it
                                ReadBuffer = ""
                                ReadBufferInUse = False
                            End SyncLock

                            ' A read error from the thread is checked only after some data has
                            ' been taken. The error is cleared before it is returned, so it is
                            ' reported once.
                            If ReadError <> SerialError.None Then
                                Dim eReadError As SerialError = ReadError
                                ReadError = SerialError.None
                                LogAdd("ReadBuffer Error " & ReadErrorString & " " & i.ToString & " " & ii.ToString)
                                gCommumicating = False
                                Return eReadError
                            End If

                            '- Because this is controlled by calling functions, allow the 
                            '   caller of this function to decided how many bytes the return
                            '   must be before we exit
                            If iLength = -1 Then
                                'do nothing
                            ElseIf iLength > 0 Then
                                ' iLength = -1 collects until the timeout. A positive iLength
                                ' stops as soon as at least that many characters are held, and the
                                ' result may be longer than iLength. A negative iLength other than
                                ' -1 never sets bDone, so the call ends with Timeout.
                                If sData.Length >= iLength Then
                                    bDone = True
                                End If
                            End If

                        End If

                    End If

                    LogAdd("ReadBuffer [" & sData & "] " & i.ToString & " " & ii.ToString)

                    '- If the Data is not done being collected wait a quick 5 milliseconds
                    '   before continuing to check for data
                    If bDone = False Then

                        '   Sleep a Step, so the other code gets a Chance
                        System.Threading.Thread.Sleep(5)
                        'Now we have waited 5 ms, lets increment the counter
                        iMilliSeconds = iMilliSeconds + 5

                        ' For example, with a timeout of 2000 and no lock waits, there are at most
                        ' 400 idle steps of 5 ms.
                        If iMilliSeconds >= iMillisecondTimeout Then
                            ' With iLength = -1, running out of time counts as a normal finish and
                            ' returns None with whatever has arrived.
                            If iLength = -1 Then
                                bDone = True
                            Else
                                bTimedOut = True
                            End If
                        End If

                    End If

                End If

            Loop Until bDone = True Or bTimedOut = True

            '- Check to make sure we did not timeout or if we got back all the data and
            ' exit this loop if so
            If bDone = True Then

                LogAdd("ReadBuffer Done " & i.ToString & " " & ii.ToString)
                gCommumicating = False
                Return SerialError.None

            ElseIf bTimedOut = True Then

                LogAdd("ReadBuffer Timeout " & i.ToString & " " & ii.ToString)
                gCommumicating = False
                Return SerialError.Timeout

            Else

                bDone = False
                gCommumicating = False

            End If

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            gCommumicating = False
            ReadBufferInUse = False
            LogAdd("Exception Error : " & vbNewLine & MyException.Message & vbNewLine & MyException.StackTrace)
            Return SerialError.SoftwareError

        End Try

        gCommumicating = False
        Return SerialError.None

    End Function

    '- This function Searches all available com ports, and if it
    '   finds a Tracker on the com port (it send an EN then AK~ then 
    '   looks for a ~) then it returns back that port as the return from the
    '   the function.

    Public Function SerialFindProber(ByVal iBaudRate As Integer, ByRef iPortNumber As Integer, ByRef sLog As String) As SerialError

        ' iPortNumber stays 0 unless a port answers. The function still returns None when no port
        ' answers, so callers must check iPortNumber.
        iPortNumber = 0
        sLog = ""        'Initialize Outputs

        Try

            'Get Current Valid Port Numbers
            Dim sComPortList As String() = System.IO.Ports.SerialPort.GetPortNames()

            ' Closes any port and reader thread left from earlier use before the first candidate
            ' is opened.
            SerialClose() 'Special put to make sure Nothing is Commumicating and Close Port

            Dim sComPort As String
            Dim eError As SerialError
            For Each sComPort In sComPortList

                ' A failure on one port is swallowed so the scan moves on to the next name.
                Try 'Prevent termination if func fails

                    'Add Header Stuff to Log
                    sLog &= Now.ToLongTimeString & vbNewLine & "Checking " & sComPort & vbNewLine

                    'Open Up that Port for Checking, search based on incoming numbers from sComPortList
                    eError = SerialInit(CInt(Val(sComPort.Substring(3))), iBaudRate)

                    ' The number is taken from the text after the first three characters of the
                    ' name. For example, "COM12" gives 12.
                    If eError = SerialError.None Then

                        sLog &= Now.ToLongTimeString & vbNewLine & "Sending EN " & sComPort & vbNewLine

                        eError = SerialWriteData("EN ")

                        If eError = SerialError.None Then

                            SerialClearWriteBuffer()

                            SerialClearReadBuffer()

                            sLog &= Now.ToLongTimeString & vbNewLine & "Sending AK~ " & sComPort & vbNewLine

                            eError = SerialWriteData("AK~ ")

                            If eError = SerialError.None Then

                                Dim sData As String = ""
                                Dim sLogData As String = ""

                                ' Waits up to 2000 ms for at least one character after the AK~
                                ' probe.
                                eError = SerialReadData(sData, 1, sLogData, 2000)

                                sLog &= Now.ToLongTimeString & vbNewLine & "[" & sData & "] " & sLogData

                                If eError = SerialError.None Then

                                    ' The whole reply must be exactly "~". Extra characters in the
                                    ' same read do not match.
                                    If sData = "~" Then

                                        iPortNumber = CInt(Val(sComPort.Substring(3)))  'Find where number starts find length and convert to integer

                                        sLog &= Now.ToLongTimeString & vbNewLine & "Sending EY " & sComPort & vbNewLine
                                        eError = SerialWriteData("EY ")

                                        If eError = SerialError.None Then

                                            SerialClearWriteBuffer()

                                            SerialClearReadBuffer()

                                            'This closes port communication so when shutdown with log the last
                                            '   command is not remembered.
                                            eError = SerialClose()

                                            If eError = SerialError.None Then
                                                Exit For  '---- Exit Loop After Success
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                Catch MyException As Exception
                    '- by pass exception
                End Try

                SerialClose() 'Close this port before the next one is tried

            Next 'sComPort 

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            Return SerialError.SoftwareError

        End Try

        ' Reached both after a match and after all ports have been tried without one.
        Return SerialError.None

    End Function

    '- This function clears out the Serial Port Transmit Buffer
    Public Function SerialClearWriteBuffer() As SerialError

        ' Returns TxClear both when the clear fails and when the port is not open. gErrorString
        ' tells the two apart.
        Try

            '- Clear Output Buffer To Ensure That Port is Setup Correctly
            If SerialIsOpen() Then

                gPortError = gwscPort.fTxClear(gPort)

                If gPortError < 0 Then
                    SyncLock gwscPort
                        gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                        gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                    End SyncLock
                    gCommumicating = False '- Unlock Communication
                    Return SerialError.TxClear '- Return with Error
                End If

            Else

                gErrorString = "Port Not Open"
                Return SerialError.TxClear '- Return with Error

            End If

            Return SerialError.None

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            Return SerialError.SoftwareError

        End Try

    End Function

    '- This function clears out the Serial Port Receive Buffer

    Public Function SerialClearReadBuffer() As SerialError

        Try

            '- Clear The Receive Buffer, If Error Reset Error and Report
            If SerialIsOpen() Then

                gPortError = gwscPort.fRxClear(gPort)
                If gPortError < 0 Then
                    SyncLock gwscPort
                        gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                        gErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                    End SyncLock
                    gCommumicating = False '- Unlock Communication
                    Return SerialError.RxClear '- Return with Error
                End If

                ' Also empties the text the reader thread has already collected. The result of
                ' that step is not checked.
                SerialClearReadMemory(200)

                Return SerialError.None

            Else

                ' A closed port is reported as RxClear even though no clear was attempted.
                Return SerialError.RxClear    '- No Real Error, just not open

            End If

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            Return SerialError.SoftwareError

        End Try

    End Function

    Public Function SerialSendFile(ByVal sFilePath As String, ByRef sLog As String) As SerialError

        Dim fs As IO.FileStream = Nothing '- Closed in Finally, however the send ends

        Try

            ' The file is read and sent in chunks of at most 128 bytes. For example, a 300-byte
            ' file is sent as 128, 128 and 44 bytes.
            fs = IO.File.OpenRead(sFilePath)
            Dim lLength As Integer = CInt(fs.Length)
            ' VB array bounds are inclusive, so this array holds lLength + 1 bytes. Each chunk is
            ' read into the array at its own offset.
            Dim bbuf(lLength) As Byte
            Dim Count As Integer
            Dim Position As Integer
            Dim ReadSize As Integer
            Dim sData As String
            Dim eError As SerialError

            Count = 0
            Position = 0
            sLog = ""

            sLog &= Now.ToLongTimeString & vbNewLine & "Writing File: " & sFilePath & vbNewLine

            sLog &= Now.ToLongTimeString & vbNewLine & "File Size " & lLength.ToString & vbNewLine

            'Start Piece Mealing Bytes out of file
            Do

                ' An empty file gives ReadSize 0. One empty string is then written, and the loop
                ' ends after that one pass.
                If (lLength - Position) >= 128 Then
                    ReadSize = 128
                Else
                    ReadSize = lLength - Position
                End If

                Count = fs.Read(bbuf, Position, ReadSize)

                sLog &= Now.ToLongTimeString & vbNewLine & "Bytes Read " & Position.ToString & " Count " & Count.ToString & vbNewLine

                ' The ASCII decoder replaces each byte above &H7F with "?", so binary content is
                ' not sent unchanged.
                sData = System.Text.Encoding.ASCII.GetString(bbuf, Position, Count)

                sLog &= Now.ToLongTimeString & vbNewLine & "Write " & Count.ToString & " Characters [" & sData & "]" & vbNewLine

                eError = SerialWriteData(sData)

                ' The first chunk that fails to write stops the send. The chunks before it have
                ' already gone out.
                If eError <> SerialError.None Then

                    Return eError

                End If

                ' The loop advances by the count actually read, not by the size that was
                ' requested.
                Position = Position + Count 'Move the pointer for next read

            Loop While Position < lLength 'so all done reading

            sLog &= Now.ToLongTimeString & vbNewLine & "Total Bytes Written: " & Position.ToString & vbNewLine

            Return SerialError.None

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            Return SerialError.SoftwareError

        Finally

            If fs Is Nothing = False Then fs.Close()

        End Try

    End Function

    Public Function SerialGetVersion(ByRef sVersion As String) As SerialError

        Try

            Dim sFirmwareVersion As String = ""
            Dim iFirmwareInfo As Integer
            Dim sMonth As String
            Dim sDay As String
            Dim sYear As String
            Dim sReason As String

            'Basically Version is defined in Microchip in this format, MMDDYYYYVV.VVv where VV.VV is
            ' version 6 digits long and a lowercase character 'v'. BCD must be used because version and
            ' release can go above 10. 0x10 would be version 1.0.  They send the year, day and month as
            ' a hexidecimal value to the prober (think of it as BCD*, they call it BCD).  The last version
            ' number is a binary number (can expand to 31).

            iFirmwareInfo = gwscPort.fInfo(&H56)
            ' Only the lowest three hex digits of the returned value are used, each as one hex
            ' digit: the lowest for sYear, the next for sDay, and the third for sMonth. For
            ' example, &H123 gives "1.2.3".
            sYear = Hex(&HF And iFirmwareInfo)
            iFirmwareInfo = iFirmwareInfo \ 16
            'The firmware is encoded by Year Month Day Ver Revision
            'BCD encodes 2 decimals, 3 hex numbers are needed
            sDay = Hex(&HF And iFirmwareInfo)
            iFirmwareInfo = iFirmwareInfo \ 16
            sMonth = Hex(&HF And iFirmwareInfo)
            sFirmwareVersion = sMonth & "." & sDay & "." & sYear

            SyncLock gwscPort
                gPortError = gwscPort.fGetReg(EV_RING) '- Get Reason For READ (empty)

                ' Only a positive return is taken as success. Zero returns the Version error, just as
                ' a negative value does.
                If gPortError > 0 Then
                    sReason = gwscPort.fGetResultString()
                    sFirmwareVersion = sFirmwareVersion & " " & "RC: " & sReason.Trim()
                Else
                    Return SerialError.Version '- Return with Error
                End If
            End SyncLock

            sVersion = sFirmwareVersion

            LogAdd("[" & sVersion & "]")

            Return SerialError.None

        Catch MyException As Exception

            '- General Exception Handling
            gException = MyException
            Return SerialError.SoftwareError

        End Try

    End Function

    '- Function To Decypher Error Message
    Public Function ErrorMessage(ByVal seError As SerialError) As String

        Try

            Dim sMessage As String
            ' gPortError and gErrorString hold whatever the last call that set them left there,
            ' which may not be the call that produced seError.
            sMessage = " - Serial Port Error Code: " & gPortError.ToString() & " " & gErrorString

            Select Case seError

                Case SerialError.None
                    Return "No Serial Error"
                Case SerialError.SoftwareError
                    ' This text uses gException, which is set only in the Catch blocks that return
                    ' SoftwareError.
                    Return "Serial Software Error - Exception Error: " & gException.Message & " - " & gException.StackTrace
                Case SerialError.Reset
                    Return "Serial Reset Error" & sMessage
                Case SerialError.Baud
                    Return "Serial Baud Error" & sMessage
                Case SerialError.DTR
                    Return "Serial DTR Error" & sMessage
                Case SerialError.RTS
                    Return "Serial RTS Error" & sMessage
                Case SerialError.CTS
                    Return "Serial CTS Error" & sMessage
                Case SerialError.Timeout
                    Return "Serial Timeout Error" & sMessage
                Case SerialError.Params
                    Return "Serial Parameters Error" & sMessage
                Case SerialError.RxClear
                    Return "Serial Rx Clear Error" & sMessage
                Case SerialError.TxClear
                    Return "Serial Tx Clear Error" & sMessage
                Case SerialError.Done
                    Return "Serial Done Error" & sMessage
                Case SerialError.PutS
                    Return "Serial Write String Error" & sMessage
                Case SerialError.GetS
                    Return "Serial Get String Error" & sMessage
                Case SerialError.BadKeyCode
                    Return "The Serial Key is Invalid" & sMessage
                Case SerialError.NoReadThread
                    Return "Unable to create Serial Read Thread" & sMessage
                Case SerialError.Version
                    Return "Unable to Query Version" & sMessage
                Case SerialError.ThreadRead
                    Return "Unable Read Serial Thread " & sMessage
                Case Else
                    Return "Invalid Error Code" & sMessage
            End Select

        Catch mye As Exception

            Return mye.Message & " - " & mye.StackTrace

        End Try

    End Function

#End Region

#Region "Private Function"

    '- This function Reads data from the serial port continuously if there is any in the
    '   receive buffer.  It should be called as a seperate thread.  This function assumes
    '   single byte at a time recepies

    Private Sub SerialReadThread(ByVal oObject As Object)

        ' Holds the raw return codes from the control, not SerialError values.
        Dim eError As Integer
        Dim oSelf As DrataVex = DirectCast(oObject, DrataVex)

        Try

            ' The loop only ends through an exception. SerialClose's Abort raises one, and the
            ' Catch below runs before the thread ends.
            Do '- Continue while we keep running

                '- Allow for the calling function to make sure that we are not trying to
                '   read data while the data has not been rettrieved by the caller of
                '   the GetsDataFunciton (IE; other routnes need to empty out the buffer
                '   before this can continue to add data.

                If oSelf.ReadBufferInUse = False Then
                    '- Check to see if port if open, Function returns the following numbers
                    '   EV_RXCHAR = 1; Read the value Of the DLE_Received property / 3 for
                    '   data returned true
                    eError = gwscPort.fEvent(gPort, EV_RXCHAR)
                    '   Not Sure Why Reference to Doc states (EV_RXCHAR)
                    If eError = 3 Then
                        '- Get the received data string from the port and return 
                        '   Number of Character Read
                        ' Changed 5/31/10 from Carriage Delim to RING if this causes problems
                        ' dont forget to change detail that says EV_RING back to End of Line
                        ' Still unsure why it keeps sending RING but it does.
                        ' Change is aimed to send all.  I doubt that a full buffer read would be a problem
                        ' but it is possible.  System does not use carriage delim.  Leave ICOMP though as
                        ' it was.
                        ' fGets and the read of its Result String are made under SyncLock gwscPort,
                        ' as each caller's call that fills that string and its read are.
                        SyncLock gwscPort
                            eError = gwscPort.fGets(gPort, EV_RING)
                            If eError < 0 Then
                                '- Retrieve Error Reason
                                gwscPort.fWinError(&H80) '- Reference WinSer Documentation
                                ' The thread does not stop on a read error. It records the error for
                                ' SerialReadData and keeps polling.
                                oSelf.ReadError = SerialError.ThreadRead
                                oSelf.ReadErrorString = gwscPort.fGetResultString() '- Set the String for Error Reporting
                            ElseIf eError > 0 Then
                                Dim sData As String
                                sData = gwscPort.fGetResultString()
                                '- Check to see if Got something, we ask for a byte at a time
                                '   so everytime we get something it needs to go on the buffer
                                If sData <> "" Then
                                    ' The flag is set around the append so that a caller which sees it
                                    ' set will wait. The append is made under SyncLock oSelf, which the
                                    ' callers also take to read and clear the buffer.
                                    SyncLock oSelf
                                        oSelf.ReadBufferInUse = True
                                        oSelf.ReadBuffer &= sData
                                        oSelf.ReadBufferInUse = False
                                    End SyncLock
                                    sData = ""
                                End If
                            End If
                        End SyncLock
                    End If
                End If

            Loop

        Catch mye As Exception
            ' Clears the flag so a caller waiting on it is not left blocked until its own timeout.
            oSelf.ReadBufferInUse = False
            ' Clearing the field lets the next SerialInit create a new thread. SerialReadData then
            ' reports NoReadThread until that happens. Only this thread is cleared: SerialInit may
            ' already have stored a new thread in the field.
            System.Threading.Interlocked.CompareExchange(tReadThread, Nothing, System.Threading.Thread.CurrentThread)
        End Try
    End Sub

    '- This Function inititializes the variable for holding data which is being obtained
    '   by the SerialReadThread

    Private Function SerialClearReadMemory(ByVal iMillisecondTimeout As Integer) As SerialError

        Try

            '- Ensure thread for reading exists and is alive

            If tReadThread Is Nothing = False Then
                If tReadThread.IsAlive Then

                    ' For example, a timeout of 200 allows at most 100 waits of 2 ms before
                    ' Timeout is returned.
                    Dim iMilliSeconds As Integer 'Counts how many milliseconds the Timed Task has elapsed
                    Dim bTimedOut As Boolean 'Holds Time Out Interrupt

                    'Check to Makes sure nothing is Reading Currently,
                    'Result modifies program logic,
                    'Either determine if it is OK to write out to port or put out to Buffer

                    iMilliSeconds = 0
                    bTimedOut = False

                    'ReadBuffer Scan Loop! If timed out or if data is available
                    'we will exit out of loop.
                    Do Until ReadBufferInUse = False Or bTimedOut = True
                        'Sleep a Step, so the other code gets a Chance
                        System.Threading.Thread.Sleep(2)
                        iMilliSeconds = iMilliSeconds + 2
                        'If Total Time is More than maximum time we need to stop trying
                        If iMilliSeconds >= iMillisecondTimeout Then
                            'Set Timeout Flag
                            bTimedOut = True
                        End If
                    Loop

                    If bTimedOut = False Then  '-- ReadData is not in use, we are OFF TimeOut

                        ' The clear is made under SyncLock Me, as the reader thread's append is,
                        ' so the two do not happen at the same moment.
                        SyncLock Me
                            ReadBufferInUse = True
                            ReadBuffer = ""
                            ReadBufferInUse = False
                        End SyncLock

                        Return SerialError.None

                    Else 'Timed Out Error, Could not read in time

                        Return SerialError.Timeout

                    End If


                Else  'If thread is not alive something went wrong, raise new error

                    Return SerialError.NoReadThread

                End If

            Else  'If thread does not exist, raise another new error

                Return SerialError.NoReadThread

            End If

        Catch MyException As Exception

            '- General Exception Handling
            ReadBufferInUse = False
            gException = MyException
            Return SerialError.SoftwareError

        End Try

    End Function

    ' - This function Enables Logging to a \logs\WorkstationLog.txt File
    '- This function outputs the error log to the text box if logging has been specified

    Private Sub LogAdd(ByVal sLog As String)

        '- Check to see if Logging is Enabled, if not return

        If gbLog = False Then Exit Sub

        ' A TextBox passed to the constructor takes priority. The file is only written when there
        ' is no TextBox.
        Dim sw As System.IO.StreamWriter

        If gtxtParent Is Nothing = False Then

            gtxtParent.AppendText(Now.ToLongTimeString & vbNewLine & sLog & vbNewLine)

            ' Update repaints the box straight away, so log lines show up during the blocking wait
            ' loops.
            gtxtParent.Update()

        Else

            ' The file is opened in append mode and closed on every call, so each line is written
            ' out on its own.
            sw = New System.IO.StreamWriter("c:\Logs\WorkstationLog.txt", True)

            sw.WriteLine(Now.ToLongTimeString & "(" & Now.Millisecond & ") : " & sLog)

            sw.Flush()

            sw.Close()

            sw = Nothing

        End If

    End Sub

#End Region

#Region "Constructor"

    ''' <summary>
    ''' May be Nothing. In that case LogAdd writes to the log file instead.
    ''' </summary>
    Private gtxtParent As System.Windows.Forms.TextBox

    Public Sub New(ByVal txtParent As System.Windows.Forms.TextBox, ByVal bLog As Boolean)

        gtxtParent = txtParent
        ' When bLog is False, LogAdd returns at once, and no log text is produced anywhere.
        gbLog = bLog

    End Sub

#End Region

End Class
