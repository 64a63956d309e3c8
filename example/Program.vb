'- Example: opens a COM port with DrataVex, sends AK~ to the Tracker and prints its answer.
'   mono example/bin/Debug/net48/Example.exe COMPORT BAUDRATE   (for example 3 9600)

Module Program

    Sub Main(ByVal sArgs As String())

        If sArgs.Length < 2 Then
            Console.WriteLine("Usage: Example.exe COMPORT BAUDRATE")
            Return
        End If

        Dim oSerial As New DrataVex.DrataVex(Nothing, False) '- No TextBox, logging off
        Dim sVersion As String = ""
        Dim eError As DrataVex.DrataVex.SerialError = oSerial.SerialGetVersion(sVersion)
        Console.WriteLine("SerialGetVersion: " & If(eError = DrataVex.DrataVex.SerialError.None, sVersion, oSerial.ErrorMessage(eError)))

        eError = oSerial.SerialInit(CInt(sArgs(0)), CInt(sArgs(1)))
        Console.WriteLine("SerialInit: " & oSerial.ErrorMessage(eError))

        If eError = DrataVex.DrataVex.SerialError.None Then
            Dim sData As String = "", sLog As String = ""
            oSerial.SerialWriteData("AK~ ")
            eError = oSerial.SerialReadData(sData, 1, sLog, 2000)
            Console.WriteLine("SerialReadData [" & sData & "]: " & oSerial.ErrorMessage(eError))
            Console.WriteLine("SerialClose: " & oSerial.ErrorMessage(oSerial.SerialClose()))
        End If

    End Sub

End Module
