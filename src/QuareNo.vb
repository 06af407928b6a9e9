' Talks to a serial-port device that reports speed, torque, weight and status flags and accepts
' torque and acceleration load tables. Public members and property setters only build
' RequestPacket objects and put them on DynQueue through QueueDynPacket. DynHandler is the one
' loop that sends them, one exchange at a time through IssueCommand, and it falls back to a
' round-robin poll list when the queue is empty. A good reply goes to ProcessResponse, which calls
' the routine stored with the request; those routines refresh the My* fields that the property
' getters read, under SyncLock Me where the getters also lock. Test start builds the load tables
' in StartTestInternal, and for ASM test types the final start is deferred until
' CheckASMLoadUpdate sees speed above 4.
Imports QUARENO.Elledor.Data

Partial Public Class QuareNo
    Inherits Dyn

    ''' <summary>
    ''' DynQueue is dequeued on the DynHandler thread, so the count is read under the same lock.
    ''' Poll commands never enter the queue, so they are not counted here.
    ''' </summary>
    Public Overrides ReadOnly Property CurrentCommandQueueCount() As Integer
        Get
            SyncLock DynQueue
                Return DynQueue.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' ProcessResponse writes MyLastDynError only for entries queued with RecordErrorFlag True.
    ''' Nothing in this class clears it, so it holds the last recorded error until a caller assigns
    ''' a new value.
    ''' </summary>
    Public Overrides Property LastDynError() As DynErrors
        Get
            Return MyLastDynError
        End Get
        Set(value As DynErrors)
            MyLastDynError = value
        End Set
    End Property

    ''' <summary>
    ''' Queues the start-up sequence after communications are (re)established. HealthCheckComplete
    ''' is cleared first, so IsReady and CurrentMotorStatus stay false until the HEALTH_CHECK
    ''' reply runs ProcessHealthCheck.
    ''' </summary>
    Private Sub LoadInitialCommands()
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "LoadInitialCommands", "Starting ...")

        ' Holding the DynQueue lock for the whole batch keeps these requests next to each other in
        ' the queue. QueueDynPacket takes the same lock again, which SyncLock allows on the owning
        ' thread. The queued order is STOP_AUTO_LOAD, DISABLE_ABSORBER, motor off, version, health
        ' check, then the calibration reads.
        SyncLock DynQueue
            'Initialize device
            HealthCheckComplete = False
            StopTest()                              'Stop any ongoing test.
            AbsorberEnabled = False                 'Disable absorber
            SetMotor(MotorState.Off)                'Turn the motor off

            GetFirmwareVersion()
            GetHealthCheck()

            Dim Counter As Byte
            ' Counter runs from 0 through 8 inclusive, so nine GET_CAL_VALUES requests are queued.
            ' ProcessGetCalValues finds the channel in each request's data byte, not in the reply.
            For Counter = &H0 To &H8 : GetCalValues(Counter) : Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Queues the same queries as LoadInitialCommands but no stop, absorber or motor commands.
    ''' HealthCheckComplete is not cleared, and there is no outer lock, so requests from other
    ''' threads can land between these.
    ''' </summary>
    Public Overrides Sub RefreshProperies()
        GetFirmwareVersion()
        GetHealthCheck()

        Dim Counter As Byte
        For Counter = &H0 To &H8 : GetCalValues(Counter) : Next

    End Sub

    'The output queue structure implements the notion of a queue command entry.  Each
    'queue entry consists of both queue control flags and a DYN packet object.  The 
    'queue control flags determine processing of the DYN packet.
    Private Class QueueEntry
        ''' <summary>
        ''' Pairs one request with its error flag and the routine that will receive the reply data.
        ''' </summary>
        Public Sub New(ByVal RecordErrorFlag As Boolean, ByVal EntryRequestPacket As RequestPacket, ByVal EntryProcessDelegate As ProcessDelegate)
            Me.EntryRecordErrorFlag = RecordErrorFlag
            Me.EntryRequestPacket = EntryRequestPacket
            Me.EntryProcessDelegate = EntryProcessDelegate
        End Sub

        ''' <summary>
        ''' When True, an error status in the reply is stored in MyLastDynError. Poll entries,
        ''' calibration reads, resets and zero/span read-backs use False.
        ''' </summary>
        Public EntryRecordErrorFlag As Boolean

        Public EntryRequestPacket As RequestPacket
        ''' <summary>
        ''' May be Nothing. A successful reply is then discarded once its status is recorded.
        ''' </summary>
        Public EntryProcessDelegate As ProcessDelegate

    End Class

    'This is the main thread function.  It's primary purpose is to
    'process Dyn commands.
    Private Sub DynHandler(ByVal state As Object)
        ' The counter is incremented before each use, so the first poll uses slot 1 (raw
        ' readings), then slot 2, then slot 0, and so on around the list.
        Dim LocalPollCommandsCounter As Integer = 0
        ' Slot 0 (GET_READINGS) is always filled, so the search loop below always ends. Slots 1
        ' and 2 become Nothing when their background flag is off.
        Dim LocalPollCommands(2) As QueueEntry
        LocalPollCommands(0) = New QueueEntry(False, New RequestPacket(Packet.PacketCommand.GET_READINGS), AddressOf ProcessGetReadings)

        LocalPollCommands(1) = New QueueEntry(False, New RequestPacket(Packet.PacketCommand.GET_RAW_READINGS), AddressOf ProcessGetRawReadings)
        ' The background flags are read once, when the handler starts. Changing them later has no
        ' effect on this list.
        If Not MyIncludeBackgroundRawReadings Then
            LocalPollCommands(1) = Nothing
        End If
        LocalPollCommands(2) = New QueueEntry(False, New RequestPacket(Packet.PacketCommand.GET_STATUS), AddressOf ProcessGetStatus)
        If Not MyIncludeBackgroundStatus Then
            LocalPollCommands(2) = Nothing
        End If

        'Continuous loop to process Dyn commands.
        Do While Not AbortRequested
            Dim FoundQueueEntry As Boolean = False
            Dim ThisQueueEntry As QueueEntry = Nothing
            'First check if we have entries on the output Queue
            SyncLock DynQueue
                ' Queued commands take priority. Each pass takes at most one entry, and polling
                ' happens only when the queue is empty, so a steady flow of queued commands holds
                ' off the polls.
                Dim LocalCount As Integer = DynQueue.Count
                If LocalCount > 0 Then
                    ThisQueueEntry = DynQueue.Dequeue()
                    FoundQueueEntry = False
                    Debug.WriteLine(ThisQueueEntry.EntryRequestPacket.Command.ToString)
                End If
            End SyncLock

            ' Each empty slot costs a 50 ms sleep. With both optional polls off, the counter
            ' passes slots 1 and 2 before reaching 0, which adds 100 ms before every GET_READINGS.
            Do While ThisQueueEntry Is Nothing
                'OK, we need to get the next periodic command to process.
                LocalPollCommandsCounter += 1
                If LocalPollCommandsCounter >= LocalPollCommands.Length Then LocalPollCommandsCounter = 0
                ThisQueueEntry = LocalPollCommands(LocalPollCommandsCounter)
                If ThisQueueEntry Is Nothing Then
                    System.Threading.Thread.Sleep(50)
                Else
                    FoundQueueEntry = True
                End If
            Loop

            'We are good to go!  We have the command to process so let's just go process it!
            If Not ThisQueueEntry.EntryRequestPacket.Command = Packet.PacketCommand.GET_READINGS And Not ThisQueueEntry.EntryRequestPacket.Command = Packet.PacketCommand.GET_RAW_READINGS Then
                Debug.WriteLine(String.Format("Issuing {0}", ThisQueueEntry.EntryRequestPacket.Command.ToString))
            End If
            ' Logged for every command, polls included, together with the running communication
            ' error count.
            LogFunctions.WriteLog(LogFunctions.LogLevels.Warning, "DynHandler", "Issuing-Cmd:" & ThisQueueEntry.EntryRequestPacket.Command.ToString & "  ErrorCount:" & CommErrorCount.ToString)
            ' An exception from the port or from a process delegate drops this entry only; it is
            ' logged and the loop goes on with the next command.
            Try
                ' IssueCommand returns Nothing when no good reply came after its retries. The
                ' entry is then dropped, not queued again.
                Dim LocalResponsePacket = IssueCommand(ThisQueueEntry.EntryRequestPacket)
                If LocalResponsePacket Is Nothing Then
                Else
                    ProcessResponse(LocalResponsePacket, ThisQueueEntry)
                End If
            Catch ex As Exception
                LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "DynHandler", "ex:'" & ex.Message & "'")
            End Try

            ' AbortRequested is checked only at the top of the loop. A stop request waits for the
            ' exchange in progress, which can include several 2.5 s read timeouts.
            System.Threading.Thread.Sleep(50)
        Loop

    End Sub

    ''' <summary>
    ''' Sends one packet and reads the reply frame: a three-byte header (echoed command, total frame
    ''' length, status), the data bytes, and one checksum byte. There are at most two send attempts.
    ''' The function returns a ResponsePacket only on Success and Nothing otherwise. It also
    ''' maintains CommErrorCount and the recovery step after a communication loss.
    ''' </summary>
    Private Function IssueCommand(ByVal CommandPacket As Packet) As ResponsePacket
        ' A Static local keeps its value between calls on this instance. It starts False, so the
        ' initial command batch is not queued on the first good exchange. It is set only after
        ' CommErrorCount passes CommErrorCountErrorLevel, and it fires on the next success.
        Static FirstCommLoadCommands As Boolean = False

        Dim ReturnResponsePacket As ResponsePacket = Nothing
        LastCommStatus = Dyn.DynCommStatus.Pending

        Dim CommandId As Packet.PacketCommand = CommandPacket.Command
        Dim CommandRetryCounter As Integer
        Dim ReceiveRetryCounter As Integer

        'Let's do some work and send the command
        Dim CalcChecksum As Byte
        Dim ReceivedChecksum As Byte
        Dim CheckSumBytesRead As Integer = 0
        Dim HeaderBytesRead As Integer = 0
        ' Three bytes: the echoed command, the total frame length and the response status.
        Dim HeaderByteArray(2) As Byte
        Dim DataBytesRead As Integer = 0
        Dim DataByteArray(0) As Byte
        Dim TotalBytesRead As Integer
        TotalBytesRead = 0
        Dim LogStr As New System.Text.StringBuilder
        Dim SendCommandPacketData As Byte()
        SendCommandPacketData = CommandPacket.GetBytes()

        Dim PacketStr As New System.Text.StringBuilder
        ' Built once and logged before every attempt. The long name is looked up from the first
        ' outgoing byte, which is the command.
        PacketStr.Append("(" & SendCommandPacketData.Length.ToString("000") & ")") : PacketStr.Append(" ->")
        For Each ThisByte As Byte In SendCommandPacketData
            PacketStr.Append(String.Format(" {0:X2}", ThisByte))
        Next
        PacketStr.Append(" (" & CommandPacket.GetCommandLongName(SendCommandPacketData(0)) & ")")

        ' Two attempts, 0 and 1. A timeout, a bad checksum, or a reply whose first byte is not the
        ' sent command leaves the status short of Success and causes one resend.
        For CommandRetryCounter = 0 To 1
            ' Each attempt starts Pending, so a retry after a timeout or bad checksum reads its
            ' own reply.
            LastCommStatus = Dyn.DynCommStatus.Pending
            CheckSumBytesRead = 0
            HeaderBytesRead = 0
            DataBytesRead = 0
            TotalBytesRead = 0

            ' Drops stale bytes, such as the tail of an earlier reply, so that the header read
            ' starts at this reply.
            DynCommPort.DiscardInBuffer()

            LogFunctions.WriteLog(LogFunctions.LogLevels.Information, "->", PacketStr.ToString.TrimEnd)
            DynCommPort.Write(SendCommandPacketData, 0, SendCommandPacketData.Length)

            ' The timeout applies to each Read call, not to the whole reply. A frame that arrives
            ' in pieces can take longer than 2.5 s in total.
            DynCommPort.ReadTimeout = 2500
            For ReceiveRetryCounter = 0 To 0
                Try
                    CheckSumBytesRead = 0
                    HeaderBytesRead = 0
                    DataBytesRead = 0
                    TotalBytesRead = 0
                    CalcChecksum = 0
                    ReceivedChecksum = 0

                    'Read the header from the Dyn so that we know what and how much data
                    'follows
                    Do While HeaderBytesRead < HeaderByteArray.Length
                        Try
                            ' Read can return fewer bytes than requested, so the loop keeps
                            ' reading until all three header bytes have arrived.
                            Dim BytesRead As Integer = DynCommPort.Read(HeaderByteArray, HeaderBytesRead, HeaderByteArray.Length - HeaderBytesRead)
                            HeaderBytesRead += BytesRead
                            TotalBytesRead += BytesRead
                        Catch ex As Exception
                            'If an exception is throws a read timeout occurred (good)
                            'else this is a fatal error, the serial port was closed (BAD)
                            HeaderBytesRead = 0
                            ' Resetting the count to 0 makes the header check below fail and keeps
                            ' a partial header out of the log.
                            LastCommStatus = Dyn.DynCommStatus.Timeout
                            Exit Do
                        End Try
                    Loop

                    ' A header whose first byte is not the sent command is ignored. The status
                    ' stays Pending, nothing more is read, and the leftover bytes are cleared by
                    ' DiscardInBuffer before the resend.
                    If HeaderByteArray(0) = CommandId AndAlso HeaderBytesRead = 3 Then
                        For Each ThisByte As Byte In HeaderByteArray
                            CalcChecksum = Packet.UpdateChecksum(CalcChecksum, ThisByte)
                        Next

                        'Read the data + checksum
                        Dim DataLength As Integer = CInt(HeaderByteArray(1)) - 4
                        If DataLength > 0 Then
                            ReDim DataByteArray(DataLength - 1)
                            Do While DataBytesRead < DataByteArray.Length
                                Try
                                    Dim BytesRead As Integer = DynCommPort.Read(DataByteArray, DataBytesRead, DataByteArray.Length - DataBytesRead)
                                    DataBytesRead += BytesRead
                                    TotalBytesRead += BytesRead
                                Catch ex As Exception
                                    'If an exception is throws a read timeout occurred (good)
                                    'else this is a fatal error, the serial port was closed (BAD)
                                    LastCommStatus = Dyn.DynCommStatus.Timeout
                                    Exit Do
                                End Try
                            Loop
                        Else
                            DataBytesRead = 0
                            ' ReDim to -1 makes a zero-length array, so the ResponsePacket gets
                            ' empty data rather than Nothing.
                            ReDim DataByteArray(-1)
                        End If

                        ' Still Pending means every data byte arrived. A data-read timeout has
                        ' already set Timeout and skips the checksum read.
                        If LastCommStatus = Dyn.DynCommStatus.Pending Then
                            ReceivedChecksum = 0
                            If DataBytesRead > 0 Then
                                For Each ThisByte As Byte In DataByteArray
                                    CalcChecksum = Packet.UpdateChecksum(CalcChecksum, ThisByte)
                                Next
                            End If
                            Try
                                ' The running checksum has been fed every header and data byte
                                ' through Packet.UpdateChecksum. The received byte must match it
                                ' exactly for the frame to count as Success.
                                ReceivedChecksum = CByte(DynCommPort.ReadByte)
                                CheckSumBytesRead += 1
                                TotalBytesRead += 1
                                If ReceivedChecksum = CalcChecksum Then
                                    ' Header byte 0 becomes the response command and header byte 2
                                    ' the response status. ProcessResponse then decides from that
                                    ' status whether the routine runs.
                                    ReturnResponsePacket = New ResponsePacket(CType(HeaderByteArray(0), Packet.PacketCommand), CType(HeaderByteArray(2), ResponseStatus), DataByteArray)
                                    LastCommStatus = Dyn.DynCommStatus.Success
                                Else
                                    LastCommStatus = Dyn.DynCommStatus.BadChecksum
                                End If
                            Catch ex As Exception
                                LastCommStatus = Dyn.DynCommStatus.Timeout
                            End Try
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure not caught by the inner read handlers ends this attempt with
                    ' status Unknown.
                    LastCommStatus = Dyn.DynCommStatus.Unknown
                End Try

                ' Any error while building the log text is swallowed, so logging cannot change the
                ' communication status.
                Try
                    LogStr.Clear()
                    LogStr.Append("(" & TotalBytesRead.ToString("000") & ")") : LogStr.Append(" <-")
                    If HeaderBytesRead > 0 Then
                        For ThisByteNo As Integer = 0 To HeaderBytesRead - 1
                            LogStr.Append(String.Format(" {0:X2}", HeaderByteArray(ThisByteNo)))
                        Next
                    End If
                    If DataBytesRead > 0 Then
                        For ThisByteNo As Integer = 0 To DataBytesRead - 1
                            LogStr.Append(String.Format(" {0:X2}", DataByteArray(ThisByteNo)))
                        Next
                    End If
                    If CheckSumBytesRead > 0 Then LogStr.Append(String.Format(" {0:X2}", ReceivedChecksum))
                    If HeaderBytesRead > 0 Then
                        LogStr.Append(" (" & CommandPacket.GetCommandLongName(HeaderByteArray(0)) & ")")
                    End If
                    LogFunctions.WriteLog(LogFunctions.LogLevels.Information, "<-", LogStr.ToString.TrimEnd)
                Catch ex As Exception
                End Try

                If LastCommStatus = Dyn.DynCommStatus.Success Then Exit For
            Next


            If LastCommStatus = DynCommStatus.Success Then Exit For
        Next
        LogStr = Nothing
        PacketStr = Nothing

        Dim LocalLogLevel As Integer
        ' One good exchange sets the error count back to zero, however many failures came before
        ' it.
        If LastCommStatus = Dyn.DynCommStatus.Success Then
            CommErrorCount = 0
            LocalLogLevel = LogFunctions.LogLevels.Notice

            If FirstCommLoadCommands Then
                FirstCommLoadCommands = False
                LoadInitialCommands()
            End If

        Else
            CommErrorCount += 1
            ' The count is capped at 9999, so a long outage cannot overflow it.
            If CommErrorCount > 9999 Then CommErrorCount = 9999
            LocalLogLevel = LogFunctions.LogLevels.Error
        End If
        ' This check runs after every call, successes included. While the count is above the
        ' level, the recovery flag stays set, and the ready text starting with F is reported.
        ' IsReady and CurrentMotorStatus compare the same count.
        If CommErrorCount > CommErrorCountErrorLevel Then
            FirstCommLoadCommands = True
            SetupDynReadyInfo("ProcessStatusBytes", "F,Communications Timeout")
        End If
        ' After two failed attempts the For counter reads 2, so CmdRtyCnt:2 in the log marks an
        ' exchange whose retries all failed.
        LogFunctions.WriteLog(LocalLogLevel, "IssueCommand", "CommSts:" & LastCommStatus.ToString & "  ErrorCount:" & CommErrorCount.ToString & " (" & CommErrorCountErrorLevel.ToString & ")  CmdRtyCnt:" & CommandRetryCounter.ToString & "  RcvRtyCnt:" & ReceiveRetryCounter.ToString & "  (BytesRecevied:" & HeaderBytesRead.ToString & ", " & DataBytesRead.ToString & ", " & CheckSumBytesRead.ToString & ", " & TotalBytesRead.ToString & ")")

        Return ReturnResponsePacket
    End Function


    Private Sub ProcessResponse(ByVal ThisResponsePacket As ResponsePacket, ByVal ThisQueueEntry As QueueEntry)
        'This is the main routine to process a device response packet.   What we need to do here
        'is call the entry process routine and update the DYN error message.

        LastResponseStatus = ThisResponsePacket.Status

        If ThisResponsePacket.Command = Packet.PacketCommand.DOWNLOAD_SPEED Then
        End If

        ' The routine receives the reply data and the request's data bytes; ProcessGetCalValues,
        ' for example, takes its channel from those bytes. An exception thrown by the routine is
        ' caught by DynHandler's Try.
        If LastResponseStatus = ResponseStatus.ERROR_NONE Then
            If Not ThisQueueEntry.EntryProcessDelegate Is Nothing Then
                'All is well so we can trying call the queue entry process routine
                ThisQueueEntry.EntryProcessDelegate.Invoke(ThisResponsePacket.Data, ThisQueueEntry.EntryRequestPacket.GetDataBytes)
            End If
        Else
            'Oops, we have a real problem here -- an error was returned in the response packet.
            'This will need some refinement to display appropriate error messages, but for now
            'we'll just the failed request along with the response error.
            Dim ErrorString As String
            Try
                ' For a request with one data byte 0x03, this builds "ReqLen:01-03".
                Dim ReqData As Byte() = ThisQueueEntry.EntryRequestPacket.GetDataBytes
                ErrorString = "ReqLen:" & ReqData.Length.ToString("00") & "-"
                For Each DataByte As Byte In ReqData
                    ErrorString &= DataByte.ToString("X2") & " "
                Next
                ErrorString = ErrorString.TrimEnd()
                ErrorString = String.Format("QuareNo error {0} during {1}  ({2})", ThisResponsePacket.Status.ToString, ThisResponsePacket.Command.ToString, ErrorString)
            Catch ex As Exception
                ErrorString = ex.Message
            End Try
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "ProcessResponse", ErrorString)
            Debug.WriteLine(ErrorString)

            Dim LocalLastDynError = GetCommonDynError(ThisResponsePacket.Status)
            ' Every error status is logged and mapped, but it is stored only when the entry was
            ' queued with RecordErrorFlag True.
            If ThisQueueEntry.EntryRecordErrorFlag Then MyLastDynError = LocalLastDynError

        End If

    End Sub

    ''' <summary>
    ''' Maps each ResponseStatus to the DynErrors member of the same name. Any status not listed
    ''' becomes ERROR_UNKNOWN. Every result other than ERROR_NO_ERROR is also logged at Critical
    ''' level.
    ''' </summary>
    Private Function GetCommonDynError(ByVal LocalError As ResponseStatus) As DynErrors
        Dim LastDynError As DynErrors
        Select Case LocalError
            Case ResponseStatus.ERROR_NONE
                LastDynError = DynErrors.ERROR_NO_ERROR
            Case ResponseStatus.ERROR_TIMEOUT
                LastDynError = DynErrors.ERROR_TIMEOUT
            Case ResponseStatus.ERROR_CHECKSUM
                LastDynError = DynErrors.ERROR_CHECKSUM
            Case ResponseStatus.ERROR_UNKNOWN_COMMAND
                LastDynError = DynErrors.ERROR_UNKNOWN_COMMAND
            Case ResponseStatus.ERROR_NOT_AVALIABLE
                LastDynError = DynErrors.ERROR_NOT_AVALIABLE
            Case ResponseStatus.ERROR_ROLLER_MOVING
                LastDynError = DynErrors.ERROR_ROLLER_MOVING
            Case ResponseStatus.ERROR_BAD_OFFSET_COUNTS
                LastDynError = DynErrors.ERROR_BAD_OFFSET_COUNTS
            Case ResponseStatus.ERROR_BAD_SPAN_COUNTS
                LastDynError = DynErrors.ERROR_BAD_SPAN_COUNTS
            Case ResponseStatus.ERROR_SPAN_UNITS
                LastDynError = DynErrors.ERROR_SPAN_UNITS
            Case ResponseStatus.ERROR_BAD_FS_UNITS
                LastDynError = DynErrors.ERROR_BAD_FS_UNITS
            Case ResponseStatus.ERROR_BAD_CHANNEL
                LastDynError = DynErrors.ERROR_BAD_CHANNEL
            Case ResponseStatus.ERROR_PAU_CLIPPING
                LastDynError = DynErrors.ERROR_PAU_CLIPPING
            Case ResponseStatus.ERROR_AUTO_MODE
                LastDynError = DynErrors.ERROR_AUTO_MODE
            Case ResponseStatus.ERROR_DATA_LENGTH
                LastDynError = DynErrors.ERROR_DATA_LENGTH
            Case ResponseStatus.ERROR_MOTOR_RUNNING
                LastDynError = DynErrors.ERROR_MOTOR_RUNNING
            Case ResponseStatus.ERROR_ROLLERS_STOPPED
                LastDynError = DynErrors.ERROR_ROLLERS_STOPPED
            Case ResponseStatus.ERROR_LIFT_UP
                LastDynError = DynErrors.ERROR_LIFT_UP
            Case ResponseStatus.ERROR_PAU_ENABLED
                LastDynError = DynErrors.ERROR_PAU_ENABLED
            Case ResponseStatus.ERROR_INVALID_PARAMETER
                LastDynError = DynErrors.ERROR_INVALID_PARAMETER
            Case Else
                LastDynError = DynErrors.ERROR_UNKNOWN
        End Select

        If Not LastDynError = DynErrors.ERROR_NO_ERROR Then
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "GetCommonDynError", "DynErr:" & LastDynError.ToString)
        End If

        Return LastDynError

    End Function


    ''' <summary>
    ''' The queue is first in, first out, so requests go out in call order. SetTorque's
    ''' value-then-enable pair and the two-block table downloads depend on that. The packet is sent
    ''' later on the DynHandler thread, so returning from here does not mean it was sent.
    ''' </summary>
    Private Sub QueueDynPacket(ByVal RecordErrorFlag As Boolean, ByVal PacketToQueue As RequestPacket, ByVal PacketProcessDelegate As ProcessDelegate)
        'With the common method being specified above, we can determine the responseFormat and construct
        'the appropriate ResponsePacket along with a callback command queue entry.
        Dim DynOutputPackage As New QueueEntry(RecordErrorFlag, PacketToQueue, PacketProcessDelegate)

        SyncLock (DynQueue)
            DynQueue.Enqueue(DynOutputPackage)
        End SyncLock

    End Sub


    ''' <summary>
    ''' The whole data field is decoded as ASCII. StartTestInternal later compares FirmwareVersion
    ''' to decide whether to send the hot acceleration table.
    ''' </summary>
    Private Sub ProcessGetVersion(ByVal Data() As Byte, ByVal Param() As Byte)
        'Dyn version command responds with us XXX characters..  We need
        'to put these together into a single string for display.
        FirmwareVersion = System.Text.Encoding.ASCII.GetString(Data)
        SetProperty("Version", FirmwareVersion)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "Version", "Firmware Version:" & FirmwareVersion)

    End Sub

    ''' <summary>
    ''' The reply holds little-endian Int16 values at offsets 0, 2, 4, 8, 10 and 12. Bytes 6-7 and
    ''' 14-15 are not read, and bytes 16-18 are the three status bytes. A reply shorter than 19
    ''' bytes throws part way through, and the fields read before the failing offset keep their new
    ''' values.
    ''' </summary>
    Private Sub ProcessGetRawReadings(ByVal Data() As Byte, ByVal Param() As Byte)
        ' Locks on Me, as the Speed, Torque, Acceleration and RollersMoving getters do, so that
        ' readers do not see a half-updated set of values.
        SyncLock (Me)
            MyRawAcceleration = BitConverter.ToInt16(Data, 0)
            MyRawSpeed = BitConverter.ToInt16(Data, 2)
            MyRawPAUCommand = BitConverter.ToInt16(Data, 4)
            MyRawTorque = BitConverter.ToInt16(Data, 8)
            MyRawWeight = BitConverter.ToInt16(Data, 10)
            MyRawTemperature = BitConverter.ToInt16(Data, 12)
            ' Raw-reading polls feed the same status decoding as GET_STATUS, so they also update
            ' lift state, fault flags and ready text.
            ProcessStatusBytes(New Byte() {Data(16), Data(17), Data(18)})
        End SyncLock

        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "GetRawReadings", String.Format("ACC:{0:####0}, SPD:{1:####0}, Cmd:{2:####0}, Tor:{3:####0}, W:{4:####0}, TMP:{5:####0}, Sts:{6:X2}{7:X2}{8:X2}", _
                                                             MyRawAcceleration, MyRawSpeed, MyRawPAUCommand, MyRawTorque, MyRawWeight, MyRawTemperature, Data(16), Data(17), Data(18)))
    End Sub

    ''' <summary>
    ''' The reply must have at least three bytes; both the decoder and the log line read Data(0)
    ''' through Data(2).
    ''' </summary>
    Private Sub ProcessGetStatus(ByVal Data() As Byte, ByVal Param() As Byte)
        SyncLock (Me)
            ProcessStatusBytes(Data)
        End SyncLock
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "GetStatus", String.Format("Bytes:{0}  Byte0:{1:X2} Byte1:{2:X2} Byte2:{3:X2}", Data.Length, Data(0), Data(1), Data(2)))

    End Sub

    ''' <summary>
    ''' Decodes the three status bytes into the My* fields. BitArray index 0 is bit 0, the least
    ''' significant bit, of the byte. The method also runs the lift state timer and refreshes the
    ''' ready text. Callers hold the lock on Me.
    ''' </summary>
    Private Sub ProcessStatusBytes(ByVal Data() As Byte)
        ' Starts False, so the first report with bit 0 clear counts as a change to up and opens a
        ' Moving window.
        Static LastLiftUp As Boolean
        Static LiftTransitionEnd As Date
        Dim LiftUp As Boolean
        Dim PreviousLiftState As LiftState
        Dim Flags As BitArray
        Dim ReadyInfo As String

        Flags = New BitArray(New Byte() {Data(0)})
        LiftUp = Not Flags(0)
        PreviousLiftState = MyLiftState
        If Not LiftUp = LastLiftUp Then
            ' The window is 2 s when the lift goes up and MyLiftTransitionTime seconds when it
            ' goes down. For example, if bit 0 goes from 1 to 0 at 10:00:00, the state is Moving
            ' until 10:00:02, and the first status after that reports Up.
            LiftTransitionEnd = Date.Now.Add(TimeSpan.FromSeconds(IIf(LiftUp, 2, MyLiftTransitionTime)))
            MyLiftState = LiftState.Moving
            LastLiftUp = LiftUp
        End If
        If MyLiftState = LiftState.Moving Then
            ' Once the window has passed, the state follows bit 0: set means Down and clear means
            ' Up. This also settles a Moving state set by SetLift when the bit has not changed and
            ' the earlier window has already ended.
            If Date.Now > LiftTransitionEnd Then MyLiftState = IIf(Flags(0), LiftState.Down, LiftState.Up)
        End If
        ' MyLiftStateTime records every change of state, including the switch into Moving.
        If Not PreviousLiftState = MyLiftState Then MyLiftStateTime = Date.Now
        MyRollersMoving = Flags(1)
        MyPAUMask = Flags(2)
        ' The restraint bits are active low: a clear bit means the restraint is in.
        MyRestraint1 = Not Flags(3)
        MyRestraint2 = Not Flags(4)
        If Flags(5) Then MyRollDirection = RollDirection.Forward Else MyRollDirection = RollDirection.Reverse
        MyPAUClipping = Flags(6)
        MyWarmupMotor = Flags(7)

        Flags = New BitArray(New Byte() {Data(1)})
        MyPAUActive = Flags(0)
        MyAugmentedBrakingMask = Flags(1)
        MyAugmentedBrakingActive = Flags(2)

        Flags = New BitArray(New Byte() {Data(2)})
        My240VPower = Flags(0)
        MyPAUTemperatureFault = Flags(1)
        ' When over-temperature checking is disabled, the PAU and motor temperature faults are
        ' forced False, so IsReady ignores them.
        If Not MyPAUOverTempEnabled Then MyPAUTemperatureFault = False
        MyDriveHeatSinkFault = Flags(2)
        MyMotorTemperatureFault = Flags(3)
        If Not MyMotorOverTempEnabled Then MyMotorTemperatureFault = False
        MyMotorDriveFault = Flags(4)

        ' The ready text always starts with "T," or "F,". SetupDynReadyInfo logs only when this
        ' text changes.
        If Not IsReady Then ReadyInfo = "F,Not Ready" Else ReadyInfo = "T,Ready"
        SetupDynReadyInfo("ProcessStatusBytes", ReadyInfo)
    End Sub

    ''' <summary>
    ''' Only logs the test type that StartTest recorded. The reply data is not used.
    ''' </summary>
    Private Sub ProcessStartAutoLoad(ByVal Data() As Byte, ByVal Param() As Byte)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "StartAutoLoad", "LastType:" & Last_TestType.ToString)
    End Sub

    ''' <summary>
    ''' Keeps the last text in a Static local and logs each change. It returns False when the first
    ''' letter is F, in either case, and True otherwise, including for an empty string.
    ''' </summary>
    Private Function SetupDynReadyInfo(ByVal sTag As String, ByVal sInfo As String) As Boolean
        Static LastReadyInfo As String = ""
        If Not LastReadyInfo = sInfo Then
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "ProcessStatusBytes", "Ready Status from '" & LastReadyInfo & "' to '" & sInfo & "'")
            LastReadyInfo = sInfo
        End If
        If UCase(Left(LastReadyInfo, 1)) = "F" Then
            Return False
        Else
            Return True
        End If
    End Function


    'End of Private Implemetation
#Region "Public parameters/routines"
    'Return the lift status.  This may be called by a front-end
    'software module at any time, so it needs to be thread-safe.
    Public Overrides ReadOnly Property Lift(Optional ByVal TargetAxle As Axle = Axle.All) As LiftState
        Get
            ' Returns the single lift state for any TargetAxle value.
            Return MyLiftState
        End Get
    End Property


    'Command the lift to go up or down.
    Public Overrides Sub SetLift(ByVal State As LiftState, Optional ByVal TargetAxle As Axle = Axle.All)
        ' Does nothing when the stored state already equals the request. Otherwise Lift reads
        ' Moving at once, before the device acts, and ProcessStatusBytes later settles the state
        ' from the lift bit.
        If Not State = MyLiftState Then
            MyLiftState = LiftState.Moving
            MyLiftStateTime = Date.Now
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "SetLift", State.ToString())
            'Check to see if we have to actually motor the lift to move
            If State = LiftState.Down Then
                ' Lift commands are queued with RecordErrorFlag True, so a refusal from the device
                ' shows up in LastDynError.
                QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.LOWER_LIFT), Nothing)
            Else
                QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.RAISE_LIFT), Nothing)
            End If
        End If

    End Sub


    'Speed is always in MPH.
    Public Overrides ReadOnly Property Speed(ByVal Units As UnitConversion.Speed.SpeedUnits) As Double
        Get
            ' The counter exists only for the log line. Past 999999 it is set back so that it
            ' still fits the six-digit format.
            Static GetSpeedCounter As Long = 0

            Dim SpeedValue As Double
            SyncLock Me
                GetSpeedCounter += 1
                If GetSpeedCounter > 999999 Then GetSpeedCounter = 9
                ' The filter runs only when the deviation trigger is above 0. It writes its result
                ' back into MySpeedDataPoint under the same lock; otherwise the last stored point
                ' is returned unfiltered.
                If MySpeedFilterDeviationTrigger > 0 Then
                    MySpeedDataPoint = DynFilterDataPoint(MySpeedFilterType, MySpeedDataPointHistory, MySpeedFilterDeviationTrigger, MySpeedFilterCount, 2000, 15000, "SPD-")
                End If
                SpeedValue = UnitConversion.Speed.Convert(MySpeedDataPoint.Value, UnitConversion.Speed.SpeedUnits.SpeedUnitsMph, Units)
            End SyncLock

            LogFunctions.WriteLog(LogFunctions.LogLevels.Information, "Speed", "Cnt:" & GetSpeedCounter.ToString("000000") & " Speed:" & SpeedValue.ToString("0.00") & " (" & MySpeedDataPoint.Value.ToString("0.00") & ") @ " & New Date(MySpeedDataPoint.Timestamp).ToString("HH:mm:ss.ff"))

            ' Every Speed read can start the deferred ASM load. This call runs outside the lock.
            CheckASMLoadUpdate()

            Return SpeedValue
        End Get

    End Property


    Public Overrides ReadOnly Property DAXWeight(ByVal Units As UnitConversion.Weight.WeightUnits) As Double
        Get
            ' The stored weight is in pounds and is read without the lock.
            Dim WeightValue As Double = UnitConversion.Weight.Convert(MyWeight, UnitConversion.Weight.WeightUnits.WeightUnitsPounds, Units)
            LogFunctions.WriteLog(LogFunctions.LogLevels.Information, "DAXWeight", "DAXWeight:" & WeightValue.ToString("000.00"))
            Return WeightValue
        End Get

    End Property

    Public Overrides ReadOnly Property BearingTemperature(ByVal Units As UnitConversion.Temperature.TemperatureUnits) As Double
        Get
            ' The stored temperature is in Celsius and is read without the lock.
            Dim TemperatureValue As Double = UnitConversion.Temperature.ConvertTemperature(MyTemperature, UnitConversion.Temperature.TemperatureUnits.TemperatureUnitsCelsius, Units)
            LogFunctions.WriteLog(LogFunctions.LogLevels.Information, "BTemp", "BearingTemperature:" & TemperatureValue.ToString("0.0"))
            Return TemperatureValue
        End Get

    End Property

    Public Overrides ReadOnly Property Acceleration(ByVal Units As UnitConversion.Acceleration.AccelerationUnits) As Double
        Get
            Static GetAccelerationCounter As Long = 0

            Dim AccelerationValue As Double
            SyncLock Me
                GetAccelerationCounter += 1
                If GetAccelerationCounter > 999999 Then GetAccelerationCounter = 9
                If MyAccelerationFilterDeviationTrigger > 0 Then
                    MyAccelerationDataPoint = DynFilterDataPoint(MyAccelerationFilterType, MyAccelerationDataPointHistory, MyAccelerationFilterDeviationTrigger, MyAccelerationFilterCount, 2000, 15000, "ACC-")
                End If
                ' The stored acceleration is in mph per second.
                AccelerationValue = UnitConversion.Acceleration.Convert(MyAccelerationDataPoint.Value, UnitConversion.Acceleration.AccelerationUnits.AccelerationUnitsMPHpS, Units)
            End SyncLock

            LogFunctions.WriteLog(LogFunctions.LogLevels.Information, "Accel", "Cnt:" & GetAccelerationCounter.ToString("000000") & " Accel:" & AccelerationValue.ToString("0.00") & " (" & MyAccelerationDataPoint.Value.ToString("0.00") & ") @ " & New Date(MyAccelerationDataPoint.Timestamp).ToString("HH:mm:ss.ff"))

            Return AccelerationValue
        End Get

    End Property


    'Returns whether or not the DYN has power.
    Public Overrides ReadOnly Property HasPower() As Boolean
        Get
            ' Reading this property has a side effect. With no power it clears ASMLoadDataLoaded,
            ' which blocks CheckASMLoadUpdate until a StartTest with INIT loads the data again.
            Dim Result As Boolean = My240VPower
            If Not Result Then ASMLoadDataLoaded = False
            Return Result
        End Get
    End Property


    'Returns whether or not the DYN is ready to be used.
    Public Overrides ReadOnly Property IsReady() As Boolean
        Get
            ' All conditions must hold. HealthCheckComplete is cleared by LoadInitialCommands and
            ' set only by ProcessHealthCheck, and the communication error count must not exceed
            ' its level.
            If (HealthCheckComplete And My240VPower And Not MyMotorDriveFault And Not MyMotorTemperatureFault And Not MyDriveHeatSinkFault And Not MyPAUTemperatureFault And Not MyPAUTemperatureFault And CommErrorCount <= CommErrorCountErrorLevel) Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property


    Public Overrides ReadOnly Property MotorFault() As Boolean
        Get
            Return MyMotorDriveFault
        End Get
    End Property


    Public Overrides ReadOnly Property MotorOverTemp() As Boolean
        Get
            Return MyMotorTemperatureFault
        End Get
    End Property


    'Returns whether the PAU is over temperature.
    Public Overrides ReadOnly Property PAUOverTemp() As Boolean
        Get
            Return MyPAUTemperatureFault
        End Get
    End Property


    Public Overrides ReadOnly Property RightRestraintIn() As Boolean
        Get
            ' Right uses restraint 1 (status byte 0, bit 3) and left uses restraint 2 (bit 4).
            ' When restraints are disabled, both sides report in.
            If MyRestraintsEnabled Then
                Return MyRestraint1
            Else
                Return True
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property LeftRestraintIn() As Boolean
        Get
            If MyRestraintsEnabled Then
                Return MyRestraint2
            Else
                Return True
            End If
        End Get
    End Property


    ''' <summary>
    ''' LiftOverride and EStop both return False every time. No status bit feeds either of them.
    ''' </summary>
    Public Overrides ReadOnly Property LiftOverride() As Boolean
        Get
            Return False
        End Get
    End Property


    Public Overrides ReadOnly Property EStop() As Boolean
        Get
            Return False
        End Get
    End Property


    'Speed is always in MPH.
    Public Overrides ReadOnly Property SpeedDataPoint(ByVal Units As UnitConversion.Speed.SpeedUnits) As Dyn.DataPoint
        Get
            ' Locked because the Speed getter's filter replaces this point under the same lock.
            SyncLock (Me)
                Return MySpeedDataPoint
            End SyncLock
        End Get

    End Property


    Public Overrides ReadOnly Property RollersMoving() As Boolean
        Get
            SyncLock (Me)
                Return MyRollersMoving
            End SyncLock
        End Get

    End Property

    'Torque is always in Foot-pounds
    Public Overrides ReadOnly Property Torque(ByVal Units As UnitConversion.Torque.TorqueUnits) As Double
        Get
            Static GetTorqueCounter As Long = 0

            Dim TorqueValue As Double

            ' Same pattern as Speed: the filter runs only with a positive trigger, and the stored
            ' value is in foot-pounds.
            SyncLock Me
                GetTorqueCounter += 1
                If GetTorqueCounter > 999999 Then GetTorqueCounter = 9
                If MyTorqueFilterDeviationTrigger > 0 Then
                    MyTorqueDataPoint = DynFilterDataPoint(MyTorqueFilterType, MyTorqueDataPointHistory, MyTorqueFilterDeviationTrigger, MyTorqueFilterCount, 2000, 15000, "TRQ-")
                End If
                TorqueValue = UnitConversion.Torque.Convert(MyTorqueDataPoint.Value, UnitConversion.Torque.TorqueUnits.TorqueUnitsFootPounds, Units)
            End SyncLock

            LogFunctions.WriteLog(LogFunctions.LogLevels.Information, "Torque", "Cnt:" & GetTorqueCounter.ToString("000000") & " Torque:" & TorqueValue.ToString("0.000") & " (" & MyTorqueDataPoint.Value.ToString("0.000") & ") @ " & New Date(MyTorqueDataPoint.Timestamp).ToString("HH:mm:ss.ff"))

            ' Torque reads can also start the deferred ASM load.
            CheckASMLoadUpdate()

            Return TorqueValue
        End Get

    End Property


    Public Overrides Sub SetMotor(ByVal State As MotorState)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "SetMotor", State.ToString)
        ' Off sends data byte 0; any other state sends 1.
        If State = MotorState.Off Then
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CLY_MOTOR_ON_OFF, New Byte() {&H0}), Nothing)
        Else
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CLY_MOTOR_ON_OFF, New Byte() {&H1}), Nothing)
        End If

    End Sub


    'Set the motor forward or reverse
    Public Overrides Sub SetMotorDirection(ByVal State As MotorDirection)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "SetMotorDirection", State.ToString)
        ' Forward sends 1 and Reverse sends 0.
        Select Case State
            Case MotorDirection.Forward
                QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CLY_MOTOR_DIRECTION, New Byte() {&H1}), Nothing)
            Case MotorDirection.Reverse
                QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CLY_MOTOR_DIRECTION, New Byte() {&H0}), Nothing)
            ' Unknown queues nothing.
            Case MotorDirection.Unknown
        End Select

    End Sub


    Public Overrides Sub SetTorque(ByVal Torque As Double, ByVal Units As UnitConversion.Torque.TorqueUnits)
        ' The device takes foot-pounds.
        Torque = UnitConversion.Torque.Convert(Torque, Units, UnitConversion.Torque.TorqueUnits.TorqueUnitsFootPounds)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "SetTorque", String.Format("Value:{0:###0.00}", Torque))
        ' Requests of 0.1 ft-lb or less send zero torque and disable the absorber, instead of
        ' sending a small value.
        If Torque <= 0.1 Then
            Dim TorqueBytes As Byte() = BitConverter.GetBytes(CShort(0))
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.SEND_TORQUE_VALUE, TorqueBytes), Nothing)
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.DISABLE_ABSORBER), Nothing)
        Else
            ' The value is sent in tenths of a foot-pound as a two-byte Int16. For example, 25.37
            ' becomes CShort(253.7) = 254, sent as FE 00 on a little-endian machine. Above 3276.7,
            ' CShort throws OverflowException and nothing is queued.
            Dim TorqueBytes As Byte() = BitConverter.GetBytes(CShort(Torque * 10))
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.SEND_TORQUE_VALUE, TorqueBytes), Nothing)
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.ENABLE_ABSORBER), Nothing)
        End If

    End Sub

    Public Overrides Property AbsorberEnabled As Boolean
        Get
            ' Reflects status byte 1, bit 0, as last polled, so a read right after a set can still
            ' show the old value.
            Return MyPAUActive
        End Get
        Set(State As Boolean)
            ' The first branch is never taken, so every set logs and queues ENABLE_ABSORBER or
            ' DISABLE_ABSORBER, whatever the current state.
            If 1 = 0 AndAlso State = MyPAUActive Then
            Else
                LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "AbsorberEnabled", String.Format("Enable Absorber:{0}", State.ToString))
                Dim CommandId As Packet.PacketCommand = IIf(State, Packet.PacketCommand.ENABLE_ABSORBER, Packet.PacketCommand.DISABLE_ABSORBER)
                QueueDynPacket(True, New RequestPacket(CommandId), Nothing)
            End If
        End Set
    End Property

    'This property allows the determination of the current status of the motor.  The motor status
    'can be:  Unknown, Disabled or Enabled.
    Public Overrides ReadOnly Property CurrentMotorStatus() As MotorStatus
        Get
            ' Unknown until the health check is done, power is present and communication is within
            ' its error level. After that, status byte 0, bit 7 chooses Enabled or Disabled.
            Dim CurrentMotorStatusLocal As MotorStatus = MotorStatus.Unknown
            If HealthCheckComplete And My240VPower And CommErrorCount <= CommErrorCountErrorLevel Then
                If MyWarmupMotor Then
                    CurrentMotorStatusLocal = MotorStatus.Enabled
                Else
                    CurrentMotorStatusLocal = MotorStatus.Disabled
                End If
            End If

            Return CurrentMotorStatusLocal

        End Get
    End Property


    Public Overrides ReadOnly Property CurrentRollDirection() As RollDirection
        Get
            Dim CurrentRollDirectionLocal As RollDirection = RollDirection.Unknown
            ' Without the 240 V power flag the result is Unknown. The log line still shows the
            ' stored direction.
            If My240VPower Then
                CurrentRollDirectionLocal = MyRollDirection
            End If

            LogFunctions.WriteLog(LogFunctions.LogLevels.Warning, "RollDir", "RollDirection:" & MyRollDirection.ToString & "  (Spd:" & MySpeedDataPoint.Value.ToString("0.0") & ")")
            Return CurrentRollDirectionLocal

        End Get
    End Property

    Public Overrides ReadOnly Property TimeSinceLastDataUpdate() As Single
        Get
            ' The timestamp is in ticks. For example, 15,000,000 ticks since the last speed point
            ' gives 1.5 s.
            Return (Date.Now.Ticks - MySpeedDataPoint.Timestamp) / TimeSpan.TicksPerSecond
        End Get
    End Property


    Public Overrides Sub SetAugmentedBraking(ByVal Enabled As Boolean)
        ' The base class runs first, then AUG_BRAKING is queued with 1 for enabled or 0 for
        ' disabled.
        MyBase.SetAugmentedBraking(Enabled)
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.AUG_BRAKING, New Byte() {IIf(Enabled, 1, 0)}), Nothing)
    End Sub

    ''' <summary>
    ''' Stores the test inputs for the deferred restart. ASM2525 and ASM5015 tests load their tables
    ''' without starting; every other type starts at once.
    ''' </summary>
    Public Overrides Function StartTest(ByVal TestType As DynTestType, ByVal Inertia As Integer, ByVal TrackLoadHp50 As Double, ByVal TireLossHp50 As Double, Optional ByVal DriveAxleWeight As Integer = Nothing, Optional ByVal ASM5015HP As Double = Nothing, Optional ByVal ASM5015GTRLHP As Double = Nothing, Optional ByVal ASM2525HP As Double = Nothing, Optional ByVal ASM2525GTRLHP As Double = Nothing) As Boolean
        Dim Result As Boolean = True

        Dim StartString As String = ""
        Last_TestType = TestType
        Last_Inertia = Inertia
        Last_TrackLoadHp50 = TrackLoadHp50
        Last_TireLossHp50 = TireLossHp50
        Last_DriveAxleWeight = DriveAxleWeight

        If TestType = DynTestType.ASM2525 Or TestType = DynTestType.ASM5015 Then
            StartString = "INIT, NOSTART"
        Else
            StartString = "INIT, START"
        End If

        Result = StartTestInternal(StartString, TestType, Inertia, TrackLoadHp50, TireLossHp50, DriveAxleWeight, ASM5015HP, ASM5015GTRLHP, ASM2525HP, ASM2525GTRLHP)
        ' The deferred-start flag is set only when a NOSTART load succeeded. The Speed and Torque
        ' getters act on it through CheckASMLoadUpdate.
        If Result And StartString.Contains("NOSTART") Then
            ASMLoadUpdateRequired = True
        Else
            ASMLoadUpdateRequired = False
        End If
        Return Result

    End Function

    ''' <summary>
    ''' Builds a 121-entry speed torque table and a 201-entry acceleration torque table and queues
    ''' their downloads. START_AUTO_LOAD is queued last unless sControl contains NOSTART. With INIT,
    ''' the computed loads are stored in the Last_ fields; without INIT, the stored loads are
    ''' reused.
    ''' </summary>
    Private Function StartTestInternal(ByVal sControl As String, ByVal TestType As DynTestType, ByVal Inertia As Integer, ByVal TrackLoadHp50 As Double, ByVal TireLossHp50 As Double, Optional ByVal DriveAxleWeight As Integer = Nothing, Optional ByVal ASM5015HP As Double = Nothing, Optional ByVal ASM5015GTRLHP As Double = Nothing, Optional ByVal ASM2525HP As Double = Nothing, Optional ByVal ASM2525GTRLHP As Double = Nothing) As Boolean
        ' Static locals in an instance method are kept for each instance. They hold the
        ' acceleration tables last sent, so an identical table is not downloaded again.
        Static LastAccelTable() As Byte = Nothing
        Static LastAccelHotTable() As Byte = Nothing

        Dim Result As Boolean = True
        Dim ASM5015CorrectedHp As Single
        Dim ASM2525CorrectedHp As Single

        Dim SpeedTableMemoryStream As System.IO.MemoryStream = Nothing, SpeedTableMemoryStreamDYN As System.IO.MemoryStream = Nothing
        Dim LocalSpeedTable() As Byte, LocalSpeedTableDyn() As Byte
        Dim LocalAccelTable() As Byte = Nothing, LocalAccelHotTable() As Byte = Nothing

        Dim WaitSpeed As Double
        Dim DriveSpeedLow As Double
        Dim DriveSpeedHigh As Double
        Dim DriveSpeedLimit As Double
        Dim ASM5015TRLHp As Double
        Dim ASM5015GTRLLoadHp As Double
        Dim ASM5015Torque As Double
        Dim ASM5015GTRLTorque As Double
        Dim ASM2525TRLHp As Double
        Dim ASM2525GTRLLoadHp As Double
        Dim ASM2525Torque As Double
        Dim ASM2525GTRLTorque As Double
        Dim TRLParaCoeffA As Double
        Dim TRLParaCoeffB As Double
        Dim TRLParaCoeffC As Double
        Dim GTRLParaCoeffA As Double
        Dim GTRLParaCoeffB As Double
        Dim GTRLParaCoeffC As Double
        Dim Idx As Integer

        'Work variables for speed table
        Dim Speed As Double
        Dim TRLHp As Double
        Dim GTRLHp As Double
        Dim ParasiticHp As Double
        Dim SpeedHp As Double
        Dim TRLTorque As Double
        Dim GTRLTorque As Double
        Dim ParasiticTorque As Double
        Dim SpeedTorque As Double
        Dim HTorque As Double

        'Work variables for acceleration table
        Dim Accel As Double
        Dim AccelSI As Double
        Dim Force As Double
        Dim AccelTorque As Double
        Dim AccelMass As Double
        Dim Roll As Double
        Dim ToDyn As Integer

        DriveSpeedLow = 15
        DriveSpeedHigh = 25
        ' When only one ASM value is given, it is copied to the other. For example, ASM5015HP 12
        ' with ASM2525HP 0 makes both 12, and the same holds for the GTRL pair.
        If ASM5015HP > 0 Or ASM2525HP > 0 Then
            If ASM2525HP <= 0 And ASM5015HP > 0 Then ASM2525HP = ASM5015HP
            If ASM5015HP <= 0 And ASM2525HP > 0 Then ASM5015HP = ASM2525HP
            If ASM2525GTRLHP <= 0 And ASM5015GTRLHP > 0 Then ASM2525GTRLHP = ASM5015GTRLHP
            If ASM5015GTRLHP <= 0 And ASM2525GTRLHP > 0 Then ASM5015GTRLHP = ASM2525GTRLHP
        End If

        LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "StartTestInt", "+++ (" & sControl & ") +++")
        LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "StartTestInt", "Type:" & TestType.ToString & "  Inertia:" & Inertia.ToString & "  TRLHP50:" & TrackLoadHp50.ToString("##0.000") & " GTRLHP50:" & TireLossHp50.ToString("##0.000") & "  AxelWeight:" & DriveAxleWeight.ToString & "  15:" & ASM5015HP.ToString("00.0") & "," & ASM5015GTRLHP.ToString("00.0") & " 25:" & ASM2525HP.ToString("00.0") & "," & ASM2525GTRLHP.ToString("00.0") & "  Roll:" & Me.RollDiameter(UnitConversion.Length.LengthUnits.LengthUnitsInches).ToString("0.00") & " RDir:'" & MyRollDirection.ToString.Substring(0, 1))
        'TRL Hp Variable Coefficents
        TRLParaCoeffA = TrackLoadHp50 * 0.35 / 50
        TRLParaCoeffB = TrackLoadHp50 * 0.1 / 50 ^ 2
        TRLParaCoeffC = TrackLoadHp50 * 0.55 / 50 ^ 3
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "TRLCoeff", String.Format("A:{0:+00.00000000E+00;-00.00000000E+00}, B:{1:+00.00000000E+00;-00.00000000E+00}, C:{2:+00.00000000E+00;-00.00000000E+00}", TRLParaCoeffA, TRLParaCoeffB, TRLParaCoeffC))
        'GTRL Hp Variable Coefficents
        GTRLParaCoeffA = TireLossHp50 * 0.76 / 50
        GTRLParaCoeffB = TireLossHp50 * 0.33 / 50 ^ 2
        GTRLParaCoeffC = TireLossHp50 * -0.09 / 50 ^ 3
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "GTRLCoef", String.Format("A:{0:+00.00000000E+00;-00.00000000E+00}, B:{1:+00.00000000E+00;-00.00000000E+00}, C:{2:+00.00000000E+00;-00.00000000E+00}", GTRLParaCoeffA, GTRLParaCoeffB, GTRLParaCoeffC))
        ' Above 200, the axle weight replaces TireLossHp50 with a linear figure. For example, 3000
        ' gives -0.378193 + 9.9621 = 9.5839 hp at 50.
        If DriveAxleWeight > 200 Then
            GTRLParaCoeffA = (-0.378193 + 0.0033207 * DriveAxleWeight) * 0.76 / 50
            GTRLParaCoeffB = (-0.378193 + 0.0033207 * DriveAxleWeight) * 0.33 / 50 ^ 2
            GTRLParaCoeffC = (-0.378193 + 0.0033207 * DriveAxleWeight) * -0.09 / 50 ^ 3
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "GTRLCoef", String.Format("A:{0:+00.00000000E+00;-00.00000000E+00}, B:{1:+00.00000000E+00;-00.00000000E+00}, C:{2:+00.00000000E+00;-00.00000000E+00}", GTRLParaCoeffA, GTRLParaCoeffB, GTRLParaCoeffC))
        End If
        ' When explicit ASM horsepower is given for ASM or ConstantTarget tests, the tire-loss
        ' polynomial is dropped, so the load values below come only from the given GTRL figures.
        If (TestType = DynTestType.ASM5015 Or TestType = DynTestType.ASM2525 Or TestType = DynTestType.ConstantTarget) And (ASM5015HP > 0 Or ASM2525HP > 0) Then
            GTRLParaCoeffA = 0
            GTRLParaCoeffB = 0
            GTRLParaCoeffC = 0
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "GTRLCoef", String.Format("A:{0:+00.00000000E+00;-00.00000000E+00}, B:{1:+00.00000000E+00;-00.00000000E+00}, C:{2:+00.00000000E+00;-00.00000000E+00}", GTRLParaCoeffA, GTRLParaCoeffB, GTRLParaCoeffC))
        End If
        ' The parasitic coefficients are fetched only to be logged, and only when logging is at
        ' Critical or more detailed.
        If LogFunctions.GetMyLogLevel() >= LogFunctions.LogLevels.Critical Then
            Dim ParasiticLossA As Double = ParasiticLossCoefficient(0, ParasiticsVisibility.Hidden, False)
            Dim ParasiticLossB As Double = ParasiticLossCoefficient(1, ParasiticsVisibility.Hidden, False)
            Dim ParasiticLossC As Double = ParasiticLossCoefficient(2, ParasiticsVisibility.Hidden, False)
            LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "ParaCoeff", String.Format("A:{0:+00.00000000E+00;-00.00000000E+00}, B:{1:+00.00000000E+00;-00.00000000E+00}, C:{2:+00.00000000E+00;-00.00000000E+00}", ParasiticLossA, ParasiticLossB, ParasiticLossC))
        End If

        ' Speed plan used by the ASM and ConstantTarget tables: no load up to WaitSpeed 4, and
        ' flat bands of plus or minus 2 mph around the low (15) and high (25) speeds.
        DriveSpeedLimit = 2
        WaitSpeed = 4
        DriveSpeedLow = 15
        ' The default loads come from inertia. For example, 3000 gives 3000 / 227 = 13.22 hp at
        ' the low speed and 3000 / 248 = 12.10 hp at the high speed, unless explicit values are
        ' given.
        ASM5015TRLHp = Inertia / 227
        If ASM5015HP > 0 Then
            ASM5015TRLHp = ASM5015HP
        End If
        ' The GTRL polynomial is evaluated at 15. For a tire loss H, this is 0.228H + 0.0297H -
        ' 0.00243H = 0.25527H.
        ASM5015GTRLLoadHp = DriveSpeedLow * GTRLParaCoeffA + DriveSpeedLow ^ 2 * GTRLParaCoeffB + DriveSpeedLow ^ 3 * GTRLParaCoeffC
        If ASM5015GTRLHP > 0 Then
            ASM5015GTRLLoadHp = ASM5015GTRLHP
        End If

        DriveSpeedHigh = 25
        ASM2525TRLHp = Inertia / 248
        If ASM2525HP > 0 Then
            ASM2525TRLHp = ASM2525HP
        End If
        ASM2525GTRLLoadHp = DriveSpeedHigh * GTRLParaCoeffA + DriveSpeedHigh ^ 2 * GTRLParaCoeffB + DriveSpeedHigh ^ 3 * GTRLParaCoeffC
        If ASM2525GTRLHP > 0 Then
            ASM2525GTRLLoadHp = ASM2525GTRLHP
        End If

        ' ConstantTarget moves the low band to 9 and uses TrackLoadHp50 as both targets. The GTRL
        ' loads already computed at 15 and 25 are kept.
        If TestType = DynTestType.ConstantTarget Then
            DriveSpeedLow = 9
            DriveSpeedHigh = 25
            ASM5015TRLHp = TrackLoadHp50
            ASM2525TRLHp = TrackLoadHp50
        End If

        ' The START rerun from CheckASMLoadUpdate takes the else branch, so it reuses the loads
        ' stored at INIT time.
        If sControl.Contains("INIT") Then
            Last_TRLHP_Low = ASM5015TRLHp
            Last_TRLHP_High = ASM2525TRLHp
            Last_GTRLHP_Low = ASM5015GTRLLoadHp
            Last_GTRLHP_High = ASM2525GTRLLoadHp
            ASMLoadDataLoaded = True
        Else
            ASM5015TRLHp = Last_TRLHP_Low
            ASM2525TRLHp = Last_TRLHP_High
            ASM5015GTRLLoadHp = Last_GTRLHP_Low
            ASM2525GTRLLoadHp = Last_GTRLHP_High
        End If
        ' The correction depends on roll direction at this moment. Unknown falls back to
        ' CurrentRollDirection, so the deferred START rerun recomputes the torques once the
        ' rollers turn.
        ASM5015CorrectedHp = CorrectASMLoad(ASM5015TRLHp)
        ASM2525CorrectedHp = CorrectASMLoad(ASM2525TRLHp, DynTestType.ASM2525)
        ASM5015Torque = ComputeTorqueLbFtFromHorsePower(DriveSpeedLow, ASM5015CorrectedHp)
        ASM5015GTRLTorque = ComputeTorqueLbFtFromHorsePower(DriveSpeedLow, ASM5015GTRLLoadHp)
        ASM2525Torque = ComputeTorqueLbFtFromHorsePower(DriveSpeedHigh, ASM2525CorrectedHp)
        ASM2525GTRLTorque = ComputeTorqueLbFtFromHorsePower(DriveSpeedHigh, ASM2525GTRLLoadHp)

        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "ASMLoad", String.Format("TRLHP{0:00}:{1:#00.00}->{2:#00.00}, {3:#000.00},  GTRLHP{0:00}:{4:#00.00}, {5:#000.00}", DriveSpeedLow, ASM5015TRLHp, ASM5015CorrectedHp, ASM5015Torque, ASM5015GTRLLoadHp, ASM5015GTRLTorque))
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "ASMLoad", String.Format("TRLHP{0:00}:{1:#00.00}->{2:#00.00}, {3:#000.00},  GTRLHP{0:00}:{4:#00.00}, {5:#000.00}", DriveSpeedHigh, ASM2525TRLHp, ASM2525CorrectedHp, ASM2525Torque, ASM2525GTRLLoadHp, ASM2525GTRLTorque))

        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "ASMSpeed", String.Format("ASM-Start:{0:#0.0}, Low:{1:#0.0}, High:{2:#0.0}, Window:{3:#0.0},  Spd:{4:00.0}, RDir:{5})", WaitSpeed, DriveSpeedLow, DriveSpeedHigh, DriveSpeedLimit, MySpeedDataPoint.Value, MyRollDirection.ToString.Substring(0, 1)))
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "SpeedTable", "Idx, Speed,  TRLHP, GTRLHP, ParHP,     HP, Torque, HTorque,  TRLTrq,GTRLTrq, ParTrq")

        SpeedTableMemoryStream = New System.IO.MemoryStream
        SpeedTableMemoryStreamDYN = New System.IO.MemoryStream

        ' There are 121 rows, from 0 to 120 mph in steps of 1. Each row adds two bytes, giving a
        ' 242-byte table.
        For SpeedIdx As Integer = 0 To 120
            Speed = SpeedIdx * 1
            TRLHp = Speed * TRLParaCoeffA + Speed ^ 2 * TRLParaCoeffB + Speed ^ 3 * TRLParaCoeffC
            GTRLHp = Speed * GTRLParaCoeffA + Speed ^ 2 * GTRLParaCoeffB + Speed ^ 3 * GTRLParaCoeffC

            ParasiticHp = ComputeParasiticsHp(Speed, ParasiticsVisibility.Hidden)
            TRLTorque = ComputeTorqueLbFtFromHorsePower(Speed, TRLHp)
            GTRLTorque = ComputeTorqueLbFtFromHorsePower(Speed, GTRLHp)
            ParasiticTorque = ComputeTorqueLbFtFromHorsePower(Speed, ParasiticHp)

            ' Worked bands with the default speeds. Speeds up to 4 get zero. From 5 to 12 the load
            ' rises along a line from 0 at 4 to ASM5015Torque at 13. From 13 to 17 it stays at
            ' ASM5015Torque. From 18 to 22 it follows a line from 17 to 23. From 23 up it is
            ' ASM2525Torque.
            If TestType = DynTestType.ASM5015 Or TestType = DynTestType.ASM2525 Or TestType = DynTestType.ConstantTarget Then
                TRLTorque = 0
                TRLHp = 0
                GTRLTorque = 0
                GTRLHp = 0
                If Speed > WaitSpeed Then
                    If Speed < DriveSpeedLow - DriveSpeedLimit Then
                        TRLTorque = LinearInterpolate(WaitSpeed, 0, DriveSpeedLow - DriveSpeedLimit, ASM5015Torque, Speed)
                        TRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, TRLTorque)
                        ' The GTRL torque is used only when both the low and high GTRL torques are
                        ' positive; otherwise it stays zero.
                        If ASM5015GTRLTorque > 0 And ASM2525GTRLTorque > 0 Then
                            GTRLTorque = LinearInterpolate(WaitSpeed, 0, DriveSpeedLow - DriveSpeedLimit, ASM5015GTRLTorque, Speed)
                            GTRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, GTRLTorque)
                        End If
                    End If
                    If Speed >= DriveSpeedLow - DriveSpeedLimit And Speed <= DriveSpeedLow + DriveSpeedLimit Then
                        TRLTorque = ASM5015Torque
                        TRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, TRLTorque)
                        If ASM5015GTRLTorque > 0 And ASM2525GTRLTorque > 0 Then
                            GTRLTorque = ASM5015GTRLTorque
                            GTRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, GTRLTorque)
                        End If
                    End If
                    If Speed > DriveSpeedLow + DriveSpeedLimit And Speed < DriveSpeedHigh - DriveSpeedLimit Then
                        TRLTorque = LinearInterpolate(DriveSpeedLow + DriveSpeedLimit, ASM5015Torque, DriveSpeedHigh - DriveSpeedLimit, ASM2525Torque, Speed)
                        TRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, TRLTorque)
                        If ASM5015GTRLTorque > 0 And ASM2525GTRLTorque > 0 Then
                            GTRLTorque = LinearInterpolate(DriveSpeedLow + DriveSpeedLimit, ASM5015GTRLTorque, DriveSpeedHigh - DriveSpeedLimit, ASM2525GTRLTorque, Speed)
                            GTRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, GTRLTorque)
                        End If
                    End If
                    If Speed >= DriveSpeedHigh - DriveSpeedLimit Then
                        TRLTorque = ASM2525Torque
                        TRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, TRLTorque)
                        If ASM5015GTRLTorque > 0 And ASM2525GTRLTorque > 0 Then
                            GTRLTorque = ASM2525GTRLTorque
                            GTRLHp = ComputeHorsePowerFromTorqueLbFt(Speed, GTRLTorque)
                        End If
                    End If
                End If
            End If
            ' The 0 mph row stays zero. Above that, the net value is the track load minus tire
            ' loss and parasitics, with negative results clamped to 0.
            SpeedHp = 0 : SpeedTorque = 0 : HTorque = 0
            If Speed > 0 Then
                SpeedHp = TRLHp - GTRLHp - ParasiticHp
                If SpeedHp < 0 Then SpeedHp = 0
                SpeedTorque = TRLTorque - GTRLTorque - ParasiticTorque
                If SpeedTorque < 0 Then SpeedTorque = 0
                HTorque = SpeedTorque
            End If
            LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "SpeedTable", String.Format("{0,3}, {1,5:0.0}, {2,6:0.00}, {3,6:0.00}, {4,5:0.00}, {5,6:0.00}, {6,5:0.0}, {7,5:0.0},     {8,6:00.0}, {9,6:00.0}, {10,6:00.0}", SpeedIdx, Speed, TRLHp, GTRLHp, ParasiticHp, SpeedHp, SpeedTorque, HTorque, TRLTorque, GTRLTorque, ParasiticTorque))

            ' Written in tenths as the low two bytes of an Int32 on a little-endian machine. For
            ' example, 12.34 becomes CInt(123.4) = 123, written as 7B 00.
            SpeedTableMemoryStream.Write(BitConverter.GetBytes(CInt(SpeedTorque * 10)), 0, 2)
            ' HTorque always equals SpeedTorque, so DOWNLOAD_SPEED and DOWNLOAD_HOT_SPEED carry
            ' the same bytes.
            SpeedTableMemoryStreamDYN.Write(BitConverter.GetBytes(CInt(HTorque * 10)), 0, 2)
        Next

        LocalSpeedTable = SpeedTableMemoryStream.ToArray()
        LocalSpeedTableDyn = SpeedTableMemoryStreamDYN.ToArray()
        SpeedTableMemoryStream.Dispose() : SpeedTableMemoryStream = Nothing
        SpeedTableMemoryStreamDYN.Dispose() : SpeedTableMemoryStreamDYN = Nothing

        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.DOWNLOAD_SPEED, LocalSpeedTable), Nothing)
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.DOWNLOAD_HOT_SPEED, LocalSpeedTableDyn), Nothing)

        ' The mass is the vehicle inertia minus the device's own inertia, converted to kilograms.
        ' For example, a 1000 lb difference is 453.6 kg. When the vehicle figure is not larger,
        ' the mass clamps to 0 and every acceleration torque is 0.
        AccelMass = UnitConversion.Weight.Convert(Inertia - Me.Inertia(UnitConversion.Weight.WeightUnits.WeightUnitsPounds), UnitConversion.Weight.WeightUnits.WeightUnitsPounds, UnitConversion.Weight.WeightUnits.WeightUnitsKilograms)
        If AccelMass < 0 Then AccelMass = 0
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelInfo", String.Format("VehicleInertia:{0},   ASMAcceleration:{1}", Inertia, MyIncludeASMAccelerationLoading.ToString))
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelInfo", String.Format("DynInertia:{0},   MassKg:{1:0.0}", Me.Inertia(UnitConversion.Weight.WeightUnits.WeightUnitsPounds), AccelMass))

        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelTable", "Idx, Accel, AccelSI, ForceN, Torque,  ToDyn")
        Roll = Me.RollDiameter(UnitConversion.Length.LengthUnits.LengthUnitsInches)
        SpeedTableMemoryStream = New System.IO.MemoryStream
        ' There are 201 rows, from 0.0 to 20.0 mph/s in steps of 0.1, giving a 402-byte table.
        For AccelIdx As Integer = 0 To 200

            Accel = AccelIdx * 0.1

            ' Converts mph/s to m/s² by way of km/h. For example, 1.0 mph/s gives 1.609344 × 1000
            ' / 3600 = 0.44704.
            AccelSI = UnitConversion.Speed.Convert(Accel, UnitConversion.Speed.SpeedUnits.SpeedUnitsMph, UnitConversion.Speed.SpeedUnits.SpeedUnitsKph) * 1000 / 3600

            Force = AccelSI * AccelMass

            ' Converts newtons to pounds-force and multiplies by the roll radius in feet. For
            ' example, 0.44704 × 453.6 = 202.8 N, which is 45.59 lbf; with an 8.65 in roll this is
            ' about 16.4 lb-ft, sent as 164.
            AccelTorque = Force * 0.2248089 * (Roll / 2) / 12

            ' ASM tests send an all-zero acceleration table unless ASM acceleration loading is
            ' switched on.
            If (TestType = DynTestType.ASM5015 Or TestType = DynTestType.ASM2525) And Not MyIncludeASMAccelerationLoading Then
                AccelTorque = 0
            End If

            ToDyn = CInt(AccelTorque * 10)

            LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelTable", String.Format("{0,3}, {1,5:0.0}, {2,6:0.00}, {3,7:0.0}, {4,6:0.0}, {5,6:0}", AccelIdx, Accel, AccelSI, Force, AccelTorque, ToDyn))

            SpeedTableMemoryStream.Write(BitConverter.GetBytes(ToDyn), 0, 2)
        Next

        LocalAccelTable = SpeedTableMemoryStream.ToArray()

        ' The hot table is the same array as the normal table.
        LocalAccelHotTable = LocalAccelTable

        SpeedTableMemoryStream.Dispose() : SpeedTableMemoryStream = Nothing

        ' Idx records why the table is sent: 0 means identical to the last table sent and skipped,
        ' -1 means INIT or no earlier table, -2 means the length changed, and a positive value is
        ' the first differing byte index plus 1.
        Idx = 0
        If sControl.Contains("INIT") Or IsNothing(LastAccelTable) Then
            Idx = -1
        ElseIf Not LastAccelTable.Length = LocalAccelTable.Length Then
            Idx = -2
        Else
            For WorkIdx As Integer = 0 To LocalAccelTable.Length - 1
                If Not LastAccelTable(WorkIdx) = LocalAccelTable(WorkIdx) Then
                    Idx = WorkIdx + 1
                    Exit For
                End If
            Next
        End If

        ' The 402-byte table goes out in two DOWNLOAD_ACCEL packets, each led by its block
        ' number. Block 0 carries bytes 0-249 and block 1 carries bytes 250-401.
        Dim AccelCommand(250) As Byte
        If Not Idx = 0 Then
            LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelTable", "ACCEL ....... Dyn update required (" & Idx.ToString & ")")

            'Set the ACCEL command data in two blocks and dump to kernal RAM
            AccelCommand(0) = 0 : Array.Copy(LocalAccelTable, 0, AccelCommand, 1, 250)
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.DOWNLOAD_ACCEL, AccelCommand), Nothing)
            ' The second block is 153 bytes: the block number followed by the remaining 152 table
            ' bytes.
            AccelCommand = New Byte(152) {}
            AccelCommand(0) = 1 : Array.Copy(LocalAccelTable, 250, AccelCommand, 1, 152)
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.DOWNLOAD_ACCEL, AccelCommand), Nothing)

            ' Saved only after both blocks are queued, so the next comparison is against what was
            ' queued.
            LastAccelTable = LocalAccelTable
        Else
            LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelTable", "ACCEL ....... Dyn update not needed (" & Idx.ToString & ")")
        End If

        ' The comparison is by text, character by character. For example, "ASMV0.80" sorts after
        ' "ASMV0.79" and gets the hot table, while "ASMV0.79" itself compares equal and does not.
        If StrComp(UCase(FirmwareVersion), "ASMV0.79", CompareMethod.Text) > 0 Then

            Idx = 0
            If sControl.Contains("INIT") Or IsNothing(LastAccelHotTable) Then
                Idx = -1
            ElseIf Not LastAccelHotTable.Length = LocalAccelHotTable.Length Then
                Idx = -2
            Else
                For WorkIdx As Integer = 0 To LocalAccelHotTable.Length - 1
                    If Not LastAccelHotTable(WorkIdx) = LocalAccelHotTable(WorkIdx) Then
                        Idx = WorkIdx + 1
                        Exit For
                    End If
                Next
            End If

            If Not Idx = 0 Then
                LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelTable", "ACCEL_HOT ... Dyn update required (" & Idx.ToString & ")")

                'Set the ACCEL command data in two blocks and dump to kernal RAM
                AccelCommand = New Byte(250) {}
                AccelCommand(0) = 0 : Array.Copy(LocalAccelHotTable, 0, AccelCommand, 1, 250)
                QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.DOWNLOAD_HOT_ACCEL, AccelCommand), Nothing)
                AccelCommand = New Byte(152) {}
                AccelCommand(0) = 1 : Array.Copy(LocalAccelHotTable, 250, AccelCommand, 1, 152)
                QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.DOWNLOAD_HOT_ACCEL, AccelCommand), Nothing)

                LastAccelHotTable = LocalAccelHotTable
            Else
                LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "AccelTable", "ACCEL_HOT ... Dyn update not needed (" & Idx.ToString & ")")
            End If
        End If

        ' Because the queue is first in, first out, the start command goes out only after every
        ' table download queued above.
        If Not sControl.Contains("NOSTART") Then
            QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.START_AUTO_LOAD), AddressOf ProcessStartAutoLoad)

        End If

        Return Result

    End Function

    ''' <summary>
    ''' Runs the deferred START once a NOSTART load is in place and speed has passed 4 mph, the same
    ''' speed as WaitSpeed. Clearing the flag on success limits this to one rerun per StartTest.
    ''' StopTest or a loss of power prevents it.
    ''' </summary>
    Private Function CheckASMLoadUpdate() As Boolean
        Dim Result As Boolean
        If ASMLoadUpdateRequired And ASMLoadDataLoaded AndAlso MySpeedDataPoint.Value > 4 Then
            Result = StartTestInternal("START", Last_TestType, Last_Inertia, Last_TrackLoadHp50, Last_TireLossHp50, Last_DriveAxleWeight, Last_TRLHP_Low, Last_GTRLHP_Low, Last_TRLHP_High, Last_GTRLHP_High)
            If Result Then ASMLoadUpdateRequired = False
        End If

    End Function

    ''' <summary>
    ''' Straight line through two points. For example, (4, 0) and (13, 30) at 8.5 give slope 3.333
    ''' and intercept -13.333, so the result is 15.
    ''' </summary>
    Private Function LinearInterpolate(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal XTarget As Double) As Double
        Dim B1 As Double
        Dim M1 As Double
        ' Equal end values give the constant line Y1.
        Dim Result As Double = Y1

        If Not (Y2 - Y1) = 0 Then
            M1 = (Y2 - Y1) / (X2 - X1)
            B1 = Y1 - M1 * X1
            Result = M1 * XTarget + B1
        End If

        LogFunctions.WriteLog(LogFunctions.LogLevels.Debugging, "LineInter", "X1:" & X1.ToString("000.0") & " Y1:" & Y1.ToString("000.000") & " X2:" & X2.ToString("000.0") & " Y2:" & Y2.ToString("000.000") & "  Tgt:" & XTarget.ToString("000.0") & "  Ret:" & Result.ToString("000.000"))

        Return Result
    End Function

    'Compute the toque to developed for a given acceleration
    Private Function ComputeAccelTorque(ByVal Accel As Double, ByVal MassKg As Double) As Double
        ' Converts mph/s to m/s², multiplies by mass to get newtons, converts to pounds-force,
        ' then multiplies by 6 and divides by the roll diameter in inches.
        Dim AccelSI As Double = UnitConversion.Speed.Convert(Accel, UnitConversion.Speed.SpeedUnits.SpeedUnitsMph, UnitConversion.Speed.SpeedUnits.SpeedUnitsKph) * 1000 / 3600
        Dim Force As Double = AccelSI * MassKg
        Return Force * 0.2248089 * 6 / Me.RollDiameter(UnitConversion.Length.LengthUnits.LengthUnitsInches)
    End Function


    'Stop any rolling test that is running.
    Public Overrides Sub StopTest()
        LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "StopTest", "Command queued ...")
        ' Clears the deferred-start flag, so a NOSTART load still waiting for speed is not started
        ' later.
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.STOP_AUTO_LOAD), Nothing)
        ASMLoadUpdateRequired = False
    End Sub


    'Master EMERGENCY STOP command
    Public Overrides Sub EmergencyStop()
        LogFunctions.WriteLog(LogFunctions.LogLevels.Alert, "EmergencyStop", "Command queued ...")
        ' Queued like every other command, so it goes out after anything already queued and after
        ' the exchange in progress.
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CLY_ESTOP), Nothing)
    End Sub


    'Torque is always in Foot-pounds
    Public Overrides ReadOnly Property PAUCommand(ByVal Units As UnitConversion.Torque.TorqueUnits) As Double
        Get
            ' The stored PAU command is in foot-pounds.
            Return UnitConversion.Torque.Convert(MyPAUCommand, UnitConversion.Torque.TorqueUnits.TorqueUnitsFootPounds, Units)
        End Get

    End Property

    Public ReadOnly Property RawTorque() As Integer
        Get
            ' The raw values come from the last GET_RAW_READINGS reply and are read here without
            ' the lock.
            Return MyRawTorque
        End Get
    End Property

    Public ReadOnly Property RawAcceleration() As Integer
        Get
            Return MyRawAcceleration
        End Get
    End Property

    Public ReadOnly Property RawSpeed() As Integer
        Get
            Return MyRawSpeed
        End Get
    End Property

#End Region

    Private Sub QueueReset()
        ' Reset is queued with RecordErrorFlag False, so an error reply is logged but not stored
        ' in LastDynError.
        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.CLY_RESET), Nothing)
    End Sub

    ''' <summary>
    ''' The reply holds little-endian Int16 offset, span, span units, max units and coefficient at
    ''' offsets 0 to 8, then the channel flags byte at 10 and the calibration flags byte at 11. It
    ''' needs at least 12 bytes.
    ''' </summary>
    Private Sub ProcessGetCalValues(ByVal Data() As Byte, ByVal Param() As Byte)
        Dim ChannelNo As Integer = -1

        Dim Offset As Short = BitConverter.ToInt16(Data, 0)
        Dim Span As Short = BitConverter.ToInt16(Data, 2)
        Dim SpnUnits As Short = BitConverter.ToInt16(Data, 4)
        Dim MaxUnits As Short = BitConverter.ToInt16(Data, 6)
        Dim Coefficient As Short = BitConverter.ToInt16(Data, 8)
        Dim ChannelFlags As Byte = Data(10)
        Dim CalFlags As Byte = Data(11)

        ' The channel comes from the request's first data byte. With no request data it stays -1,
        ' which gives the property key "Channel-01CalData".
        If Not IsNothing(Param) Then If Param.Length > 0 Then ChannelNo = Param(0)
        Dim ErrorString As String = ""
        Try
            ErrorString = "".PadRight(28, "."c)
            ' Looks for a SignalChannel member with this number. Without a match, the name field
            ' stays 28 dots.
            Dim aValues As System.Array = System.Enum.GetValues(GetType(SignalChannel))
            For Each SignalChannelType As SignalChannel In aValues
                If ChannelNo = SignalChannelType Then
                    ErrorString = SignalChannelType.ToString.PadRight(28, "."c).Substring(0, 28)
                    Exit For
                End If
            Next
            ErrorString = ErrorString & " Off:" & Offset.ToString("+00000;-00000") & " Spn:" & Span.ToString("00000") & " SpnUnts:" & SpnUnits.ToString("00000") & " MaxUnts:" & MaxUnits.ToString("00000") & " Coef:" & Coefficient.ToString("+00000;-00000") & " ChnFlgs:0x" & ChannelFlags.ToString("X2") & " CalFlgs:0x" & CalFlags.ToString("X2")
            ' For channel 3 the property key is "Channel03CalData".
            SetProperty("Channel" & ChannelNo.ToString("00") & "CalData", ErrorString)
            ErrorString = "Chan:" & ChannelNo.ToString("0") & "-" & ErrorString
        Catch ex As Exception
            ErrorString = ex.Message
        End Try
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "ProcessGetCalValues", ErrorString)
        Debug.WriteLine(ErrorString)

    End Sub

    Private Sub GetCalValues(ByVal Channel As Byte)
        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.GET_CAL_VALUES, New Byte() {Channel}), AddressOf ProcessGetCalValues)
    End Sub


    Private Sub UseDefaultCals()
        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.USE_DEFAULT_CALS), Nothing)
    End Sub

    Private Sub CalFullScales()
        ' 2750 is sent as BE 0A after the channel byte.
        CalFullScale(SignalChannel.TORQUE, 2750)
        CalFullScale(SignalChannel.TORQUE_REVERSE, 2750)
    End Sub

    Private Sub CalFullScale(ByVal Channel As Byte, ByVal FullScale As Short)
        ' Three bytes: the channel, then the full scale as a little-endian Int16.
        Dim ParamBytes(2) As Byte
        ParamBytes(0) = Channel
        BitConverter.GetBytes(FullScale).CopyTo(ParamBytes, 1)
        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.SET_CHANNEL_UNITS, ParamBytes), Nothing)

    End Sub

    Public Overrides Sub CalZero(ByVal signal As DynSignal?)
        MyBase.CalZero(signal)
        ' With no signal, both torque channels are zeroed.
        If IsNothing(signal) Then
            CalZeroRentadex(SignalChannel.TORQUE)
            CalZeroRentadex(SignalChannel.TORQUE_REVERSE)
        Else
            ' Signals not listed here queue nothing, though the base CalZero has already run.
            Select Case signal
                Case DynSignal.ForwardTorque
                    CalZeroRentadex(SignalChannel.TORQUE)
                Case DynSignal.ReverseTorque
                    CalZeroRentadex(SignalChannel.TORQUE_REVERSE)
                Case DynSignal.Speed
                    CalZeroRentadex(SignalChannel.VELOCITY)
                Case DynSignal.Acceleration
                    CalZeroRentadex(SignalChannel.ACCELERATION)
                Case DynSignal.AxleWeight
                    CalZeroRentadex(SignalChannel.WEIGHT)
                Case DynSignal.DeviceSpecific1
                    CalZeroRentadex(SignalChannel.WGT_R_CHAN)
            End Select
        End If
    End Sub

    Private Sub CalZeroRentadex(ByVal Channel As SignalChannel)
        ' Raw readings are queued before and after the zero, so the log holds the values on both
        ' sides of the calibration. Zeroing the weight channel also queues RESET_PEAK_WEIGHT.
        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.GET_RAW_READINGS), AddressOf ProcessGetRawReadings)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "CalZeroRentadex", "Chnl:" & Channel.ToString.PadRight(14, "."c).Substring(0, 14))
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CALIBRATE_ZERO, New Byte() {Channel}), Nothing)
        ' Only the weight channel also resets the peak weight, and it does so before the
        ' read-back.
        If Channel = SignalChannel.WEIGHT Then
            QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.RESET_PEAK_WEIGHT), Nothing)
        End If
        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.GET_RAW_READINGS), AddressOf ProcessGetRawReadings)
    End Sub


    Public Overrides Sub CalSpan(ByVal Signal As DynSignal, ByVal Value As Double)
        MyBase.CalSpan(Signal, Value)
        ' The plain signals send CALIBRATE_SPAN. The Units signals send SET_CHANNEL_UNITS with the
        ' same scaling.
        Select Case Signal
            Case DynSignal.ForwardTorque
                CalSpanRentadex(SignalChannel.TORQUE, Value)
            Case DynSignal.ReverseTorque
                CalSpanRentadex(SignalChannel.TORQUE_REVERSE, Value)
            Case DynSignal.Speed
                CalSpanRentadex(SignalChannel.VELOCITY, Value)
            Case DynSignal.Acceleration
                CalSpanRentadex(SignalChannel.ACCELERATION, Value)
            Case DynSignal.AxleWeight
                CalSpanRentadex(SignalChannel.WEIGHT, Value)
            Case DynSignal.DeviceSpecific1
                CalSpanRentadex(SignalChannel.WGT_R_CHAN, Value)
            Case DynSignal.ForwardTorqueUnits
                CalSpanUnitsRentadex(SignalChannel.TORQUE, Value)
            Case DynSignal.ReverseTorqueUnits
                CalSpanUnitsRentadex(SignalChannel.TORQUE_REVERSE, Value)
            Case DynSignal.SpeedUnits
                CalSpanUnitsRentadex(SignalChannel.VELOCITY, Value)
            Case DynSignal.AccelerationUnits
                CalSpanUnitsRentadex(SignalChannel.ACCELERATION, Value)
            Case DynSignal.AxleWeightUnits
                CalSpanUnitsRentadex(SignalChannel.WEIGHT, Value)
            Case DynSignal.DeviceSpecific1Units
                CalSpanUnitsRentadex(SignalChannel.WGT_R_CHAN, Value)
        End Select
    End Sub

    Private Sub CalSpanRentadex(ByVal Channel As SignalChannel, ByVal SpanValue As Double)
        Dim DataBytes() As Byte
        Dim FullScale As Short
        ' The scale factor is looked up by the channel's numeric value, so a channel value above 9
        ' throws IndexOutOfRangeException. For example, a factor of 100 and a span of 12.5 give
        ' 1250, sent as E2 04.
        Dim FullScales() As Double = New Double(9) {1000, 100, 10, 1, 10, 1, 100, 1, 10, 1}
        ' Assigning the Double to a Short rounds to the nearest integer. A result beyond the Short
        ' range throws OverflowException before anything is queued.
        FullScale = SpanValue * FullScales(Channel)
        DataBytes = BitConverter.GetBytes(FullScale)

        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.GET_RAW_READINGS), AddressOf ProcessGetRawReadings)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Error, "CalSpanRentadex", "Chnl:" & Channel.ToString.PadRight(14, "."c).Substring(0, 14) & " SpnVal:" & SpanValue.ToString("0000.00") & " Scale:" & FullScales(Channel).ToString("0000") & " ParamVal:" & FullScale.ToString("00000"))
        ' The payload is the channel followed by the little-endian scaled span. The raw-reading
        ' requests before and after it log the values on both sides of the span.
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CALIBRATE_SPAN, New Byte() {Channel, DataBytes(0), DataBytes(1)}), AddressOf ProcessCalSpanRentadex)
        QueueDynPacket(False, New RequestPacket(Packet.PacketCommand.GET_RAW_READINGS), AddressOf ProcessGetRawReadings)
    End Sub

    ''' <summary>
    ''' Writes only the reply length to debug output.
    ''' </summary>
    Private Sub ProcessCalSpanRentadex(ByVal Data() As Byte, ByVal Param() As Byte)
        Debug.WriteLine(Data.Length)
    End Sub

    Private Sub CalSpanUnitsRentadex(ByVal Channel As SignalChannel, ByVal SpanValue As Double)
        Dim DataBytes() As Byte
        Dim FullScale As Short
        ' Same scaling as CalSpanRentadex, but sent with SET_CHANNEL_UNITS and without the surrounding
        ' raw readings.
        Dim FullScales() As Double = New Double(9) {1000, 100, 10, 1, 10, 1, 100, 1, 10, 1}
        FullScale = SpanValue * FullScales(Channel)
        DataBytes = BitConverter.GetBytes(FullScale)

        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.SET_CHANNEL_UNITS, New Byte() {Channel, DataBytes(0), DataBytes(1)}), AddressOf ProcessCalSpanUnitsRentadex)
    End Sub

    ''' <summary>
    ''' Writes only the reply length to debug output.
    ''' </summary>
    Private Sub ProcessCalSpanUnitsRentadex(ByVal Data() As Byte, ByVal Param() As Byte)
        Debug.WriteLine(Data.Length)
    End Sub

    Public Sub SetFanState(ByVal State As Boolean)
        Dim FanState As Byte = IIf(State, 1, 0)
        ' Sends the same CLY_MOTOR_ON_OFF command as SetMotor, with 1 for on and 0 for off.
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CLY_MOTOR_ON_OFF, New Byte() {FanState}), Nothing)
    End Sub

    ''' <summary>
    ''' Needs at least 11 bytes. A shorter reply throws before HealthCheckComplete is set, so
    ''' IsReady stays False. The flag values are only logged; any complete reply marks the health
    ''' check done.
    ''' </summary>
    Private Sub ProcessHealthCheck(ByVal Data() As Byte, ByVal Param() As Byte)
        Dim FlagsA As New BitArray(New Byte() {Data(0)})        'CalStsWord->Byte0
        Dim FlagsB As New BitArray(New Byte() {Data(1)})        'CalStsWord->Byte1
        Dim FlagsC As New BitArray(New Byte() {Data(2)})        'CalStsWord->Byte2
        Dim FlagsD As New BitArray(New Byte() {Data(3)})        'CalStsWord->Byte3
        Dim FlagsE As New BitArray(New Byte() {Data(4)})        'UnCalStsWord->Byte0
        Dim FlagsF As New BitArray(New Byte() {Data(5)})        'UnCalStsWord->Byte1
        Dim FlagsG As New BitArray(New Byte() {Data(6)})        'UnCalStsWord->Byte2
        Dim FlagsH As New BitArray(New Byte() {Data(7)})        'UnCalStsWord->Byte3
        Dim FlagsI As New BitArray(New Byte() {Data(8)})        'NewFsdStsWord->Byte0
        Dim FlagsJ As New BitArray(New Byte() {Data(9)})        'NewFsdStsWord->Byte1
        Dim FlagsK As New BitArray(New Byte() {Data(10)})       'NewFsdStsWord->Byte2

        ' The uncalibrated flags are bits 0, 4, 5 and 6 of byte 0. The two torque channels share
        ' bit 4 and the two weight channels share bit 5, while each channel has its own status
        ' byte.
        DebugHealthCheckCalStatus("Accel", FlagsA(0), FlagsB)
        DebugHealthCheckCalStatus("ForwardTorqueCal", FlagsA(4), FlagsF)
        DebugHealthCheckCalStatus("ReverseTorqueCal", FlagsA(4), FlagsJ)
        DebugHealthCheckCalStatus("LeftWeight", FlagsA(5), FlagsG)
        DebugHealthCheckCalStatus("RightWeight", FlagsA(5), FlagsK)
        DebugHealthCheckCalStatus("Temperature", FlagsA(6), FlagsH)
        HealthCheckComplete = True
    End Sub

    Private Sub DebugHealthCheckCalStatus(ByVal ChannelName As String, ByVal Uncalibrated As Boolean, ByVal Flags As BitArray)
        Dim StatusStr As String = ""
        Try
            ' Each flag prints as the first letter of Boolean.ToString. For example, a status byte
            ' of 0x03 prints Offset:T and Span:T, with every other bit F.
            StatusStr = "Chn:" & ChannelName.PadRight(24, "."c).Substring(0, 24) & " UnCalFlg:" & Uncalibrated.ToString.Substring(0, 1) & "  CalSts-Offset:" & Flags(0).ToString.Substring(0, 1) & " Span:" & Flags(1).ToString.Substring(0, 1) & " SpanUnit:" & Flags(2).ToString.Substring(0, 1) & " MaxUnit:" & Flags(3).ToString.Substring(0, 1) & " Spr4:" & Flags(4).ToString.Substring(0, 1) & " Spr5:" & Flags(5).ToString.Substring(0, 1) & " Spr6:" & Flags(6).ToString.Substring(0, 1) & " NewFlash:" & Flags(7).ToString.Substring(0, 1)
        Catch ex As Exception
            StatusStr = ex.Message
        End Try
        Debug.WriteLine("HealthChkSts-" & StatusStr)
        LogFunctions.WriteLog(LogFunctions.LogLevels.Critical, "HealthChkSts", StatusStr)

    End Sub

    Private Sub GetFirmwareVersion()
        ' Both the version and health check requests use RecordErrorFlag True, unlike the
        ' calibration reads.
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.CLY_VERSION), AddressOf ProcessGetVersion)
    End Sub

    Private Sub GetHealthCheck()
        QueueDynPacket(True, New RequestPacket(Packet.PacketCommand.HEALTH_CHECK), AddressOf ProcessHealthCheck)
    End Sub

    ''' <summary>
    ''' Applies the slope and intercept for the test type and roll direction, clamps the result at
    ''' 0, and then limits the change to at most 2 hp down or 1 hp up from the input.
    ''' </summary>
    Private Function CorrectASMLoad(ByVal InHP As Double, Optional ByVal TestType As DynTestType = DynTestType.ASM5015, Optional ByVal Direction As RollDirection = RollDirection.Unknown) As Double
        Dim OutHP As Double
        Dim ScaleSlope As Double = 1
        Dim ScaleIntercept As Double = 0
        Dim CorrectedHP As Double = InHP

        ' CurrentRollDirection is Unknown without power. Unknown then picks the forward
        ' coefficients, because only Reverse selects the other set.
        If Direction = RollDirection.Unknown Then Direction = Me.CurrentRollDirection

        If TestType = DynTestType.ASM2525 Then
            ScaleSlope = MyASM2525ScaleSlope
            ScaleIntercept = MyASM2525ScaleIntercept
            If Direction = RollDirection.Reverse Then
                ScaleSlope = MyASM2525ScaleSlopeRev
                ScaleIntercept = MyASM2525ScaleInterceptRev
            End If

        Else
            ScaleSlope = MyASM5015ScaleSlope
            ScaleIntercept = MyASM5015ScaleIntercept
            If Direction = RollDirection.Reverse Then
                ScaleSlope = MyASM5015ScaleSlopeRev
                ScaleIntercept = MyASM5015ScaleInterceptRev
            End If

        End If

        CorrectedHP = InHP * ScaleSlope + ScaleIntercept
        If CorrectedHP < 0.0 Then CorrectedHP = 0.0

        ' For example, 10 hp with slope 0.7 gives 7, which is raised to 8; 10 hp with slope 1.2
        ' gives 12, which is lowered to 11.
        If InHP > CorrectedHP Then
            If InHP - CorrectedHP > 2.0 Then CorrectedHP = InHP - 2.0
        Else
            If CorrectedHP - InHP > 1 Then CorrectedHP = InHP + 1.0
        End If

        OutHP = CorrectedHP

        ' The direction actually used is recorded in Last_RollDirection.
        Last_RollDirection = Direction

        LogFunctions.WriteLog(LogFunctions.LogLevels.Warning, "CorrectASMLoad", "InHP:" & InHP.ToString("0.00") & " Slp:" & ScaleSlope.ToString("0.0000") & " Int:" & ScaleIntercept.ToString("0.0000") & " Out:" & CorrectedHP.ToString("0.00") & "  TstTyp:'" & TestType.ToString & "' RDir:'" & Direction.ToString & "' Spd:" & MySpeedDataPoint.Value.ToString("0.0"))

        Return OutHP
    End Function

    ''' <summary>
    ''' Reverses the linear step of CorrectASMLoad without its plus or minus limits, and uses
    ''' Forward coefficients by default. For example, slope 0.9 and intercept 0.5 turn 9.5 into 10.
    ''' A zero slope leaves the input unchanged apart from the clamp at 0.
    ''' </summary>
    Private Function UnCorrectASMLoad(ByVal InHP As Double, Optional ByVal TestType As DynTestType = DynTestType.ASM5015, Optional ByVal Direction As RollDirection = RollDirection.Forward) As Double
        Dim OutHP As Double
        Dim ScaleSlope As Double = 1
        Dim ScaleIntercept As Double = 0
        Dim CorrectedHP As Double

        If TestType = DynTestType.ASM2525 Then
            ScaleSlope = MyASM2525ScaleSlope
            ScaleIntercept = MyASM2525ScaleIntercept
            If Direction = RollDirection.Reverse Then
                ScaleSlope = MyASM2525ScaleSlopeRev
                ScaleIntercept = MyASM2525ScaleInterceptRev
            End If

        Else
            ScaleSlope = MyASM5015ScaleSlope
            ScaleIntercept = MyASM5015ScaleIntercept
            If Direction = RollDirection.Reverse Then
                ScaleSlope = MyASM5015ScaleSlopeRev
                ScaleIntercept = MyASM5015ScaleInterceptRev
            End If

        End If

        CorrectedHP = InHP
        If Not ScaleSlope = 0 Then
            CorrectedHP = InHP - ScaleIntercept
            CorrectedHP /= ScaleSlope
        End If
        If CorrectedHP < 0 Then CorrectedHP = 0

        OutHP = CorrectedHP

        LogFunctions.WriteLog(LogFunctions.LogLevels.Warning, "UnCorrectASMLoad", "InHP:" & InHP.ToString("0.00") & " Slp:" & ScaleSlope.ToString("0.0000") & " Int:" & ScaleIntercept.ToString("0.0000") & " Out:" & CorrectedHP.ToString("0.00") & "  TstTyp:'" & TestType.ToString & "' RDir:'" & Direction.ToString & "' Spd:" & MySpeedDataPoint.Value.ToString("0.0"))

        Return OutHP
    End Function

End Class
