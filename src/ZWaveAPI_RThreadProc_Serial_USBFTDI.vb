' Runs the receive and transmit loop for a Z-Wave interface, either on a serial COM port or on an
' FTDI USB device, and passes received frames to a background processing thread. Each receive
' routine finds and opens its device, calls ZWaveAPIThread_Start_Check and queues InitProc on the
' thread pool. It then loops: it feeds every received byte to ProcessByte and, while GotSOF is
' False, sends one TransmitQ item after clearing GotAck, GotNak and GotByte. Errors jump back to a
' restart label that reopens the device, and ExitReceiveThread, Disabled or plug-in shutdown end
' the thread. ProcessFrame lazily builds a synchronized queue, an AutoResetEvent and a consumer
' thread, and ProcessFrame_Proc drains that queue, dispatching each frame on its second byte.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI

#Region "API Startup"

Partial Friend Class ZWaveAPI
    '===============================================================================================================================================
    'This routine recieves ZWave frames from the network.  If they are ZWave frames, it var dumps any information it recognizes
    'all IO is done in Syncronous Mode with the receive being done in a special thread (started here)
    '===============================================================================================================================================
    Private Sub RThreadProc_Serial()
        ' rx_byte holds the Integer that ReadByte returns; gotex records that a read threw so the
        ' inner read loop can stop.
        Dim rx_byte As Integer
        Dim bytes() As Byte = Nothing
        Dim gotex As Boolean = False

        ' PortInitStatus is the status text for this interface; this routine sets it only to an
        ' empty string or to error and "shutdown" texts.
        PortInitStatus = ""
        'Connect to the interface
restart:
        ' Every recovery path jumps to restart. Any earlier SerialPort is closed first, with
        ' errors ignored, so that a new instance can be built below.
        If rs232 IsNot Nothing Then
            Try
                rs232.Close()
            Catch ex As Exception
            End Try
        End If

        ' ExitReceiveThread is checked before Disabled; it logs and leaves through
        ' SerialInitFailure, which is just the end of the procedure.
        If ExitReceiveThread Then
            LogInfo("Z-Wave interface disabled")
            GoTo SerialInitFailure
        End If
        'If disabled kill thread
        If Disabled Then
            Exit Sub
        End If
        Dim tportnames() As String = Nothing
        Dim tlast As Date = Date.Now
        Dim tfirst As Boolean = True
get_ports:
        ' Polls the system's port names every 2 seconds until one equals gCOMPort, compared
        ' trimmed and lower-cased, so " com3" matches "COM3".
        Try
            tportnames = GetPortNamesWrapper()
        Catch ex As Exception
        End Try
        If tportnames IsNot Nothing AndAlso tportnames.Length > 0 Then
            For Each portname As String In tportnames
                If portname Is Nothing Then Continue For
                If portname.Trim.ToLower = gCOMPort.Trim.ToLower Then
                    GoTo com_port_found
                End If
            Next
        End If
        ' These exit checks sit inside the wait loop so the thread can be stopped while the port
        ' is still missing.
        If ExitReceiveThread Then
            LogInfo("Z-Wave interface disabled")
            Exit Sub
        End If
        'If disabled kill thread
        If Disabled Then
            Exit Sub
        End If
        ' On plug-in shutdown, ExitReceiveThread is also set so that other code sees this thread
        ' as finished.
        If MyHSPI.bShutDown Then
            ExitReceiveThread = True
            Exit Sub
        End If
        ' tlast is re-initialised each time control passes its Dim after restart, so ts is the
        ' wait since this search began. Minutes is the 0–59 component, so the warning fires at
        ' 10:00, 20:00 or 1:00:00 elapsed, and only if a poll lands within that whole second.
        Dim ts As TimeSpan = Date.Now.Subtract(tlast)
        If tfirst Or (ts.Minutes Mod 10 = 0 AndAlso ts.Seconds = 0) Then
            'print message first time through and once every 10 minutes
            tfirst = False
            LogWarning("The serial port (" & gCOMPort & ") was not found in the system.  Will keep waiting for it...")
        End If
        Thread.Sleep(2000)
        GoTo get_ports

com_port_found:

        ' Opens at 115200 baud, 8 data bits, no parity, 1 stop bit; encoding, RTS, DTR and
        ' handshake are set after Open. If any step throws, the handler waits 2 seconds and calls
        ' Open again on the same object. If that also fails, the thread sets ExitReceiveThread and
        ' ends for good, with no further retry.
        Try
            rs232 = New System.IO.Ports.SerialPort
            rs232.PortName = gCOMPort
            rs232.BaudRate = 115200
            rs232.Parity = IO.Ports.Parity.None
            rs232.DataBits = 8
            rs232.StopBits = IO.Ports.StopBits.One
            rs232.Open()
            rs232.Encoding = System.Text.Encoding.Default
            rs232.RtsEnable = True
            rs232.DtrEnable = True
            rs232.Handshake = System.IO.Ports.Handshake.None
        Catch ex As Exception
            Thread.Sleep(2000)
            LogWarning("Cannot configure COM port " & gCOMPort & ", will attempt an open.")
            Try
                rs232.Open()
            Catch ex2 As Exception
                LogDebug(": Exception starting the Z-Wave receive thread for COM: " & ex2.Message)
                LogError(": Cannot open COM port " & gCOMPort & ", exiting. Ex=" & ex2.Message)
                PortInitStatus = "Cannot open COM port " & gCOMPort & ": " & ex2.Message
                ExitReceiveThread = True
                Exit Sub
            End Try
        End Try


        ' Called once the port is open and before controller initialisation is queued.
        ZWaveAPIThread_Start_Check()

        ' PortWentAway is set by the InvalidOperationException handler below. When the port comes
        ' back, the flag is cleared and InitProc is not queued again. Otherwise InitProc runs on a
        ' pool thread, so this thread goes straight on into the receive loop.
        If PortWentAway Then
            ' The port went away, but it came back
            PortWentAway = False
            'Everything should still be intact
        Else
            ThreadPool.QueueUserWorkItem(Sub(a) InitProc(), Me) '  <======================== Init the Controller
        End If

        ' tx_item is reused for each dequeue.
        Dim tx_item As transmitq_item = Nothing
        Try
            ' Each pass checks for exit, drains all pending input byte by byte, and then sends at
            ' most one queued frame.
            While True
                If ExitReceiveThread Or Disabled Then 'Time to exit this thread
                    PortInitStatus = "shutdown"
                    LogInfo("Z-Wave interface disabled.")
                    Try
                        If rs232 IsNot Nothing Then
                            Try
                                rs232.Close()
                            Catch ex As Exception
                            End Try
                            Try
                                rs232.Dispose()
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try

                    Exit Sub 'Kill the thread
                End If
                ' IsOpen is tested first through AndAlso, so BytesToRead is not read on a closed
                ' port here. A failed ReadByte only ends this drain; the remaining bytes are
                ' picked up on a later pass.
                If rs232.IsOpen AndAlso rs232.BytesToRead > 0 Then
                    Do
                        Try
                            gotex = False
                            rx_byte = rs232.ReadByte
                        Catch ex As Exception
                            gotex = True
                        End Try
                        If gotex Then
                            Exit Do
                        End If
                        ProcessByte(rx_byte)
                    Loop While rs232.BytesToRead > 0
                End If

                'Anything to transmit?
                If TransmitQ.Count > 0 And GotSOF = False Then

                    ' The transmit condition uses And, so both sides are always evaluated. The
                    ' flags are cleared before the write so that only values set after this frame
                    ' goes out are seen.
                    Try
                        If TransmitQ.TryDequeue(tx_item) Then
                            If gDebugLog Then
                                LogDebugComm(HIDNID() & " S > " & Debug_Frame(tx_item.buf))
                            End If
                            GotAck = False
                            GotNak = False
                            GotByte = False
                            rs232.Write(tx_item.buf, 0, tx_item.count)
                        End If
                    Catch ex As Exception
                        LogError(": Exception transmitting from port " & gCOMPort & ": " & ex.Message)
                        ' The dequeued item is not put back, so a frame whose write throws is
                        ' dropped while the port is reopened.
                        GoTo restart 'If something happens that we lose control of the port, shut down and start back up
                    End Try
                Else
                    ' Sleeps 3 ms only when nothing was sent and no input is waiting, so a busy
                    ' port is serviced without delay.
                    If rs232.BytesToRead = 0 Then
                        Thread.Sleep(3)
                    End If
                End If
            End While

        Catch ex As System.Threading.ThreadAbortException
            ' Ends the procedure without going back to restart.
            Exit Sub 'If we are aborting the thread kill the API

        Catch ex As ObjectDisposedException
            ' Only the "Safe handle has been closed" message leads back to restart, and only when
            ' the plug-in is not shutting down; any other ObjectDisposedException ends the thread.
            If ex.Message.Contains("Safe handle has been closed") Then
                If MyHSPI.bShutDown Then
                    Exit Sub
                Else
                    LogWarning("Exception(3) with COM port (" & gCOMPort & "): " & ex.Message)
                    LogDebug("=========================================================================================================")
                    LogDebug("=========================================================================================================")
                    LogDebug("Serial Receive (3) Reading COM port: " & ex.Message)
                    LogDebug("=========================================================================================================")
                    LogDebug("=========================================================================================================")
                    PortInitStatus = "COM Error"
                    GoTo restart 'If something happens that we lose control of the port, shut down and start back up
                End If
            Else
                Exit Sub
            End If

        Catch ex As System.InvalidOperationException
            ' This handler sets PortWentAway and then falls through to restart. Once the port
            ' reopens, InitProc is therefore skipped and the flag is cleared.
            LogDebug("=========================================================================================================")
            LogDebug("=========================================================================================================")
            LogDebug("Serial Receive (2) Reading COM port: " & ex.Message)
            LogDebug("=========================================================================================================")
            LogDebug("=========================================================================================================")

            PortInitStatus = "Error reading COM Port"
            PortWentAway = True
        Catch ex As Exception
            ' Any other exception also restarts, but PortWentAway is left unchanged, so InitProc
            ' is queued again unless it was already set.
            LogWarning("Exception(1) with COM port (" & gCOMPort & "): " & ex.Message)
            LogDebug("=========================================================================================================")
            LogDebug("=========================================================================================================")
            LogDebug("Serial Receive (1) Reading COM port: " & ex.Message)
            LogDebug("=========================================================================================================")
            LogDebug("=========================================================================================================")
            PortInitStatus = "Error with COM Port"
        End Try
        GoTo restart
SerialInitFailure:
    End Sub


    '========================================================================================================

    '===============================================================================================================================================
    'This routine recieves ZWave frames from the network.  If they are ZWave frames, it var dumps any information it recognizes
    'all IO is done in Syncronous Mode with the receive being done in a special thread (started here)
    '===============================================================================================================================================
    Private Sub RThreadProc_USBFTDI()
        ' StartupCounter doubles as the device index that is finally passed to FT_OpenByIndex.
        Dim StartupCounter As Integer
        Dim NumBytesTXed As Integer
        Dim NumBytesRXed As Integer
        Dim bytes() As Byte = Nothing

        PortInitStatus = ""

        Dim DeviceOK As Boolean = True 'set to true so that we can fall through on the first entry - no sleep needed before scanning for usb port
        Dim products As String = ""
        Dim tlast As Date = Date.Now
        Dim tfirst As Boolean = True
        'Connect to the interface
restart:
        ' restart for the USB path. While PortWentAway is set, tlast is stamped only on the first
        ' lost pass and kept across retries, so the 10-minute warning timer counts from the loss.
        ' Otherwise tlast is reset to Nothing and tfirst to True.
        If ExitReceiveThread Then Exit Sub
        If Disabled Then Exit Sub
        If PortWentAway Then
            If tlast = Nothing Then
                tlast = Date.Now
            End If
        Else
            tlast = Nothing
            tfirst = True

        End If
        DeviceOK = True
        Try
            ' FT_GetNumberOfDevices fills FT_Device_Count; any nonzero status is treated as a
            ' failure.
            FT_Status = FT_GetNumberOfDevices(FT_Device_Count)

            ' On a first start, any device error ends the thread. Once the device has been
            ' lost (PortWentAway), errors clear DeviceOK instead and lead to the wait-and-retry
            ' block below.
            If FT_Status <> 0 Then
                PortInitStatus = "Cannot find USB Interface (1)"
                If PortWentAway Then
                    DeviceOK = False
                Else
                    GoTo USBInitFailure
                End If
            End If

            If DeviceOK Then
                ' A 64-character buffer that receives each device description, which is then cut
                ' at its first null character.
                products = Space(64)

                ' Devices whose description contains "z-wave" in any case are skipped, and "ASPIRE
                ' RF USB CONTROLLER" stops the scan at its index. With two devices and no match,
                ' the loop ends with StartupCounter = 2, and that value is what gets opened.
                For StartupCounter = 0 To FT_Device_Count - 1

                    FT_Status = FT_GetDeviceString(StartupCounter, products, FT_LIST_BY_INDEX Or FT_OPEN_BY_DESCRIPTION)

                    If FT_Status <> 0 Then
                        PortInitStatus = "Cannot find USB Interface (2)"
                        If PortWentAway Then
                            DeviceOK = False
                        Else
                            Exit Sub
                        End If
                    End If

                    If DeviceOK Then
                        LogInfo("Searching USB, found device: " & products)
                        FT_Description = Left$(products, InStr(1, products, vbNullChar) - 1)

                        If InStr(FT_Description.ToLower, "z-wave") Then
                            Continue For
                        End If
                        If InStr(FT_Description.ToUpper, "ASPIRE RF USB CONTROLLER") Then
                            Exit For
                        End If
                    End If
                Next
            End If

            If DeviceOK Then
                ' The handle of an earlier pass is closed before the device is opened again.
                If FT_Handle <> -1 Then FT_Close(FT_Handle) : FT_Handle = -1
                FT_Status = FT_OpenByIndex(StartupCounter, FT_Handle)
                If FT_Status <> 0 Then
                    PortInitStatus = "Cannot find USB Interface (3)"
                    If PortWentAway Then
                        DeviceOK = False
                    Else
                        GoTo USBInitFailure
                    End If
                End If
            End If

            If DeviceOK Then
                ' Resets the device, purges both buffers, sets 115200 8N1 with no flow control,
                ' raises RTS and DTR, and sets read and write timeouts of 5000 and 1000 ms. Each
                ' status overwrites the one before, so only a failed open is acted on.
                FT_Status = FT_ResetDevice(FT_Handle)
                FT_Status = FT_Purge(FT_Handle, FT_PURGE_RX Or FT_PURGE_TX)

                FT_Status = FT_SetBaudRate(FT_Handle, FT_BAUD_115200)
                FT_Status = FT_SetDataCharacteristics(FT_Handle, FT_DATA_BITS_8, FT_STOP_BITS_1, FT_PARITY_NONE)
                FT_Status = FT_SetFlowControl(FT_Handle, FT_FLOW_NONE, 0, 0)
                FT_Status = FT_SetRts(FT_Handle)
                FT_Status = FT_SetDtr(FT_Handle)



                FT_Status = FT_SetTimeouts(FT_Handle, 5000, 1000)

            End If

        Catch ex As Exception
            ' Before the device has ever been lost, an exception here ends the thread; afterwards
            ' it leads to the wait-and-retry block.
            LogDebug("Exception starting the Z-Wave receive thread for USB: " & ex.Message)
            PortInitStatus = "Cannot start USB Interface due to: " & ex.Message
            If PortWentAway Then
                DeviceOK = False
            Else
                GoTo USBInitFailure
            End If
        End Try

        ' Reached only after an earlier loss: logs on the first pass and at 10-minute marks,
        ' sleeps 5 seconds, and tries the whole open sequence again.
        If PortWentAway And DeviceOK = False Then
            'go wait for the port to come back around
            If ExitReceiveThread Then Exit Sub
            If Disabled Then Exit Sub
            If MyHSPI.bShutDown Then
                ExitReceiveThread = True
                GoTo USBInitFailure
            End If

            Dim ts As TimeSpan = Date.Now.Subtract(tlast)
            If tfirst Or (ts.Minutes Mod 10 = 0 AndAlso ts.Seconds = 0) Then
                'print message first time through and onece every 10 minutes
                tfirst = False
                LogWarning("The USB interface was not found in the system.  Will keep waiting for it...")
            End If


            Thread.Sleep(5000)
            GoTo restart
        End If

        ' The polling loop requires exactly "ok"; any other value written later sends it back to
        ' restart.
        PortInitStatus = "ok"

        ZWaveAPIThread_Start_Check()
        ' Unlike the serial path, InitProc is queued after every successful open, including a
        ' reopen. PortWentAway is never cleared in this routine, so once set, later open failures
        ' keep retrying instead of ending the thread.
        ThreadPool.QueueUserWorkItem(Sub(a) InitProc(), Me) '  <======================== Init the Controller

        Dim tx_item As transmitq_item = Nothing
        While True
            Try
                If ExitReceiveThread Or Disabled Then 'Time to exit this thread
                    PortInitStatus = "shutdown"
                    Exit While 'Kill the thread
                End If

                If PortInitStatus <> "ok" Then
                    GoTo restart
                End If

                Try
                    ' FT_GetQueueStatus reports how many bytes are waiting. Exactly that many are
                    ' read into FT_In_Buffer and passed to ProcessByte in order, and DoEvents then
                    ' pumps messages on this thread.
                    FT_Status = FT_GetQueueStatus(FT_Handle, FT_RxQ_Bytes)
                    If FT_RxQ_Bytes > 0 Then
                        FT_Status = FT_Read_Bytes(FT_Handle, FT_In_Buffer, FT_RxQ_Bytes, NumBytesRXed)

                        If NumBytesRXed <> 0 Then
                            For counter As Integer = 0 To NumBytesRXed - 1
                                ProcessByte(FT_In_Buffer(counter))
                            Next
                        End If
                        Application.DoEvents()
                        Application.DoEvents()

                    End If
                Catch ex As Exception
                    ' A read error marks the device as lost, so the restart waits and retries
                    ' instead of ending the thread.
                    LogError(": Exception reading from " & FT_Description & ": " & ex.Message)
                    PortWentAway = True
                    GoTo restart
                End Try

                'Anything to transmit?
                If TransmitQ.Count > 0 And GotSOF = False Then

                    Try
                        If TransmitQ.TryDequeue(tx_item) Then
                            ' Same gating and flag clearing as the serial path. The write status
                            ' and NumBytesTXed are not examined.
                            LogDebugComm(HIDNID() & " S > " & Debug_Frame(tx_item.buf))
                            GotAck = False
                            GotNak = False
                            GotByte = False

                            FT_Status = FT_Write_Bytes(FT_Handle, tx_item.buf, tx_item.count, NumBytesTXed)
                        End If
                    Catch ex As Exception
                        LogError(": Exception transmitting from " & FT_Description & ": " & ex.Message)
                        PortWentAway = True
                        GoTo restart
                    End Try
                Else
                    ' Sleeps 10 ms on every pass that sends nothing, even when bytes were just
                    ' read.
                    Thread.Sleep(10)
                End If
            Catch ex2 As Exception
                ' This handler does not set PortWentAway. If the device had never been lost before
                ' and cannot be reopened at restart, the thread ends.
                LogDebug("=========================================================================================================")
                LogDebug("=========================================================================================================")
                LogDebug("Exception in USB receive thread polling: " & ex2.Message)
                LogDebug("=========================================================================================================")
                LogDebug("=========================================================================================================")
                PortInitStatus = "USB Error, " & FT_Description
                GoTo restart
            End Try
        End While

        Exit Sub
USBInitFailure:
        Exit Sub

    End Sub

    '========================================================================================================
    'New method 3.0.30  a queue is implimented here and frames are placed on the queue with API.ProcessFrame.  There is a thread started
    'which asynchronously serves up the frames in the order they are received.  Even if things are held up downstream and the
    'incomming ZWave input buffer fills, we will still be OK.  If the ZWave input buffer overruns, then not only do we lose
    'the ability to respond to controller requests, but also, the serial driver halts the port.  Needs to be restarted.
    '================================================================================================================

    Private Sub ProcessFrame(ByVal frame() As Byte)
        ' First marks that the consumer thread must be started, either because it never existed or
        ' because it has died.
        Dim First As Boolean = False

        Try
            If ProcessFrame_Thread Is Nothing Then
                First = True
            Else
                If Not ProcessFrame_Thread.IsAlive Then
                    First = True
                End If
            End If

            ' The event and queue are created once and reused. FramesQ is a synchronized wrapper
            ' over FramesQReal, so this producer and the consumer thread can share it.
            If AREV_ProcessFrame Is Nothing Then
                AREV_ProcessFrame = New System.Threading.AutoResetEvent(False)
            End If

            If FramesQ Is Nothing Then
                FramesQReal = New System.Collections.Queue()
                FramesQ = Collections.Queue.Synchronized(FramesQReal)
            End If

            If First Then
                ' The counters restart from zero each time a new consumer thread is started.
                Frame_Request_Count = 0
                Frame_Response_Count = 0

                ProcessFrame_Thread = New System.Threading.Thread(AddressOf ProcessFrame_Proc)
                ' With an empty gFriendlyName, the thread is named "ZWave_Frame_Thread_Main".
                ProcessFrame_Thread.Name = "ZWave_Frame_Thread_" & IIf(String.IsNullOrEmpty(Me.gFriendlyName), "Main", gFriendlyName).ToString
                ProcessFrame_Thread.Start()
            End If

            ' Checked after the thread start, so even a call with Nothing revives a dead consumer.
            If frame Is Nothing Then
                If gDebugLog Then LogDebug(": Frame passed to ProcessFrame is NOTHING")
                Exit Sub
            End If

            Try

                If gDebugLog Then LogDebug(": FRAME BEING PLACED IN FramesQ!")
                FramesQ.Enqueue(frame)

            Catch ex As Exception
                If gDebugLog Then LogDebug(": Exception Enqueuing frame in the FramesQ: " & ex.Message)
            End Try

            ' Wakes the consumer out of its 200 ms wait. Several Sets before a wait collapse into
            ' one, but the consumer keeps dequeuing while Count is above zero, so no frame is left
            ' waiting.
            AREV_ProcessFrame.Set()
            ' Called after every frame, including one whose Enqueue threw.
            ExecThreadProc_Start_Check()

        Catch ex As Exception
            If gDebugLog Then LogDebug("Exception in ProcessFrame: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs until the plug-in shuts down (ShutdownIO), until aborted or until an exception
    ''' escapes the inner handlers. In that case the next ProcessFrame call finds the thread dead
    ''' and starts a new one.
    ''' </summary>
    Private Sub ProcessFrame_Proc()
        Dim frame() As Byte
        Try
            ' The shutdown flag is rechecked at least every 200 ms, because the wait below is
            ' bounded.
            Do Until HSPI.mvarShutDown


                If FramesQ.Count >= 1 Then

                    frame = FramesQ.Dequeue

                    ' Skips Nothing and empty arrays. A one-byte frame passes this check, and the
                    ' index error from frame(1) is caught and logged below.
                    If frame Is Nothing Then
                        Continue Do
                    ElseIf frame.Length < 1 Then
                        Continue Do
                    Else
                        Try
                            ' The second byte selects the handler: 1 goes to ProcessFrame_Response
                            ' and 0 to ProcessFrame_Request, each bumping its counter; a value
                            ' such as 5 is only logged. Handler exceptions are swallowed so one
                            ' frame cannot stop the thread.
                            Select Case frame(1)
                                Case 1 'Respnose frame, meant to give feedback on a controller request frame
                                    If gDebugLog Then LogDebug(": PROCESSING - RESPONSE - Frame")
                                    Frame_Response_Count += 1
                                    Try
                                        ProcessFrame_Response(frame)
                                    Catch
                                    End Try
                                Case 0
                                    If gDebugLog Then LogDebug(": PROCESSING - REQUEST - Frame")
                                    Frame_Request_Count += 1
                                    Try
                                        ProcessFrame_Request(frame)
                                    Catch ex As Exception
                                    End Try
                                Case Else
                                    If gDebugLog Then LogDebug(": UNKNOWN FRAME TYPE RECEIVED: " & Debug_Frame(frame))
                            End Select
                        Catch ex As Exception
                            If gDebugLog Then LogDebug(": ProcessFrame_Proc: EXCEPTION!=" & ex.Message)
                        End Try

                    End If
                End If


                ' Blocks only when the queue is empty, until AREV_ProcessFrame is set or 200 ms
                ' pass.
                If FramesQ.Count <= 0 Then AREV_ProcessFrame.WaitOne(200, True)

            Loop
        Catch ex As System.Threading.ThreadAbortException
            'This will always happen when shutting down

        Catch ex As Exception
            If gDebugLog Then LogDebug(": ProcessFrame_Proc Exception: " & ex.Message)
        End Try
    End Sub

End Class

#End Region
