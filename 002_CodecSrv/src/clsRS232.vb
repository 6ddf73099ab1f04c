Imports System.Threading
Imports System.Threading.Thread
Imports System.Runtime.InteropServices

''' <summary>
''' Owns one serial port and two worker threads that share state through plain fields. The owner
''' sets CommPort, Settings and SetReceiveEventChar, then sets PortOpen to True. MainSerialLoop
''' waits for comm events and raises boolReadFlag. ReadWriteData polls that flag and boolWriteFlag
''' every 100 ms and runs ReadAllData or WriteAll. Received bytes pile up in strReceiveBuffer until
''' Input takes them. OutPut queues byte arrays in collToWrite for WriteAll to drain.
''' </summary>
Public Class clsRS232

    'public members or methods for the interface
    Friend Delegate Sub commErrorEventHandler(ByVal strMessage As String)
    ''' <summary>
    ''' Raised from ReadAllData and WriteAll with the message of the exception they caught. It fires
    ''' on the read/write worker thread, so handlers run on that thread, not on the owner's.
    ''' </summary>
    Friend Event commError As commErrorEventHandler
    Friend Delegate Sub commEventEventHandler(ByVal intEventID As Integer)
    ''' <summary>
    ''' Raised after every ReadAllData pass, always with the RXFlag value. That holds even when
    ''' RxChar or Ring woke the monitor, or when no byte was read.
    ''' </summary>
    Friend Event commEvent As commEventEventHandler

    ''' <summary>
    ''' A handle of INVALID_HANDLE_VALUE is the closed sentinel. Every failing or closing path in
    ''' OpenComPort and CloseComPort puts it back.
    ''' </summary>
    Private Function isOpen() As Boolean
        'Gets the status of the serial port
        'Platform: All
        If intHndlComPort <> INVALID_HANDLE_VALUE Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Steps: open the device exclusively for overlapped I/O, clear and purge it, write the DCB,
    ''' queue sizes, timeouts and event mask, then start the worker and monitor threads. Each
    ''' failure throws ApplicationException. intComPort must be above zero.
    ''' </summary>
    Private Sub OpenComPort()

        '	Purpose: Open Com Port
        '	Inputs:  None
        '	Returns: None
        '	Note:    None

        Dim lDCB As DCB, lReturn As Integer, lErrors As Integer
        Dim strComSettings As String, strErrorMessage As String
        Dim lEvent As enumEventMasks, lReadWrite As Integer
        Dim lShareMode As Integer, lSecurity As Integer
        Dim lCreation As Integer, lFlagsAndAttributes As Integer
        Dim lTemplate As Integer

        ' Share mode 0 asks for exclusive access. The overlapped flag is needed because every
        ' ReadFile, WriteFile and WaitCommEvent call below passes an OVERLAPPED structure.
        lShareMode = 0
        lSecurity = 0
        lCreation = OPEN_EXISTING
        lReadWrite = GENERIC_READ Or GENERIC_WRITE
        lFlagsAndAttributes = FILE_FLAG_OVERLAPPED
        lTemplate = 0

        If intComPort > 0 Then
            'Create an empty collection to write
            collToWrite = New Collection
            Try
                ' Str puts a leading space before positive numbers, so for intComPort 3 Str gives
                ' " 3", Trim gives "3" and the name becomes "COM3".
                intHndlComPort = CreateFile("COM" & Trim(Str(intComPort)), _
                    lReadWrite, _
                    lShareMode, _
                    lSecurity, _
                    lCreation, _
                    lFlagsAndAttributes, _
                    lTemplate)
                If intHndlComPort = INVALID_HANDLE_VALUE Then
                    Throw New ApplicationException("Port Open Failed: Create File API Failed - Port may not exist!")
                End If
            Catch
                ' This Catch also catches the exception thrown just above, so callers always see
                ' this message and the handle is set back to INVALID_HANDLE_VALUE.
                intHndlComPort = INVALID_HANDLE_VALUE
                Throw New ApplicationException("Port Open Failed: CreateFile API Failed - Port may not exist!")
            End Try
        Else
            intHndlComPort = INVALID_HANDLE_VALUE
            Throw New ApplicationException("Port Open Failed: Invalid Com Port")
        End If

        If intHndlComPort <> INVALID_HANDLE_VALUE Then

            Try
                ' Pending line errors are cleared and both driver buffers emptied, so no stale
                ' bytes reach strReceiveBuffer after opening.
                lReturn = ClearCommError(intHndlComPort, lErrors, 0)
                lReturn = PurgeComm(intHndlComPort, enumPurgeBuffers.RXClear Or enumPurgeBuffers.TxClear)

                ' GetCommState fills the DCB with the driver's current values. Fields not assigned
                ' below, such as Bits1 and the Xon/Xoff settings, keep whatever the driver had.
                lReturn = GetCommState(intHndlComPort, lDCB)
                If lReturn = 0 Then
                    strErrorMessage = ConvertAPIErr2Text(GetLastError)
                    Throw New ApplicationException("Unable to retrieve COM state" & strErrorMessage)
                End If

                ' currently set with intial parameters
                lDCB.BaudRate = intBaudRate
                lDCB.ByteSize = intDataBit
                lDCB.Parity = enmParity
                ' In the DCB coding noted on the structure, 0 means one stop bit, 1 means 1.5 and
                ' 2 means two.
                lDCB.StopBits = If(enmStopBit = enumDataStopBit.StopBit_2, 2, 0)
                ' The API expects DCBlength to hold the structure size. Marshal.SizeOf gives the
                ' packed size, 28 bytes for this layout.
                lDCB.DCBlength = Marshal.SizeOf(lDCB)
                ' A non-zero EvtChar makes the driver signal EV_RXFLAG when that byte arrives; the
                ' mask chosen below depends on this.
                lDCB.EvtChar = bytEventCharacter
                lReturn = SetCommState(intHndlComPort, lDCB)
                If lReturn = 0 Then
                    strErrorMessage = ConvertAPIErr2Text(GetLastError)
                    Throw New ApplicationException("Unable to set COM state" & strErrorMessage)
                End If

                'Control com buffers (advisory for OS)
                lReturn = SetupComm(intHndlComPort, intBufferSize, intBufferSize)
                If lReturn = 0 Then
                    strErrorMessage = ConvertAPIErr2Text(GetLastError)
                    Throw New ApplicationException("Unable to set COM Buffers" & strErrorMessage)
                End If

                'Set the timeout event
                Dim lCommTimeouts As COMMTIMEOUTS
                'Our purpose is to read in a buffer of unknown size
                lCommTimeouts.ReadIntervalTimeout = 0
                ' With the interval and multiplier at zero, a read waits at most
                ' ReadTotalTimeoutConstant in total, which is intTimeout (100 ms by default), and
                ' may return fewer bytes than asked.
                lCommTimeouts.ReadTotalTimeoutMultiplier = 0
                lCommTimeouts.ReadTotalTimeoutConstant = intTimeout
                ' Write timeout is 10 ms per byte plus 100 ms. For example, a 20-byte write may
                ' take up to 10 × 20 + 100 = 300 ms.
                lCommTimeouts.WriteTotalTimeoutMultiplier = 10
                lCommTimeouts.WriteTotalTimeoutConstant = 100
                lReturn = SetCommTimeouts(intHndlComPort, lCommTimeouts)
                If lReturn = 0 Then
                    strErrorMessage = ConvertAPIErr2Text(GetLastError)
                    Throw New ApplicationException("Unable to set COM Timeouts" & strErrorMessage)
                End If

                'Determine whether to use Event Character or RxChar 
                If bytEventCharacter = 0 Then
                    ' With no event character the monitor wakes on every received byte. Otherwise
                    ' it wakes only when the event character arrives. Ring is watched in both
                    ' cases.
                    lEvent = enumEventMasks.RxChar Or enumEventMasks.Ring
                Else
                    lEvent = enumEventMasks.RXFlag Or enumEventMasks.Ring
                End If
                lReturn = SetCommMask(intHndlComPort, lEvent)
                If lReturn = 0 Then
                    strErrorMessage = ConvertAPIErr2Text(GetLastError)
                    Throw New ApplicationException("Unable to set COM Masks" & strErrorMessage)
                End If

            Catch
                ' Any failure in the block, including the specific messages with API text thrown
                ' above, reaches the caller only as this generic message.
                Throw New ApplicationException("Error Setting up Serial Port State!")
            End Try

            Try
                ' The read/write worker is started before the monitor thread, so a read flag the
                ' monitor sets always has a consumer. The monitor thread's name carries the port
                ' number.
                StartReadWrite()
                thrdMainSerial = New Threading.Thread(AddressOf MainSerialLoop)
                thrdMainSerial.Name = "MainSerialPortThread" & Trim(Str(intComPort))
                thrdMainSerial.Start()
            Catch
                Throw New ApplicationException("Error Creating Main Serial Port Thread")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Stops the worker, waiting up to about four seconds before aborting it, then aborts the
    ''' monitor and closes the handle. thrdMainSerial must already have been set by OpenComPort.
    ''' </summary>
    Private Sub CloseComPort()

        '	Purpose: Close Com Port
        '	Inputs:  None
        '	Returns: None
        '	Note:    None

        Dim lReturn As Integer, strErrorMessage As String

        StopReadWrite()
        thrdMainSerial.Abort()

        If intHndlComPort <> INVALID_HANDLE_VALUE Then
            Try
                'Close the port
                lReturn = CloseHandle(intHndlComPort)
                ' The sentinel is restored before the result is checked, so isOpen reports closed
                ' even when CloseHandle fails.
                intHndlComPort = INVALID_HANDLE_VALUE
                If lReturn = 0 Then
                    strErrorMessage = ConvertAPIErr2Text(GetLastError)
                    Throw New ApplicationException("Unable to Close Serial Port!" & strErrorMessage)
                End If
            Catch
                Throw New ApplicationException("Error Closing Com Port!")
            End Try

            intHndlComPort = INVALID_HANDLE_VALUE
        End If

        'Instantiate the Collection object
        collToWrite = New Collection

    End Sub

    ''' <summary>
    ''' Monitor thread. It arms an overlapped WaitCommEvent and waits on its event in 5-second
    ''' slices. A signal sets boolReadFlag for the worker and re-arms the wait. A timeout checks
    ''' boolResetReadWait and rebuilds the mask and event when it is set. The loop has no exit test;
    ''' it ends only through Thread.Abort in CloseComPort or the early Exit Sub.
    ''' </summary>
    Private Sub MainSerialLoop()

        Dim lReadWrite As Integer, lReturn As Integer
        Dim bWriting As Boolean, lWait As Integer
        Dim lEvent As enumEventMasks
        Dim lOver As OVERLAPPED

        'Sets up the event manager. We want manual reset and to return
        'when a character is written to the input buffer
        lOver.hEvent = CreateEvent(0, 1, 0, Nothing)

        If lOver.hEvent <> INVALID_HANDLE_VALUE Then

            'Initiate an overlapping event
            lReturn = WaitCommEvent(intHndlComPort, lEvent, lOver)

            Do

                'Wait for the overlapped event
                lWait = WaitForSingleObject(lOver.hEvent, 5000)

                'Signal the read / write thread to read data
                If lWait = WAIT_OBJECT_0 Then

                    Try
                        ' The flag is a single Boolean, not a count. Several events before the
                        ' worker's next 100 ms pass produce only one ReadAllData call, which
                        ' drains everything available anyway.
                        boolReadFlag = True

                        ' Resetting before re-arming stops the next WaitForSingleObject from
                        ' returning at once on the old signal.
                        lReadWrite = ResetEvent(lOver.hEvent)

                        'Initiate another overlapping event
                        lReturn = WaitCommEvent(intHndlComPort, lEvent, lOver)

                    Catch
                        Throw New ApplicationException("Error Creating Reader Thread!")
                    End Try

                ElseIf boolResetReadWait = True Then

                    'Read wait toggled on read / write thread, sync threads
                    boolResetReadWait = False

                    ' toggle evCharacter if buffer has no event character - IE binary transfer to set receive that relies on timeout
                    If bytEventCharacter = 0 Then
                        lEvent = enumEventMasks.RxChar Or enumEventMasks.Ring
                    Else
                        lEvent = enumEventMasks.RXFlag Or enumEventMasks.Ring
                    End If

                    'Reset OverLapped Data
                    lReadWrite = CloseHandle(lOver.hEvent)
                    lOver = Nothing
                    lReadWrite = SetCommMask(intHndlComPort, lEvent)

                    'Sets up the event manager. We want manual reset and to return
                    'when a character is written to the input buffer
                    lOver = New OVERLAPPED
                    lOver.hEvent = CreateEvent(0, 1, 0, Nothing)
                    If lOver.hEvent = INVALID_HANDLE_VALUE Then
                        Exit Sub
                    End If

                    'Initiate an overlapping event
                    lReturn = WaitCommEvent(intHndlComPort, lEvent, lOver)

                End If

            Loop

        End If

    End Sub
    ''' <summary>
    ''' Starts the worker only when ReadWriteThreadIsAlive is False. The worker sets that flag
    ''' itself once it is running.
    ''' </summary>
    Private Sub StartReadWrite()

        If ReadWriteThreadIsAlive = False Then

            thrdReadWrite = New Threading.Thread(AddressOf ReadWriteData)
            thrdReadWrite.Name = "ReadWriteThread"
            thrdReadWrite.Start()

        End If

    End Sub
    ''' <summary>
    ''' Asks the worker to exit through ReadWriteThreadCancel. It polls without sleeping until
    ''' DateDiff reports more than 4 seconds since the start, and aborts the thread if it is still
    ''' alive, clearing the flags that the aborted worker no longer clears itself.
    ''' </summary>
    Private Sub StopReadWrite()

        Dim timeEnd As DateTime

        ReadWriteThreadCancel = True

        timeEnd = Now()
        While (DateDiff(DateInterval.Second, timeEnd, Now()) <= 4)
            If ReadWriteThreadIsAlive = False Then
                Exit Sub
            End If
        End While

        thrdReadWrite.Abort()
        ReadWriteThreadIsAlive = False
        ReadWriteThreadCancel = False
        boolCommandInProgress = False
        boolWriteThreadOpen = False

    End Sub
    ''' <summary>
    ''' Runs on its own thread. Each pass reads if flagged, sleeps 100 ms, writes if flagged, then
    ''' checks for cancellation. Reads and writes are therefore serialised on this one thread, and a
    ''' flag waits at most about 100 ms before it is served.
    ''' </summary>
    Private Sub ReadWriteData()

        ReadWriteThreadIsAlive = True

        Do

            'Read data at semaphore flag boolReadFlag = true
            If boolReadFlag = True Then
                ' The flag is cleared before reading, so an event that arrives during the read
                ' sets it again and causes another pass.
                boolReadFlag = False
                ReadAllData()
            End If

            'Halt thread at loop end to avoid 100% CPU use
            Sleep(100)

            'Write data at semaphore flag boolWriteFlag = true
            If boolWriteFlag = True Then
                boolWriteFlag = False
                WriteAll()
            End If

            'Reset read / write thread
            If ReadWriteThreadCancel = True Then

                ' The cancel flag is cleared on exit, so a worker started later by StartReadWrite
                ' does not stop at once.
                ReadWriteThreadCancel = False
                Exit Do

            End If

        Loop

        ReadWriteThreadIsAlive = False

    End Sub
    ''' <summary>
    ''' Reads one byte at a time until OverLappedRead returns -1, meaning no byte came within the
    ''' wait or an error occurred. It then raises commEvent. ReadAllData and WriteAll are called
    ''' only from ReadWriteData, so boolCommandInProgress guards between them on that thread.
    ''' </summary>
    Private Sub ReadAllData()

        Dim lRead As Long
        Dim timeEnd As DateTime

        'Ensure no WriteAll() operation is in progress
        If boolCommandInProgress = True Then
            timeEnd = Now()
            While (DateDiff(DateInterval.Second, timeEnd, Now()) <= 5)
                If boolCommandInProgress = False Then
                    Exit While
                End If
            End While
        End If

        boolCommandInProgress = True

        Try

            ' Example: with 10 bytes waiting, ten calls return 1 each. The eleventh finds nothing
            ' within the 100 ms wait or the comm timeout and returns -1, which ends the loop.
            While (OverLappedRead(1) <> -1)
                lRead += 1
            End While

            RaiseEvent commEvent(enumEventMasks.RXFlag)

        Catch ex As Exception
            ' The error is stored and reported but not rethrown, so the worker thread keeps
            ' looping.
            strLastError = ex.Message
            RaiseEvent commError(strLastError)
        End Try

        boolCommandInProgress = False

    End Sub
    ''' <summary>
    ''' Issues an overlapped ReadFile for Bytes2Read bytes using the shared ReadOSEvent. It returns
    ''' the byte count, or -1 on error, timeout or zero bytes on the pending path. Received bytes
    ''' are appended to strReceiveBuffer as characters. Throws if the port is closed. The buffer is
    ''' pinned and the OVERLAPPED lives in unmanaged memory until the read is over, and a read still
    ''' pending at the timeout is cancelled and collected before the next one starts.
    ''' </summary>
    Private Function OverLappedRead(ByVal Bytes2Read As Integer) As Integer

        Dim lReadWrite As Integer, lReturn As Integer
        Dim lErr As Integer, lReadCount As Integer, lRead As Integer
        Dim hBuffer As GCHandle

        If intHndlComPort = INVALID_HANDLE_VALUE Then
            Throw New ApplicationException("Please initialize and open port before attempting to read Data")
        End If

        Try

            'Reset events
            lReadWrite = ResetEvent(ReadOSEvent.hEvent)

            Dim abBuffer(0 To (Bytes2Read - 1)) As Byte
            hBuffer = GCHandle.Alloc(abBuffer, GCHandleType.Pinned)

            ' A non-zero return means the read finished at once, with lReadCount already set;
            ' control then skips to the append at the end.
            lReturn = ReadFile(intHndlComPort, hBuffer.AddrOfPinnedObject, Bytes2Read, lReadCount, pReadOverlapped)
            If lReturn = 0 Then
                lErr = GetLastError
                If lErr <> ERROR_IO_PENDING Then
                    'This is a genuine read error
                    Return -1
                End If
                'Wait until character arrives
                lReturn = WaitForSingleObject(ReadOSEvent.hEvent, 100)
                Select Case lReturn
                    Case WAIT_TIMEOUT
                        'Haven't received any data yet; a byte that came in meanwhile drops through
                        lReturn = CancelIo(intHndlComPort)
                        lReturn = GetOverlappedResult(intHndlComPort, pReadOverlapped, lReadCount, 1)
                        If lReadCount = 0 Then Return -1
                    Case WAIT_OBJECT_0
                        'Have gotten some data, drop through
                    Case Else
                        Return -1
                End Select

                'All meaningful data read
                lReturn = GetOverlappedResult(intHndlComPort, pReadOverlapped, lReadCount, 0)

                'Did GetOverlappedResult fail?
                If lReturn = 0 Then
                    Return -1
                End If
                'Did we timeout?
                If lReadCount = 0 Then
                    Return -1
                End If
                ' Chr maps each byte through the system ANSI code page. Byte values above 127 may
                ' therefore become characters that differ from a Latin-1 reading.
                SyncLock Me
                    For Each bytX As Byte In abBuffer
                        strReceiveBuffer = strReceiveBuffer & Chr(bytX)
                    Next bytX
                End SyncLock
                Return lReadCount
            End If

            SyncLock Me
                For Each bytX As Byte In abBuffer
                    strReceiveBuffer = strReceiveBuffer & Chr(bytX)
                Next bytX
            End SyncLock

            Return lReadCount

        Catch Exp As Exception
            ' Any exception here reaches ReadAllData wrapped with a "Read Error: " prefix.
            Throw New ApplicationException("Read Error: " & Exp.Message, Exp)
        Finally
            If hBuffer.IsAllocated Then hBuffer.Free()
        End Try

    End Function
    ''' <summary>
    ''' Turns the string into bytes with Asc, one byte per character. For example, "AT" &amp; vbCr
    ''' becomes {65, 84, 13}. The array is queued, and the worker is signalled only if no WriteAll
    ''' pass is pending; both happen under the lock WriteAll takes to end its pass. A character
    ''' whose Asc value exceeds 255 makes the Byte assignment throw OverflowException. An empty
    ''' string queues an empty array.
    ''' </summary>
    Private Sub SendData(ByVal strData As String)

        Dim strBuffer() As Char, abBuffer() As Byte, lCtr As Integer


        'Convert the string to a byte array
        strBuffer = strData.ToCharArray()
        ReDim abBuffer(0 To (strBuffer.Length - 1))
        For lCtr = 0 To strBuffer.Length - 1
            abBuffer(lCtr) = Asc(strBuffer(lCtr))
        Next lCtr

        SyncLock Me
            'Add to collection for sending
            collToWrite.Add(abBuffer, Nothing, Nothing, Nothing)

            'If a sending thread hasn't started, start one
            If boolWriteThreadOpen = False Then
                Try
                    'Signal write operation
                    boolWriteFlag = True
                Catch ex As Exception
                    Throw New ApplicationException(ex.Message)
                End Try
                boolWriteThreadOpen = True
            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' Drains collToWrite from the front, one OverLappedWrite per item. Each item is removed after
    ''' its attempt, whether it succeeded or not. Errors go out through commError, and the loop goes
    ''' on.
    ''' </summary>
    Private Sub WriteAll()

        Dim timeEnd As DateTime
        Dim lCount As Long

        'ensure no ReadAll() operation in progress
        If boolCommandInProgress = True Then
            timeEnd = Now()
            While (DateDiff(DateInterval.Second, timeEnd, Now()) <= 5)
                If boolCommandInProgress = False Then
                    Exit While
                End If
            End While
        End If

        boolCommandInProgress = True
        boolWriteThreadOpen = True

        While (collToWrite.Count <> 0)
            Try
                OverLappedWrite(collToWrite.Item(1))
            Catch ex As Exception
                strLastError = ex.Message
                RaiseEvent commError(strLastError)
            End Try

            lCount += 1

            ' After a failed write OverLappedWrite replaces collToWrite with an empty collection,
            ' so Count is 0 here. Skipping Remove then ends the loop, and every remaining queued
            ' item is discarded.
            If collToWrite.Count > 0 Then
                SyncLock Me
                    collToWrite.Remove(1)
                End SyncLock
            End If

        End While

        ' Clearing this lets the next SendData signal a new write pass. Under SendData's lock, data
        ' queued since the loop ended raises the write flag again.
        SyncLock Me
            boolWriteThreadOpen = False
            If collToWrite.Count > 0 Then boolWriteFlag = True
        End SyncLock
        boolCommandInProgress = False

    End Sub

    ''' <summary>
    ''' Starts an overlapped WriteFile on the shared WriteOSEvent. An immediate success returns at
    ''' once. Otherwise it waits up to 3 s for the event. On timeout it purges and aborts both
    ''' directions, empties the queue and sets boolResetReadWait so MainSerialLoop re-arms its
    ''' comm-event wait.
    ''' </summary>
    Private Sub OverLappedWrite(ByVal arrayByte() As Byte)

        Dim lRet As Integer, lWrite As Integer, lErrors As Integer
        Dim hBuffer As GCHandle

        If intHndlComPort = INVALID_HANDLE_VALUE Then
            Throw New ApplicationException("Please initialize and open port before Sending Data")
        End If

        Try
            lRet = ResetEvent(WriteOSEvent.hEvent)

            ' Pinned, with the OVERLAPPED in unmanaged memory, for as long as the write may be pending
            hBuffer = GCHandle.Alloc(arrayByte, GCHandleType.Pinned)
            lRet = WriteFile(intHndlComPort, hBuffer.AddrOfPinnedObject, arrayByte.Length, lWrite, pWriteOverlapped)
            If lRet = 0 Then

                ' Any zero return from WriteFile, whether the write is pending or has failed
                ' outright, goes to this wait; GetLastError is not read.
                lRet = WaitForSingleObject(WriteOSEvent.hEvent, 3000)
                Select Case lRet
                    Case WAIT_OBJECT_0
                        Exit Sub
                    Case Else
                        lRet = ClearCommError(intHndlComPort, lErrors, 0)
                        lRet = PurgeComm(intHndlComPort, enumPurgeBuffers.RXClear Or _
                        enumPurgeBuffers.RXAbort Or enumPurgeBuffers.TxClear Or _
                        enumPurgeBuffers.TxAbort)

                        ' if err occurs empty the output collection
                        collToWrite = New Collection

                        'Clear Error on Port
                        lRet = ClearCommError(intHndlComPort, lErrors, 0)

                        'Reinitiate reading
                        boolResetReadWait = True

                        Throw New ApplicationException("Write Error" & " - Bytes Written " & lWrite.ToString & " of " & arrayByte.Length.ToString)
                End Select
            End If
        Catch ex As Exception
            Throw New ApplicationException("Error Writing Data")
        Finally
            If hBuffer.IsAllocated Then hBuffer.Free()
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the system message for a Win32 error code into a 256-character StringBuilder. If no
    ''' text is found it returns "Error not found." The StringBuilder argument binds this call to
    ''' the FormatMessage Declare overload, not the DllImport one that takes a String. Callers
    ''' append the text with no separator.
    ''' </summary>
    Private Function ConvertAPIErr2Text(ByVal lCode As Integer) As String

        Const FORMAT_MESSAGE_FROM_SYSTEM = 4096
        Const lBufferSize = &H100

        Dim ret As Integer
        Dim strBuffer As New System.Text.StringBuilder(lBufferSize)

        ret = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, 0, lCode, 0, strBuffer, lBufferSize, 0)

        If ret > 0 Then
            Return strBuffer.ToString()
        End If

        Return "Error not found."
    End Function
    ''' <summary>
    ''' Closes the port, then opens it again with the current field values.
    ''' </summary>
    Private Sub ResetSerialPort()
        CloseComPort()
        OpenComPort()
    End Sub

    ' public property interface
    Friend Property CommPort() As Integer
        Get
            Return intComPort
        End Get
        Set(ByVal Value As Integer)
            ' Changing this while the port is open does not touch the open handle; the value is
            ' used on the next OpenComPort.
            intComPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Formats and parses a "baud,parity,databits,stopbits" string, such as "9600,N,8,1" for the
    ''' defaults.
    ''' </summary>
    Friend Property Settings() As String
        Get
            Dim strTemp As String
            strTemp = Trim(Str(intBaudRate)) & ","
            Select Case enmParity
                Case enumDataParity.Parity_Even
                    strTemp = strTemp + "E,"
                Case enumDataParity.Parity_Mark
                    strTemp = strTemp + "M,"
                Case enumDataParity.Parity_None
                    strTemp = strTemp + "N,"
                ' Pariti_Odd is the member's spelling; the text letter for it is "O".
                Case enumDataParity.Pariti_Odd
                    strTemp = strTemp + "O,"
            End Select
            strTemp = strTemp & Trim(Str(intDataBit)) & ","
            Select Case enmStopBit
                Case enumDataStopBit.StopBit_1
                    strTemp = strTemp + "1"
                Case enumDataStopBit.StopBit_2
                    strTemp = strTemp + "2"
            End Select
            Return strTemp
        End Get
        Set(ByVal Value As String)
            Dim lTemp() As String
            lTemp = Split(Value, ",")
            ' A value without exactly four comma-separated parts, such as "9600,N,8", is ignored
            ' completely, and every field keeps its old value.
            If lTemp.Length <> 4 Then
                Exit Property
            End If
            ' Val reads the leading number and stops at the first non-numeric character. "9600
            ' baud" gives 9600, and "abc" gives 0.
            intBaudRate = Val(Trim(lTemp(0)))
            Dim lchar As String
            lchar = Trim(lTemp(1))
            ' Letters are matched in either case. An unrecognised letter, or the accepted "S",
            ' leaves enmParity unchanged.
            If lchar = "E" Or lchar = "e" Then
                enmParity = enumDataParity.Parity_Even
            ElseIf lchar = "M" Or lchar = "m" Then
                enmParity = enumDataParity.Parity_Mark
            ElseIf lchar = "N" Or lchar = "n" Then
                enmParity = enumDataParity.Parity_None
            ElseIf lchar = "O" Or lchar = "o" Then
                enmParity = enumDataParity.Pariti_Odd
            ElseIf lchar = "S" Or lchar = "s" Then
                ' space parity is not supported
            End If
            intDataBit = Val(Trim(lTemp(2)))
            Dim lchar2 As String
            lchar2 = Trim(lTemp(3))
            ' Only "1" and "2" change enmStopBit. "1.5" and any other text leave it as it was.
            If lchar2 = "1" Then
                enmStopBit = enumDataStopBit.StopBit_1
            ElseIf lchar2 = "2" Then
                enmStopBit = enumDataStopBit.StopBit_2
            ElseIf lchar2 = "1.5" Then
                ' 1.5 stop bits are not supported
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter acts only when the requested state differs from isOpen, so setting True twice
    ''' opens once. Open and close failures reach the caller as ApplicationException.
    ''' </summary>
    Friend Property PortOpen() As Boolean
        Get
            Return isOpen()
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                'if requested to open
                If isOpen() = False Then
                    OpenComPort()
                End If
            Else
                If isOpen() = True Then
                    CloseComPort()
                End If
            End If
        End Set
    End Property

    Friend ReadOnly Property Input() As String
        Get
            'Retrieve data that has arrived
            'Clear buffer of string then return it
            'Platform: All
            Dim strTemp As String
            ' Read-and-clear: each byte is returned by exactly one call, and a second call with no
            ' new data returns "". The lock keeps the worker's appends out from between the two.
            SyncLock Me
                strTemp = strReceiveBuffer
                strReceiveBuffer = ""
            End SyncLock
            Return strTemp
        End Get
    End Property

    ''' <summary>
    ''' Queues the text through SendData; the actual transmit happens later on the worker thread.
    ''' </summary>
    Friend WriteOnly Property OutPut() As String
        Set(ByVal Value As String)
            'Adds data to output buffer and fires write routine
            'Platform: All
            SendData(Value)
        End Set
    End Property

    ''' <summary>
    ''' 0 means no event character, so the monitor wakes on every byte. The byte is written into the
    ''' DCB only by OpenComPort, so set it before opening.
    ''' </summary>
    Friend Property SetReceiveEventChar() As Byte
        Get
            Return bytEventCharacter
        End Get
        Set(ByVal Value As Byte)
            bytEventCharacter = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates the two manual-reset, unnamed events that every OverLappedRead and OverLappedWrite
    ''' call reuses. ReadOSEvent serves reads only and WriteOSEvent writes only.
    ''' </summary>
    Public Sub New()
        ReadOSEvent = New OVERLAPPED
        WriteOSEvent = New OVERLAPPED

        ReadOSEvent.hEvent = CreateEvent(0, 1, 0, Nothing)
        If ReadOSEvent.hEvent = INVALID_HANDLE_VALUE Then
            Throw New ApplicationException("Error Creating Read Event")
        End If

        WriteOSEvent.hEvent = CreateEvent(0, 1, 0, Nothing)
        If WriteOSEvent.hEvent = INVALID_HANDLE_VALUE Then
            Throw New ApplicationException("Error Creating Write Event")
        End If

        ' ReadFile and WriteFile get copies in unmanaged memory, which a garbage collection never
        ' moves while an I/O is pending.
        pReadOverlapped = Marshal.AllocHGlobal(Marshal.SizeOf(ReadOSEvent))
        Marshal.StructureToPtr(ReadOSEvent, pReadOverlapped, False)
        pWriteOverlapped = Marshal.AllocHGlobal(Marshal.SizeOf(WriteOSEvent))
        Marshal.StructureToPtr(WriteOSEvent, pWriteOverlapped, False)
    End Sub

#Region " API Class info stored as private variables "

    ''' <summary>
    ''' Mirrors the Win32 DCB with packing 1: 4+4+4+2+2+2 bytes, eight single bytes and a final 2,
    ''' totalling 28. Bits1 carries the Win32 bit-field flags as one Integer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Private Structure DCB
        Dim DCBlength As Integer               ' sizeof(DCB) 
        Dim BaudRate As Integer                ' Baudrate at which running       
        Dim Bits1 As Integer
        Dim wReserved As Short                 ' Not currently used 
        Dim XonLim As Short                    ' Transmit X-on threshold 
        Dim XoffLim As Short                   ' Transmit X-off threshold 
        Dim ByteSize As Byte                    ' Number of bits/byte, 4-8 
        Dim Parity As Byte                      ' 0-4=no,odd,even,mark,space 
        Dim StopBits As Byte                    '0,1,2 = 1, 1.5, 2 
        Dim XonChar As Byte                     ' Tx and Rx X-on character 
        Dim XoffChar As Byte                    ' Tx and Rx X-off character 
        Dim ErrorChar As Byte                   ' Error replacement char 
        Dim EofChar As Byte                     ' End of Input character 
        Dim EvtChar As Byte                     ' Received Event character 
        Dim wReserved2 As Short                 ' Reserved; Do Not Use 
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Private Structure COMMCONFIG
        Dim dwSize As Integer
        Dim wVersion As Short
        Dim wReserved As Short
        Dim dcbx As DCB
        Dim dwProviderSubType As Integer
        Dim dwProviderOffset As Integer
        Dim dwProviderSize As Integer
        Dim wcProviderData As Byte
    End Structure

    ''' <summary>
    ''' Five 32-bit millisecond values, in the order the Win32 COMMTIMEOUTS structure expects.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Private Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure

    ''' <summary>
    ''' 20-byte layout with every field, including the event handle, held as a 32-bit Integer, as
    ''' the rest of the class does with handles.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)> _
    Private Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim Offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer
    End Structure
#End Region

#Region " enum collection "

    '////////////////////////////////////////////////////
    'data stream arrangement enums
    '////////////////////////////////////////////////////
    Private Enum enumPurgeBuffers
        ''' <summary>
        ''' Values match the PURGE_* constants and are Or-ed together for PurgeComm.
        ''' </summary>
        RXAbort = 2
        RXClear = 8
        TxAbort = 1
        TxClear = 4
    End Enum

    Private Enum enumMode
        NonOverlapped = 0
        Overlapped = 1
    End Enum

    ''' <summary>
    ''' Values match the DCB Parity byte coding, 0 to 3; space parity (4) has no member.
    ''' </summary>
    Private Enum enumDataParity
        Parity_None = 0
        Pariti_Odd = 1
        Parity_Even = 2
        Parity_Mark = 3
    End Enum

    Private Enum enumDataStopBit
        ''' <summary>
        ''' These 1 and 2 values serve only the Settings text; they differ from the DCB StopBits
        ''' coding 0, 1, 2.
        ''' </summary>
        StopBit_1 = &H1
        StopBit_2 = &H2
    End Enum

    Private Enum enumLines
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum

    '//////////////////The EnumEvents is very important//////////////
    <Flags()> _
    Private Enum enumModemStatusBits
        ''' <summary>
        ''' Bit values as GetCommModemStatus reports them.
        ''' </summary>
        ClearToSendOn = &H10
        DataSetReadyOn = &H20
        RingIndicatorOn = &H40
        CarrierDetect = &H80
    End Enum

    <Flags()> _
    Private Enum enumEventMasks
        ''' <summary>
        ''' Values match the EV_* constants. The Flags attribute lets masks be Or-ed for SetCommMask
        ''' and read back from WaitCommEvent.
        ''' </summary>
        RxChar = &H1
        RXFlag = &H2
        TxBufferEmpty = &H4
        ClearToSend = &H8
        DataSetReady = &H10
        ReceiveLine = &H20
        Break = &H40
        StatusError = &H80
        Ring = &H100
    End Enum

#End Region

#Region "declarations"

    Dim intComPort As Integer = 1
    ''' <summary>
    ''' Becomes ReadTotalTimeoutConstant, which bounds each one-byte read in ReadAllData.
    ''' </summary>
    Dim intTimeout As Integer = 100 'Timeout in milliseconds
    Dim intBaudRate As Integer = 9600 'Defaulted to 9600 baud
    Dim enmParity As enumDataParity = enumDataParity.Parity_None
    Dim enmStopBit As enumDataStopBit = enumDataStopBit.StopBit_1
    Dim intDataBit As Integer = 8
    Dim intBufferSize As Integer = IO_BUFFER_SIZE
    Dim enmMode As enumMode = enumMode.Overlapped

    Dim thrdMainSerial As Thread
    ''' <summary>
    ''' INVALID_HANDLE_VALUE is the closed sentinel tested by isOpen, OverLappedRead and
    ''' OverLappedWrite.
    ''' </summary>
    Dim intHndlComPort As Integer = INVALID_HANDLE_VALUE
    ''' <summary>
    ''' Queue of Byte arrays. The caller's thread appends through SendData, and the worker removes
    ''' from the front in WriteAll.
    ''' </summary>
    Dim collToWrite As New Collection
    Dim boolWriteThreadOpen As Boolean = False
    ''' <summary>
    ''' Appended to by OverLappedRead on the worker thread and emptied by Input.
    ''' </summary>
    Dim strReceiveBuffer As String = ""
    Dim bytEventCharacter As Byte = 0
    Dim strLastError As String = ""
    ''' <summary>
    ''' Set for the length of a ReadAllData or WriteAll pass; the other routine waits up to about 5
    ''' s for it to clear.
    ''' </summary>
    Dim boolCommandInProgress As Boolean = False
    ''' <summary>
    ''' Set by OverLappedWrite after a write timeout and cleared by MainSerialLoop once it has
    ''' re-armed its wait.
    ''' </summary>
    Dim boolResetReadWait As Boolean = False

    Private thrdReadWrite As Thread
    ''' <summary>
    ''' Set by MainSerialLoop and cleared by ReadWriteData before it reads.
    ''' </summary>
    Private boolReadFlag As Boolean
    ''' <summary>
    ''' Set by SendData and cleared by ReadWriteData before it calls WriteAll.
    ''' </summary>
    Private boolWriteFlag As Boolean
    ''' <summary>
    ''' Set by StopReadWrite; ReadWriteData clears it as it exits.
    ''' </summary>
    Private ReadWriteThreadCancel As Boolean
    Dim ReadWriteThreadIsAlive As Boolean
    Private WriteOSEvent As OVERLAPPED
    Private ReadOSEvent As OVERLAPPED
    Private pWriteOverlapped As IntPtr
    Private pReadOverlapped As IntPtr

#End Region

#Region " Win 32 API "

    <DllImport("kernel32.dll", EntryPoint:="BuildCommDCB")> _
    Private Shared Function BuildCommDCB(ByVal lpDef As String, _
        ByRef lpDCB As DCB) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ClearCommError")> _
    Private Shared Function ClearCommError(ByVal hFile As Integer, ByVal lpErrors As Integer, ByVal l As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")> _
    Private Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateEvent")> _
    Private Shared Function CreateEvent(ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpName As String) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CreateFile")> _
    Private Shared Function CreateFile(<MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="EscapeCommFunction")> _
    Private Shared Function EscapeCommFunction(ByVal hFile As Integer, ByVal ifunc As Long) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FormatMessage")> _
    Private Shared Function FormatMessage(ByVal dwFlags As Integer, ByVal lpSource As Integer, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpBuffer As String, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    End Function

    Private Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, _
                    ByVal lpSource As Integer, _
                    ByVal dwMessageId As Integer, _
                    ByVal dwLanguageId As Integer, _
                    ByVal lpBuffer As System.Text.StringBuilder, _
                    ByVal nSize As Integer, _
                    ByVal Arguments As Integer) _
                    As Integer

    <DllImport("kernel32.dll", EntryPoint:="GetCommModemStatus")> _
    Private Shared Function GetCommModemStatus(ByVal hFile As Integer, ByRef lpModemStatus As Integer) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommState")> _
    Private Shared Function GetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetCommTimeouts")> _
    Private Shared Function GetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetLastError")> _
    Private Shared Function GetLastError() As Integer
    End Function

    ''' <summary>
    ''' bWait 0 returns the current result without blocking.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetOverlappedResult")> _
    Private Shared Function GetOverlappedResult(ByVal hFile As Integer, ByVal lpOverlapped As IntPtr, ByRef lpNumberOfBytesTransferred As Integer, ByVal bWait As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CancelIo")> _
    Private Shared Function CancelIo(ByVal hFile As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="PurgeComm")> _
    Private Shared Function PurgeComm(ByVal hFile As Integer, ByVal dwFlags As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ReadFile")> _
    Private Shared Function ReadFile(ByVal hFile As Integer, ByVal Buffer As IntPtr, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommTimeouts")> _
    Private Shared Function SetCommTimeouts(ByVal hFile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommState")> _
    Private Shared Function SetCommState(ByVal hCommDev As Integer, ByRef lpDCB As DCB) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetupComm")> _
    Private Shared Function SetupComm(ByVal hFile As Integer, ByVal dwInQueue As Integer, ByVal dwOutQueue As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommMask")> _
    Private Shared Function SetCommMask(ByVal hFile As Integer, ByVal lpEvtMask As Integer) As Integer
    End Function

    ''' <summary>
    ''' Mask receives the events that fired. With an OVERLAPPED, the call returns at once and the
    ''' event signals later.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="WaitCommEvent")> _
    Private Shared Function WaitCommEvent(ByVal hFile As Integer, ByRef Mask As enumEventMasks, ByRef lpOverlap As OVERLAPPED) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WaitForSingleObject")> _
    Private Shared Function WaitForSingleObject(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WriteFile")> _
    Private Shared Function WriteFile(ByVal hFile As Integer, ByVal Buffer As IntPtr, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As IntPtr) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="ResetEvent")> _
    Private Shared Function ResetEvent(ByVal hEvent As Integer) As Integer
    End Function

    Private Const PURGE_RXABORT As Integer = &H2
    Private Const PURGE_RXCLEAR As Integer = &H8
    Private Const PURGE_TXABORT As Integer = &H1
    Private Const PURGE_TXCLEAR As Integer = &H4

    ''' <summary>
    ''' &amp;H80000000 is negative as an Integer; Or-ing it with GENERIC_WRITE still yields both
    ''' access bits.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = &H3
    Private Const INVALID_HANDLE_VALUE As Integer = -1

    Private Const IO_BUFFER_SIZE As Integer = 1024
    Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Private Const ERROR_IO_PENDING As Integer = 997
    ''' <summary>
    ''' Return codes of WaitForSingleObject: WAIT_OBJECT_0 means signalled, and WAIT_TIMEOUT means
    ''' the wait ran out.
    ''' </summary>
    Private Const WAIT_OBJECT_0 As Integer = 0
    Private Const ERROR_IO_INCOMPLETE As Integer = 996
    Private Const WAIT_TIMEOUT As Integer = 258
    Private Const INFINITE As Integer = -1

    Private Const EV_BREAK As Integer = &H40
    Private Const EV_CTS As Integer = &H8
    Private Const EV_DSR As Integer = &H10
    Private Const EV_ERR As Integer = &H80
    Private Const EV_RING As Integer = &H100
    Private Const EV_RLSD As Integer = &H20
    Private Const EV_RXCHAR As Integer = &H1
    Private Const EV_RXFLAG As Integer = &H2
    Private Const EV_TXEMPTY As Integer = &H4

#End Region

End Class
