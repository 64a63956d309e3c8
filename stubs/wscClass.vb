'- STAND-IN for the WinSer32 serial control (WINSERCTRLCTRL.wscClass), an ActiveX control that
'   can't be had here, with a plain stand-in for the Tracker/prober device at the far end of each
'   port. Only the members DrataVex calls are here. The ports are in-memory lines, process-wide and
'   keyed by port number (0 is COM1). The control holds no licence key: every key code is refused
'   unless a test's own call sets AcceptKeyCodes, and until a key code is accepted the port calls fail.

Public Class wscClass

    ''' <summary>
    ''' Set only by a test's own call. While it is False, fKeyCode refuses every key code.
    ''' </summary>
    Public Shared AcceptKeyCodes As Boolean = False

    Private Shared gLines As New System.Collections.Generic.Dictionary(Of Integer, SerialLine)

    Private gbKeyAccepted As Boolean '- Key Code State of this control
    Private gsLastError As String = "" '- Reason the last call failed, for fWinError
    Private gsResult As String = "" '- Result String, read with fGetResultString

    '- One in-memory serial line, the Tracker sits at its far end
    Private Class SerialLine
        Public IsOpen As Boolean = True
        Public RxSize As Integer '- Receive queue size given to fReset
        Public Rx As String = "" '- Characters received and not yet read
        Public RxOver As Boolean '- A character was lost because the receive queue was full
        Public BaudRate As Integer
        Public DTR As Boolean
        Public RTS As Boolean
        Public Timeouts As Integer()
        Public Parity, StopBits, DataBits As Integer
        Public Device As New Tracker
    End Class

    '- The value given when the control is created; the stand-in has no window to use it for
    Public Sub New(ByVal iParent As Integer)
    End Sub

    '- For a test: the Tracker on the port last opened with that number, Nothing if none was opened
    Public Shared Function Device(ByVal iPort As Integer) As Tracker
        SyncLock gLines
            If gLines.ContainsKey(iPort) Then Return gLines(iPort).Device
        End SyncLock
        Return Nothing
    End Function

    Public Function fKeyCode(ByVal iKeyCode As Integer) As Integer
        gbKeyAccepted = AcceptKeyCodes
        If Not gbKeyAccepted Then Return Fail("Key code " & iKeyCode.ToString() & " refused: no licence key is held")
        Return 0
    End Function

    '- Opens or reopens a port with fresh settings and empty queues
    Public Function fReset(ByVal iPort As Integer, ByVal iRxSize As Integer, ByVal iTxSize As Integer) As Integer
        If Not gbKeyAccepted Then Return Fail("The key code must be set before any other call")
        If iPort < 0 Then Return Fail("Port " & iPort.ToString() & " does not exist")
        SyncLock gLines
            If gLines.ContainsKey(iPort) Then CloseLine(gLines(iPort))
            gLines(iPort) = New SerialLine With {.RxSize = iRxSize}
        End SyncLock
        Return 0
    End Function

    Public Function fDone(ByVal iPort As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        CloseLine(oLine)
        Return 0
    End Function

    Public Function fBaud(ByVal iPort As Integer, ByVal iCode As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        '- The rate table holds the codes DrataVex uses
        Select Case iCode
            Case 5
                oLine.BaudRate = 9600
            Case 6
                oLine.BaudRate = 19200
            Case Else
                Return Fail("Baud rate code " & iCode.ToString() & " is not in the rate table")
        End Select
        Return 0
    End Function

    '- "S" sets the DTR line
    Public Function fDTR(ByVal iPort As Integer, ByVal bCommand As Byte) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        If bCommand <> AscW("S"c) Then Return Fail("Unknown DTR command " & bCommand.ToString())
        oLine.DTR = True
        Return 0
    End Function

    '- "S" sets the RTS line
    Public Function fRTS(ByVal iPort As Integer, ByVal bCommand As Byte) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        If bCommand <> AscW("S"c) Then Return Fail("Unknown RTS command " & bCommand.ToString())
        oLine.RTS = True
        Return 0
    End Function

    '- The Tracker answers a set RTS line with CTS: 1 when CTS is set, 0 when not
    Public Function fCTS(ByVal iPort As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        Return If(oLine.RTS, 1, 0)
    End Function

    '- Timeouts in milliseconds; -1 is the largest value (return at once on reads)
    Public Function fSetTimeouts(ByVal iPort As Integer, ByVal iReadInterval As Integer, ByVal iReadMultiplier As Integer, ByVal iReadConstant As Integer, ByVal iWriteMultiplier As Integer, ByVal iWriteConstant As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        Dim iTimeouts As Integer() = {iReadInterval, iReadMultiplier, iReadConstant, iWriteMultiplier, iWriteConstant}
        If Array.Exists(iTimeouts, Function(i) i < -1) Then Return Fail("Timeout value out of range")
        oLine.Timeouts = iTimeouts
        Return 0
    End Function

    '- Parity 0 to 4 (none, odd, even, mark, space), stop bits 0 to 2 (1, 1.5, 2), data bits 5 to 8
    Public Function fParms(ByVal iPort As Integer, ByVal iParity As Integer, ByVal iStopBits As Integer, ByVal iDataBits As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        If iParity < 0 OrElse iParity > 4 OrElse iStopBits < 0 OrElse iStopBits > 2 OrElse iDataBits < 5 OrElse iDataBits > 8 Then
            Return Fail("Parameter out of range")
        End If
        oLine.Parity = iParity
        oLine.StopBits = iStopBits
        oLine.DataBits = iDataBits
        Return 0
    End Function

    Public Function fRxClear(ByVal iPort As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        SyncLock oLine
            oLine.Rx = ""
        End SyncLock
        Return 0
    End Function

    '- Each write reaches the device at once, so the transmit queue is always empty already
    Public Function fTxClear(ByVal iPort As Integer) As Integer
        If GetLine(iPort) Is Nothing Then Return -1
        Return 0
    End Function

    '- Status word: &H1 receive queue overflowed since the last call; the in-memory line has no
    '   overrun, parity, framing, break or full transmit queue, so their bits stay clear
    Public Function fStatus(ByVal iPort As Integer, ByRef iStatus As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        SyncLock oLine
            iStatus = If(oLine.RxOver, &H1, 0)
            oLine.RxOver = False
        End SyncLock
        Return 0
    End Function

    '- Hands iLength characters to the Tracker and queues its answer; returns the count written
    Public Function fPuts(ByVal iPort As Integer, ByVal sText As String, ByVal iLength As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        SyncLock oLine
            For Each cAnswer As Char In oLine.Device.Take(sText.Substring(0, iLength))
                If oLine.Rx.Length < oLine.RxSize Then oLine.Rx &= cAnswer Else oLine.RxOver = True
            Next
            System.Threading.Monitor.PulseAll(oLine)
        End SyncLock
        Return iLength
    End Function

    '- Waits until a character has arrived (the only event an in-memory line raises) and returns 3.
    '   The wait is a Monitor wait, so Thread.Abort ends it.
    Public Function fEvent(ByVal iPort As Integer, ByVal iEventMask As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        SyncLock oLine
            Do While oLine.IsOpen AndAlso oLine.Rx.Length = 0
                System.Threading.Monitor.Wait(oLine)
            Loop
        End SyncLock
        If Not oLine.IsOpen Then Return Fail("Port " & iPort.ToString() & " was closed")
        Return 3
    End Function

    '- Moves up to iMax received characters into the Result String; returns how many
    Public Function fGets(ByVal iPort As Integer, ByVal iMax As Integer) As Integer
        Dim oLine As SerialLine = GetLine(iPort)
        If oLine Is Nothing Then Return -1
        SyncLock oLine
            Dim iCount As Integer = Math.Min(iMax, oLine.Rx.Length)
            gsResult = oLine.Rx.Substring(0, iCount)
            oLine.Rx = oLine.Rx.Substring(iCount)
            Return iCount
        End SyncLock
    End Function

    Public Function fWinError(ByVal iMax As Integer) As Integer
        Return SetResult(gsLastError, iMax)
    End Function

    Public Function fGetResultString() As String
        Return gsResult
    End Function

    '- &H56 ("V") returns the control's version as packed hex digits: &H100 is 1.0.0
    Public Function fInfo(ByVal iCode As Integer) As Integer
        If iCode <> &H56 Then Return Fail("Unknown info code " & iCode.ToString())
        Return &H100
    End Function

    '- Puts the registration text into the Result String; returns its length
    Public Function fGetReg(ByVal iMax As Integer) As Integer
        Return SetResult(If(gbKeyAccepted, "Registered", "Unregistered"), iMax)
    End Function

    Private Function SetResult(ByVal sText As String, ByVal iMax As Integer) As Integer
        gsResult = sText.Substring(0, Math.Min(iMax, sText.Length))
        Return gsResult.Length
    End Function

    Private Function Fail(ByVal sError As String) As Integer
        gsLastError = sError
        Return -1
    End Function

    '- The open line of a port call, or Nothing with the reason left for fWinError
    Private Function GetLine(ByVal iPort As Integer) As SerialLine
        If Not gbKeyAccepted Then
            Fail("The key code must be set before any other call")
            Return Nothing
        End If
        Dim oLine As SerialLine = Nothing
        SyncLock gLines
            gLines.TryGetValue(iPort, oLine)
        End SyncLock
        If oLine Is Nothing OrElse Not oLine.IsOpen Then
            Fail("Port " & iPort.ToString() & " is not open")
            Return Nothing
        End If
        Return oLine
    End Function

    Private Shared Sub CloseLine(ByVal oLine As SerialLine)
        SyncLock oLine
            oLine.IsOpen = False
            System.Threading.Monitor.PulseAll(oLine)
        End SyncLock
    End Sub

End Class

'- STAND-IN for the Tracker/prober device: it answers "~" to each "AK~" it is sent and keeps the
'   text it received so a test can read it.
Public Class Tracker

    Private gsReceived As String = ""
    Private giAnswered As Integer '- Where the search for the next "AK~" starts

    Public ReadOnly Property Received() As String
        Get
            Return gsReceived
        End Get
    End Property

    '- Takes text sent to the device and returns its answer
    Friend Function Take(ByVal sText As String) As String
        Dim sAnswer As String = ""
        gsReceived &= sText
        Dim iAt As Integer = gsReceived.IndexOf("AK~", giAnswered)
        Do While iAt >= 0
            sAnswer &= "~"
            giAnswered = iAt + 3
            iAt = gsReceived.IndexOf("AK~", giAnswered)
        Loop
        Return sAnswer
    End Function

End Class
