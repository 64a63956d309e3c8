'- DrataVex through the WinSer32 stand-in in stubs/. The tests share the stand-in's process-wide
'   ports and its licence switch, so they stay in this one class and run one after another; each
'   test that needs the licence sets the switch itself, and each uses its own COM number.

Public Class DrataVexTests

    ''' <summary>
    ''' Sets the shared licence switch before building the object, because wscClass.fKeyCode copies
    ''' AcceptKeyCodes at the moment it is called, and a refused key makes every later port call on
    ''' that control fail.
    ''' </summary>
    Private Function Licensed() As DrataVex
        wscClass.AcceptKeyCodes = True
        Return New DrataVex(Nothing, False)
    End Function

    ''' <summary>
    ''' Tracker answers each "AK~" it receives with one "~", so a read of length 1 with a 2000 ms
    ''' limit should return exactly that character.
    ''' </summary>
    Private Function ReadAnswer(ByVal oSerial As DrataVex) As String
        Dim sData As String = "", sLog As String = ""
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialWriteData("AK~ "))
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialReadData(sData, 1, sLog, 2000))
        Return sData
    End Function

    <Fact>
    Public Sub SerialInit_RefusesTheKeyCodeByDefault()
        ' The switch is shared by the whole process, so a test that ran earlier may have left it
        ' True. It must be reset here.
        wscClass.AcceptKeyCodes = False
        Dim oSerial As New DrataVex(Nothing, False)
        Dim eError As DrataVex.SerialError = oSerial.SerialInit(3, 9600)
        Assert.Equal(DrataVex.SerialError.BadKeyCode, eError)
        ' The message is expected to carry the refusal text that wscClass left for fWinError,
        ' after its own fixed opening.
        Assert.StartsWith("The Serial Key is Invalid", oSerial.ErrorMessage(eError))
        Assert.Contains("refused", oSerial.ErrorMessage(eError))
        Assert.False(oSerial.SerialIsOpen())
    End Sub

    <Fact>
    Public Sub SerialInit_OpensAtBothRatesAndReadsTheAnswer()
        Dim oSerial As DrataVex = Licensed()
        ' 9600 and 19200 are the only rates in fBaud's table, as codes 5 and 6. The loop closes
        ' the port each round before opening it again.
        For Each iBaud As Integer In {9600, 19200}
            Assert.Equal(DrataVex.SerialError.None, oSerial.SerialInit(3, iBaud))
            Assert.True(oSerial.SerialIsOpen())
            Assert.Equal("~", ReadAnswer(oSerial))
            Assert.Equal(DrataVex.SerialError.None, oSerial.SerialClose())
            Assert.False(oSerial.SerialIsOpen())
        Next
    End Sub

    <Fact>
    Public Sub SerialInit_ReportsNoPortAndUnknownRate()
        Dim oSerial As DrataVex = Licensed()
        ' COM 0 becomes port -1, which fReset rejects with "does not exist". COM n goes to port
        ' n-1, as with COM 7 and Device(6) further down.
        Assert.Equal(DrataVex.SerialError.Reset, oSerial.SerialInit(0, 9600))
        Assert.Contains("does not exist", oSerial.ErrorMessage(DrataVex.SerialError.Reset))
        ' 4800 has no code in fBaud's rate table, so the call returns Baud, and the message
        ' carries the "rate table" text.
        Assert.Equal(DrataVex.SerialError.Baud, oSerial.SerialInit(4, 4800))
        Assert.Contains("rate table", oSerial.ErrorMessage(DrataVex.SerialError.Baud))
    End Sub

    <Fact>
    Public Sub SerialClose_ClosesThePortAlsoWithoutAReaderThread()
        Dim oSerial As DrataVex = Licensed()
        ' fReset has already opened the line before fBaud fails on 4800. That leaves the port
        ' open, and SerialClose must still close it even though no reader thread was started.
        Assert.Equal(DrataVex.SerialError.Baud, oSerial.SerialInit(9, 4800))
        Assert.True(oSerial.SerialIsOpen())
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialClose())
        Assert.False(oSerial.SerialIsOpen())
    End Sub

    <Fact>
    Public Sub SerialInit_AgainOrAfterCloseLeavesOneLiveReaderThread()
        Dim oSerial As DrataVex = Licensed()
        ' The private field is read by its name, so renaming tReadThread in DrataVex breaks this
        ' test.
        Dim fiReadThread As System.Reflection.FieldInfo = GetType(DrataVex).GetField("tReadThread", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialInit(5, 9600))
        Dim tFirst As System.Threading.Thread = fiReadThread.GetValue(oSerial)
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialInit(5, 9600))
        ' Calling SerialInit a second time reopens the line. The test requires the first reader
        ' thread to have ended within one second of that call.
        Assert.True(tFirst.Join(1000))
        For iRound As Integer = 1 To 10
            Assert.Equal(DrataVex.SerialError.None, oSerial.SerialClose())
            Assert.Equal(DrataVex.SerialError.None, oSerial.SerialInit(5, 9600))
            Assert.Equal("~", ReadAnswer(oSerial))
        Next
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialClose())
    End Sub

    <Fact>
    Public Sub SerialStatus_ClearOnAnOpenPortFalseOnAClosedOne()
        Dim oSerial As DrataVex = Licensed()
        Dim bRxOver, bOverRun, bParity, bFrame, bBreak, bTxFull As Boolean
        ' No port is open yet, so the call is expected to return False.
        Assert.False(oSerial.SerialStatus(bRxOver, bOverRun, bParity, bFrame, bBreak, bTxFull))
        oSerial.SerialInit(6, 9600)
        Assert.True(oSerial.SerialStatus(bRxOver, bOverRun, bParity, bFrame, bBreak, bTxFull))
        ' fStatus only ever reports the receive-overflow bit, and nothing has been sent, so every
        ' flag is expected clear.
        Assert.False(bRxOver Or bOverRun Or bParity Or bFrame Or bBreak Or bTxFull)
        oSerial.SerialClose()
    End Sub

    <Fact>
    Public Sub SerialWriteData_ReachesTheDeviceOrReportsPutS()
        Dim oSerial As DrataVex = Licensed()
        oSerial.SerialInit(7, 19200)
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialWriteData("EN "))
        ' Received keeps the exact text that fPuts handed over, including the trailing space.
        Assert.Equal("EN ", wscClass.Device(6).Received)
        oSerial.SerialClose()
        ' After the close, GetLine fails with "Port 6 is not open", so the write reports PutS
        ' together with that text.
        Assert.Equal(DrataVex.SerialError.PutS, oSerial.SerialWriteData("EN "))
        Assert.Contains("not open", oSerial.ErrorMessage(DrataVex.SerialError.PutS))
    End Sub

    <Fact>
    Public Sub SerialReadData_ByLengthUntilTimeoutAndWithoutThread()
        Dim oSerial As DrataVex = Licensed()
        Dim sData As String = "", sLog As String = ""
        ' Without SerialInit no reader thread exists, so the read fails at once instead of waiting
        ' for its 100 ms.
        Assert.Equal(DrataVex.SerialError.NoReadThread, oSerial.SerialReadData(sData, 1, sLog, 100))
        oSerial.SerialInit(8, 9600)
        ' Two commands queue two answers, "~~", and the read of length 2 takes both of them.
        oSerial.SerialWriteData("AK~ AK~ ")
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialReadData(sData, 2, sLog, 2000))
        Assert.Equal("~~", sData)
        oSerial.SerialWriteData("AK~ ")
        ' A length of -1 is expected to give back whatever arrived within 300 ms, here one "~",
        ' and to return None rather than Timeout.
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialReadData(sData, -1, sLog, 300))
        Assert.Equal("~", sData)
        ' Nothing is left in the queue, so the read times out and sData is expected to come back
        ' empty.
        Assert.Equal(DrataVex.SerialError.Timeout, oSerial.SerialReadData(sData, 1, sLog, 100))
        Assert.Equal("", sData)
        oSerial.SerialClose()
    End Sub

    <Fact>
    Public Sub SerialFindProber_TriesEachListedPortAndMovesOn()
        Dim oSerial As DrataVex = Licensed()
        Dim iPort As Integer = -1, sLog As String = Nothing
        ' The log must name every port the system lists. If the machine lists no ports, the loop
        ' asserts nothing.
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialFindProber(9600, iPort, sLog))
        Assert.Equal(0, iPort)
        For Each sName As String In System.IO.Ports.SerialPort.GetPortNames()
            Assert.Contains("Checking " & sName, sLog)
        Next
    End Sub

    <Fact>
    Public Sub SerialClearBuffers_DropWhatCameInOrReportAClosedPort()
        Dim oSerial As DrataVex = Licensed()
        Dim sData As String = "", sLog As String = ""
        Assert.Equal(DrataVex.SerialError.TxClear, oSerial.SerialClearWriteBuffer())
        Assert.Equal(DrataVex.SerialError.RxClear, oSerial.SerialClearReadBuffer())
        oSerial.SerialInit(10, 9600)
        oSerial.SerialWriteData("AK~ ")
        ' The pause gives the answer time to arrive, so the Timeout further down shows that the
        ' clear removed it, not that it never came.
        System.Threading.Thread.Sleep(200)
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialClearWriteBuffer())
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialClearReadBuffer())
        Assert.Equal(DrataVex.SerialError.Timeout, oSerial.SerialReadData(sData, 1, sLog, 100))
        oSerial.SerialClose()
    End Sub

    <Fact>
    Public Sub SerialSendFile_SendsTheFileWholeInChunks()
        Dim oSerial As DrataVex = Licensed()
        Dim sLog As String = ""
        Dim sPath As String = System.IO.Path.GetTempFileName()
        Dim sText As String = New String("x"c, 300)
        System.IO.File.WriteAllText(sPath, sText)
        oSerial.SerialInit(11, 9600)
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialSendFile(sPath, sLog))
        Assert.Equal(sText, wscClass.Device(10).Received)
        ' A 300-character file is sent in pieces, and the log must show one write of 44 characters
        ' among them.
        Assert.Contains("Write 44 Characters", sLog)
        ' Writing to the file again succeeds only if the send released its handle.
        System.IO.File.WriteAllText(sPath, sText) '- The file is free again after the send
        oSerial.SerialClose()
        Assert.Equal(DrataVex.SerialError.PutS, oSerial.SerialSendFile(sPath, sLog))
        System.IO.File.WriteAllText(sPath, sText) '- and after a send that fails to write
        ' A path that does not exist is reported as SoftwareError, not as a port error.
        Assert.Equal(DrataVex.SerialError.SoftwareError, oSerial.SerialSendFile(sPath & ".missing", sLog))
        Assert.StartsWith("Serial Software Error", oSerial.ErrorMessage(DrataVex.SerialError.SoftwareError))
    End Sub

    <Fact>
    Public Sub SerialGetVersion_GivesVersionAndRegistration()
        Dim sVersion As String = ""
        wscClass.AcceptKeyCodes = False
        Dim oSerial As New DrataVex(Nothing, False)
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialGetVersion(sVersion))
        ' fInfo gives &H100, which appears as "1.0.0". No key has been accepted, so fGetReg
        ' reports the control as unregistered, and the version can be read without SerialInit.
        Assert.Equal("1.0.0 RC: Unregistered", sVersion)
        oSerial = Licensed()
        oSerial.SerialInit(12, 9600)
        oSerial.SerialGetVersion(sVersion)
        ' SerialInit accepted the key code, so fGetReg now returns "Registered".
        Assert.Equal("1.0.0 RC: Registered", sVersion)
        oSerial.SerialClose()
    End Sub

    <Fact>
    Public Sub Logging_GoesToTheTextBoxElseToTheLogFile()
        wscClass.AcceptKeyCodes = True
        ' When a TextBox is passed in and logging is on, the log lines are expected to go to that
        ' box.
        Dim txtLog As New System.Windows.Forms.TextBox With {.Multiline = True}
        Dim oSerial As New DrataVex(txtLog, True)
        oSerial.SerialInit(13, 9600)
        oSerial.SerialWriteData("AK~ ")
        Assert.Contains("Write [AK~ ]", txtLog.Text)
        oSerial.SerialClose()
        ' The fixed log file is deleted first, so the assertion further down sees only what this
        ' object wrote to it.
        System.IO.File.Delete("c:\Logs\WorkstationLog.txt")
        oSerial = New DrataVex(Nothing, True)
        oSerial.SerialInit(13, 9600)
        Assert.Equal(DrataVex.SerialError.None, oSerial.SerialWriteData("EN "))
        Assert.Contains("Write [EN ]", System.IO.File.ReadAllText("c:\Logs\WorkstationLog.txt"))
        oSerial.SerialClose()
    End Sub

End Class
