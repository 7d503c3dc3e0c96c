' Runs the receive side of a Z-Wave serial-API link and shares it with transmission. A single
' thread, started or restarted by RThreadCheck and dispatched by RThreadProc on gInterface.ZType,
' owns the transport: it polls for incoming bytes and, between frames, sends one queued TransmitQ
' item at a time. Every incoming byte goes through ProcessByte, a small state machine built on
' GotSOF, GotCount, rcount and FrameBuffer. It recognises single ACK, NAK and CAN bytes, or
' assembles a length-prefixed frame, ACKs it and hands it to ProcessFrame. The transmit path
' clears GotAck, GotNak and GotByte before each write so that later flags reflect the reply to
' that frame, and the ReceiveTimeout stopwatch abandons frames that stall mid-reception.
Imports System.Net.Sockets

Partial Class ZWaveAPI




    ''' <summary>
    ''' Builds a security nonce report frame from Nonce and sends it to NodeID through
    ''' MASTER_Send_Data_Security with its flag False. Any exception is logged and not passed back
    ''' to the caller.
    ''' </summary>
    Friend Sub ZW_SecuritySendNonceReport(ByVal NodeID As Byte, ByVal Nonce As Byte())
        Dim FrameO() As Byte
        Try
            FrameO = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceReportFrame(Nonce)
            Me.MASTER_Send_Data_Security(NodeID, FrameO, False)
        Catch ex As Exception
            LogError("Exception in Z-Wave Security Nonce Thread: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the parser to its idle state so that the next byte is read as a control byte or SOF.
    ''' FrameBuffer is checked for Nothing before it is cleared.
    ''' </summary>
    Private Sub Reset()
        rcount = 0
        GotCount = False
        GotSOF = False
        If FrameBuffer IsNot Nothing Then
            FrameBuffer.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Writes the single 0x06 acknowledgement byte on whichever transport is configured. count only
    ''' receives the FTDI written-byte count. Exceptions from logging and writing are swallowed, so
    ''' a failed ACK goes unreported.
    ''' </summary>
    Private Sub SendACK()
        Dim count As Integer

        Dim buffer(0) As Byte
        buffer(0) = &H6
        If gDebugLog Then
            Try
                LogDebugComm(HIDNID() & " S > 06 (ACK)")
            Catch
            End Try
        End If
        Try
            Select Case gInterface.ZType
                Case ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET
                    zstream.Write(buffer, 0, 1)
                    zstream.Flush()
                Case ZW_ConstantsEnums.ZwaveInterfaceType.SERIAL
                    rs232.Write(buffer, 0, 1)
                Case ZW_ConstantsEnums.ZwaveInterfaceType.USB_FTDI_Cooper
                    D2XX_Unit_NET.FT_Write_Bytes(D2XX_Unit_NET.FT_Handle, buffer, 1, count)
                Case ZW_ConstantsEnums.ZwaveInterfaceType.USB_HID
                    HidDevice.WriteData(buffer, 1)
            End Select
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds the log prefix from the home ID and the node number padded to three digits, for
    ''' example node 5 gives "&lt;homeid&gt;-005: ". If building it throws, a fixed placeholder
    ''' prefix is returned instead.
    ''' </summary>
    Friend Function HIDNID() As String
        Try
            Return CTRL_HomeID & "-" & CTRL_Node.ToString("000") & ": "
        Catch
            Return "********-000: "
        End Try
    End Function

    ''' <summary>
    ''' Frame parser fed one byte at a time. For the bytes 01 03 00 15 E9, 01 sets GotSOF and 03
    ''' becomes rcount with FrameBuffer=[03]. The next three bytes are stored as data, including 15,
    ''' which is not treated as a NAK inside a frame. On E9 the frame [03,00,15,E9] is ACKed and
    ''' processed. The SOF byte is never stored, so Frame(0) is the length and Frame(1) is the type
    ''' byte.
    ''' </summary>
    Private Sub ProcessByte(b As Byte)
        Try
            GotByte = True

            If ReceiveTimeout Is Nothing Then
                ReceiveTimeout = New Stopwatch
                ReceiveTimeout.Start()
            End If

            ' A frame whose SOF arrived more than 1499 ms ago is abandoned. The current byte then
            ' falls through to the idle branch below and is judged as ACK, SOF, NAK or noise,
            ' rather than as frame data.
            If GotSOF And ReceiveTimeout.ElapsedMilliseconds > 1499 Then
                'To prevent deadlock when trying to talk to a device that 
                'is powered off, we unlock the port if we've been in the 
                'receive state for a while.
                If gDebugLog Then
                    LogDebug("Z-Wave Frame Alignment Error Detected - Realignment in progress.")
                End If
                GotSOF = False
                GotCount = False
                ' Stopwatch.Reset leaves the stopwatch stopped at zero. This check cannot fire
                ' again until the next SOF restarts it.
                ReceiveTimeout.Reset()
            End If

            If GotSOF And GotCount Then
                ' The length byte counts every byte after it, including the checksum. A length of
                ' 0 still consumes one more byte, because rcount goes to -1 and the frame
                ' completes with two bytes.
                rcount -= 1
                FrameBuffer.Add(b)
                If rcount <= 0 Then
                    'done
                    SendACK()

                    ' ToArray gives ProcessFrame its own array, so clearing FrameBuffer does not
                    ' affect the frame being handled.
                    Dim Frame() As Byte = FrameBuffer.ToArray
                    FrameBuffer.Clear()
                    ProcessFrame(Frame)
                    If gDebugLog Then
                        Try
                            ' A completed frame always has at least two bytes, so Frame(1) is
                            ' present. It is labelled as request (RQ), response (RS) or other
                            ' (R!).
                            If Frame(1) = FuncIDs.ZW_REQUEST Then
                                LogDebugComm(HIDNID() & "RQ < " & Debug_Frame(Frame))
                            ElseIf Frame(1) = FuncIDs.ZW_RESPONSE Then
                                LogDebugComm(HIDNID() & "RS < " & Debug_Frame(Frame))
                            Else
                                LogDebugComm(HIDNID() & "R! < " & Debug_Frame(Frame))
                            End If
                        Catch

                        End Try

                    End If
                    ' Returns to the idle branch so that the bytes after the frame are treated as
                    ' ACK, NAK or SOF again.
                    GotSOF = False
                    GotCount = False
                End If

            ElseIf GotSOF And Not GotCount Then
                'First byte after the SOF is always the Frame Length
                rcount = b 'the first byte is a count of bytes that will follow
                ' The length byte is kept in FrameBuffer, so ProcessFrame receives it as Frame(0).
                FrameBuffer.Add(b)
                GotCount = True

            Else
                ' Only reached while no frame is in progress, so single control bytes are
                ' interpreted here.
                If b = &H6 Then
                    'ACK received
                    GotAck = True
                    ' GotAck and GotNak are the handshake result read by the transmit side, which
                    ' clears both before each write.
                    GotNak = False

                ElseIf b = &H1 Then
                    'SOF start of frame
                    Reset()
                    GotSOF = True
                    ' Times this frame from its SOF for the 1499 ms stall checks in ProcessByte
                    ' and RThreadProc.
                    ReceiveTimeout.Restart()

                ElseIf b = &H15 Or b = &H18 Then
                    'Got NAK or CAN (Cancel)
                    GotNak = True
                    GotSOF = False
                    If gDebugLog Then
                        LogDebug(">>>>>>>>>>> Got NAK or CAN <<<<<<<<<<<<")
                    End If
                Else
                    ' Any other byte outside a frame is only logged (when gDebugLog is set) and
                    ' then dropped.
                    If gDebugLog Then
                        LogDebug(">>>>>>>>>>> Byte Received is 0x" & Hex(b).PadLeft(2, "0"c) & " <<<<<<<<<<<<")
                    End If
                End If
            End If
        Catch ex As Exception
            LogError("ProcessByte Exception: " & ex.Message)
            ' After any exception the parser resynchronises on the next SOF, and the partial frame
            ' is lost.
            Reset()
        End Try
    End Sub

    ''' <summary>
    ''' Thread entry point. Before choosing the loop it discards a frame left half-received for over
    ''' 1499 ms. The selected loop runs until it exits, and the thread ends with it. An unknown
    ''' interface type logs an error and ends the thread at once.
    ''' </summary>
    Private Sub RThreadProc()

        If ReceiveTimeout Is Nothing Then
            ReceiveTimeout = New Stopwatch
            ReceiveTimeout.Start()
        End If

        If ReceiveTimeout.ElapsedMilliseconds > 1499 Then
            'To prevent deadlock when trying to talk to a device that 
            'is powered off, we unlock the port if we've been in the 
            'receive state for a while.
            If GotSOF Then
                If gDebugLog Then
                    LogDebug("Z-Wave Frame Receive Timeout Error Detected - Resetting for SOF.")
                End If
                Reset()
            End If
            ' Stops and zeroes the stopwatch whether or not a frame was pending. The next SOF
            ' restarts it.
            ReceiveTimeout.Reset()
        End If

        ExecThreadProc_Start_Check()

        Select Case gInterface.ZType
            Case ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET
                RThreadProc_Ethernet()
            Case ZW_ConstantsEnums.ZwaveInterfaceType.SERIAL
                RThreadProc_Serial()
            Case ZW_ConstantsEnums.ZwaveInterfaceType.USB_FTDI_Cooper
                RThreadProc_USBFTDI()
            Case ZW_ConstantsEnums.ZwaveInterfaceType.USB_HID
                RThreadProc_USBHID()
            Case Else
                LogError(": Error starting Z-Wave communication receive thread - no thread was launched due to a missing/invalid interface communications type.")
        End Select
    End Sub


    ''' <summary>
    ''' Restarts the receive thread when it was never created or has died, unless the port is
    ''' shutting down, the plug-in is shutting down, or this controller is disabled. Silent
    ''' suppresses the warning banner.
    ''' </summary>
    Private Sub RThreadCheck(Optional Silent As Boolean = False)

        ' The Ethernet loop sets "shutdown" when it exits on request, so this check stops that
        ' exit from being undone.
        If PortInitStatus = "shutdown" Then Exit Sub 'Already shutting down

        Dim NeedThreadRestart As Boolean = False

        'Perform the Receive Thread check logic to make sure the thread should be 
        'running and restart it if necessary.  This is used to monitor the port thread
        'when communications are failing and restart the thread if it gets killed.


        If MyHSPI.bShutDown Then Exit Sub 'do not restart if system is shutting down
        If Disabled Then Exit Sub 'do not restart the thread if this API controller has been disabled

        'Check that the receive thread is running and restart it if it was killed.
        If RThread Is Nothing Then
            NeedThreadRestart = True
        ElseIf Not RThread.IsAlive Then
            NeedThreadRestart = True
        End If

        If NeedThreadRestart Then
            If Silent = False Then
                LogWarning("------------------------------------------------------------------")
                LogWarning("- Z-Wave Transmit/Receive thread was not running - restarting... -")
                LogWarning("------------------------------------------------------------------")
            End If

            ' Cleared before the new thread starts; otherwise its loop would see the old exit
            ' request and return immediately.
            ExitReceiveThread = False
            RThread = New Threading.Thread(AddressOf RThreadProc)
            ' The thread is named "ZWave_Receive_Thread_Main" when gFriendlyName is empty, and
            ' otherwise gets gFriendlyName as the suffix.
            RThread.Name = "ZWave_Receive_Thread_" & IIf(String.IsNullOrEmpty(gFriendlyName), "Main", gFriendlyName).ToString
            RThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Builds a 5-byte MEMORY_GET_ID request. result(0) holds the array length (5), followed by
    ''' frame length 3, the request type, the function ID and a checksum. cs repeats the three bytes
    ''' that the checksum is computed over.
    ''' </summary>
    Private Function Quick_ZW_MEMORY_GET_ID_Frame() As Byte()
        Dim result(4) As Byte
        Dim cs(2) As Byte


        result(0) = result.Length 'Set the length byte
        result(1) = 3
        cs(0) = 3
        result(2) = FuncIDs.ZW_REQUEST
        cs(1) = FuncIDs.ZW_REQUEST
        result(3) = FuncIDs.ZW_MEMORY_GET_ID
        cs(2) = FuncIDs.ZW_MEMORY_GET_ID
        result(4) = ComputeCheckSum(cs, 0, 3) 'And byte 4 is the checksum
        Return result
    End Function

    ''' <summary>
    ''' Ethernet transport loop. The outer Do, labelled Connect, opens or reopens the TCP
    ''' connection, and GoTo Connect re-enters it from anywhere. The inner Do polls the socket,
    ''' feeds ProcessByte, sends queued frames and keeps the link alive. buf holds up to 128 bytes
    ''' per read.
    ''' </summary>
    Private Sub RThreadProc_Ethernet()
        'This is the receive thread for the Z-Wave's Ethernet interface.

        Dim buf(128) As Byte
        Dim i As Integer
        Dim buf2(128) As Byte
        ' Marks when PortWentAway was first seen. It is used to time the repeated "not connected"
        ' warning.
        Dim ConnectionErrorTime As Date = Date.MinValue
        Dim LogFirstStageConnectionErrorMessage As Boolean = True
        Dim SinceConnectionErrorTime As TimeSpan
        Dim FirstStageConnectionErrorSuccess As Boolean = True
        Dim BufCount As Integer
        Dim MyLastItem As transmitq_item = Nothing

        PortInitStatus = ""

Connect:

        Do 'Attempts to open and/or re-establish the connection to the Ethernet port, then runs the transmit/receive loop

            If Disabled Then Exit Sub
            If ExitReceiveThread Then Exit Sub
            ' While the port is flagged as lost, the original error time is kept. Once it is not
            ' flagged, the timer and the first-warning flag are rearmed.
            If Me.PortWentAway Then
                If ConnectionErrorTime = Date.MinValue Then ConnectionErrorTime = Date.Now()
            Else
                ConnectionErrorTime = Date.MinValue
                LogFirstStageConnectionErrorMessage = True
            End If

            FirstStageConnectionErrorSuccess = True

            If ExitReceiveThread Then
                If Not client Is Nothing Then
                    Try
                        client.Client.Disconnect(False)
                    Catch ex As Exception
                    End Try
                    client.Close()
                    client = Nothing
                End If
            End If

            If Disabled Then Exit Sub
            If MyHSPI.bShutDown Then 'If we are shutting down, exit this thread now.
                ExitReceiveThread = True
                Exit Do
            End If

            Try

                ' Any previous connection is closed before reconnecting. The TcpClient constructor
                ' connects synchronously and throws into the Catch below if the interface cannot
                ' be reached.
                If Not client Is Nothing Then
                    Try
                        client.Client.Disconnect(False)
                    Catch ex As Exception
                    End Try
                    client.Close()
                    client = Nothing
                End If
                client = New TcpClient(gIPAddress, Me.gEthernetPort)
                If client IsNot Nothing AndAlso client.Connected Then
                    LogInfo("Z-Wave Ethernet at IP " & gIPAddress & ", connected to interface ok.")
                    Try
                        ' A zero-timeout linger makes Close reset the socket immediately. NoDelay
                        ' sends small frames without Nagle buffering.
                        client.LingerState = New LingerOption(True, 0)
                        client.NoDelay = True

                    Catch ex As Exception
                    End Try
                    zstream = client.GetStream
                    ' Pauses 250 ms before the check for data the interface buffered while
                    ' disconnected.
                    Threading.Thread.Sleep(250)
                End If

                ' On a fresh (not retrying) connection, stale input is discarded. Queued
                ' transmissions are dropped, and buffered bytes are read into buf and overwritten
                ' without reaching ProcessByte.
                If client.Connected AndAlso LogFirstStageConnectionErrorMessage Then
                    If client.Available > 0 Or zstream.DataAvailable Then
                        LogInfo("Processing data buffered by the interface while it was disconnected.")
                        If TransmitQ.Count > 0 Then
                            Do
                                TransmitQ.TryDequeue(MyLastItem)
                            Loop Until TransmitQ.Count <= 0
                        End If

                        Do
                            BufCount = 0
                            Try
                                BufCount = zstream.Read(buf, 0, 128)
                            Catch ex As Exception
                                LogWarning("Could not read from Z-Wave Ethernet at IP " & gIPAddress & ": " & ex.Message)
                                LogDebug("Ethernet Receive thread (Z-Wave) error-3: " & ex.Message)
                            End Try
                        Loop Until Not client.Connected OrElse Not (client.Available > 0 Or zstream.DataAvailable)


                    End If
                End If

            Catch ex As Exception
                LogWarning("Cannot connect to Z-Wave Ethernet at IP " & gIPAddress & " port: " & Me.gEthernetPort.ToString & ", Ex=" & ex.Message)
                LogDebug("Ethernet Receive thread (Z-Wave) error-1: " & ex.Message)

                ' Waits 10 s before deciding. A first-time failure exits the outer loop and ends
                ' the thread with PortInitStatus describing the failure. A failure while
                ' PortWentAway is set keeps retrying.
                System.Threading.Thread.Sleep(10000)

                PortInitStatus = "Failed to connect to interface at " & gIPAddress

                If PortWentAway Then
                    FirstStageConnectionErrorSuccess = False
                Else
                    Exit Do
                End If

            End Try

            If FirstStageConnectionErrorSuccess = False Then
                SinceConnectionErrorTime = Date.Now.Subtract(ConnectionErrorTime)
                ' Warns on the first failed retry, then when the elapsed time falls exactly on a
                ' whole ten-minute mark, for example 20 min 0 s but not 20 min 1 s.
                If LogFirstStageConnectionErrorMessage Or (SinceConnectionErrorTime.Minutes Mod 10 = 0 AndAlso SinceConnectionErrorTime.Seconds = 0) Then
                    LogFirstStageConnectionErrorMessage = False
                    LogWarning("The Ethernet interface at (" & gIPAddress & " port: " & Me.gEthernetPort.ToString & ") was not successfully connected.  Will keep attempting to connect...")
                End If

                Threading.Thread.Sleep(2000)
                Continue Do
            End If

            ' Every successful pass through here, including each reconnection, marks the port ok,
            ' checks the execution thread and queues another InitProc on the thread pool.
            Me.PortInitStatus = "ok"

            'Check that we haven't previously been started that the intial thread exec is running
            ZWaveAPIThread_Start_Check()

            Threading.ThreadPool.QueueUserWorkItem(Sub() Me.InitProc(), Me)

            ' Measures time since the last transmission or reconnection for the 30-second
            ' keep-alive. Received data does not restart it.
            Dim timer As New Stopwatch
            timer.Start()

            Try
                Do

                    Dim EthernetNeedsToBeReconnected As Boolean
                    If client Is Nothing Then
                        EthernetNeedsToBeReconnected = True
                    Else
                        ' Any status other than "ok" forces a reconnection, so code elsewhere can
                        ' trigger one by changing PortInitStatus.
                        If client.Connected = False Or Me.PortInitStatus <> "ok" Then
                            EthernetNeedsToBeReconnected = True
                        Else
                            EthernetNeedsToBeReconnected = False
                        End If
                    End If

                    If EthernetNeedsToBeReconnected Then
                        'The Connection has been marked as failed for whatever reason.
                        'Go back and try to re-establish while waiting for the InitProc to get started again.
                        LogWarning("Trying to re-connect to Ethernet interface at IP " & gIPAddress & "...")
                        Threading.Thread.Sleep(5000)

                        timer.Restart()

                        ' PortWentAway is not set on this path. If the reconnect then fails, the
                        ' thread retries only when that flag was already True, and otherwise ends.
                        GoTo Connect

                    End If


                    BufCount = 0

                    ' Ethernet portion of loop

                    If client.Available > 0 Then
                        Try
                            BufCount = zstream.Read(buf, 0, 128)
                        Catch ex As Exception
                            LogWarning("Could not read from Z-Wave Ethernet at IP " & gIPAddress & ": " & ex.Message)
                            LogDebug("Ethernet Receive thread (Z-Wave) error-3: " & ex.Message)
                        End Try

                        If BufCount <> 0 Then
                            For i = 0 To BufCount - 1
                                ProcessByte(buf(i))
                            Next
                        End If
                    End If


                    ' Frames are sent only between received frames, so a write never interleaves
                    ' with an incoming frame's ACK. One item is sent per pass.
                    If TransmitQ.Count > 0 And GotSOF = False Then

                        Try
                            If TransmitQ.TryDequeue(MyLastItem) Then

                                If gDebugLog Then
                                    LogDebugComm(HIDNID() & " S > " & Debug_Frame(MyLastItem.buf))
                                End If

                                ' Clearing the handshake flags before the write means any ACK, NAK
                                ' or byte ProcessByte records afterwards answers this frame.
                                Me.GotAck = False
                                Me.GotNak = False
                                Me.GotByte = False

                                ' send command to Z-Wave Ethernet
                                zstream.Write(MyLastItem.buf, 0, MyLastItem.count)

                                zstream.Flush()

                            End If
                        Catch ex As Exception
                            ' A failed write drops every queued frame and flags the port as lost,
                            ' so the reconnect path keeps retrying instead of ending the thread.
                            Me.PortInitStatus = "Error sending to Ethernet"
                            LogError(": Exception transmitting to IP " & gIPAddress & ": " & ex.Message)
                            If TransmitQ.Count > 0 Then
                                Do
                                    TransmitQ.TryDequeue(MyLastItem)
                                Loop Until TransmitQ.Count <= 0
                            End If
                            Me.PortWentAway = True
                            GoTo Connect
                        End Try
                        BufCount = 1 'force the loop to go through another iteration to see if we got an ACK
                        ' A transmission counts as activity for the keep-alive timer.
                        timer.Restart()
                    Else
                        If BufCount = 0 Then
                            ' Idle pass with nothing read or sent: a 1 ms sleep keeps the poll
                            ' loop from spinning.
                            Threading.Thread.Sleep(1)
                            If timer.ElapsedMilliseconds >= 30000 Then
                                'It's been 30 seconds so let's generate some keep alive traffic so that
                                'the Z-Wave Ethernet hub's Ethernet/Wifi Adapter does not timeout an idle connection.
                                timer.Restart()
                                ' After 30 s without a transmission, a GET_VERSION request
                                ' (unlogged) generates traffic on the connection.
                                Me.FUNC_ID_ZW_GET_VERSION(False) 'Will not log the get version command frame... not necessary, just keep alive traffic.
                            End If
                        End If
                    End If
                    If ExitReceiveThread Or Disabled Then
                        If client IsNot Nothing Then
                            Try
                                client.Client.Disconnect(False)
                                client.Close()
                                client = Nothing
                            Catch ex As Exception
                            End Try
                        End If
                        ' The "shutdown" status makes RThreadCheck leave the thread stopped.
                        Me.PortInitStatus = "shutdown"
                        LogInfo("Exiting Ethernet Communications Thread")
                        Exit Do
                    End If

                Loop

            Catch ex As Threading.ThreadAbortException
                ' don't need to do anything, we will exit momentarily
            Catch ex As Exception
                ' Any other failure in the loop flags the port as lost and returns to the top of
                ' the outer loop to reconnect.
                Me.PortInitStatus = "Error in Ethernet recieve"
                LogDebug("Ethernet Receive thread (Z-Wave) error-4: " & ex.Message)
                PortWentAway = True
                Continue Do
            End Try
            ' Reached only when the inner loop exits on request, which ends the thread.
            Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' USB HID transport loop. While PortWentAway is set, it probes for the device every 2 s. It
    ''' then connects, drains stale input once, marks the port ok and polls the device. In the inner
    ''' loop, received bytes go through ProcessByte and queued frames go out through
    ''' RThreadProc_USBHID_Transmit.
    ''' </summary>
    Private Sub RThreadProc_USBHID()
        'Watch the USB tree for connect and disconnect of Z-Wave controllers...
        'it will update the GUI as devices come and go, and will also take care of the control function in tis module
        Dim i As Integer
        PortInitStatus = ""
        Dim FirstTime As DateTime = Date.Now
        ' True on the first pass and after every device-loss wait. It gates both the first "not
        ' found" warning and the one-time drain of stale input.
        Dim LogFirstError As Boolean = True
        Dim SinceFirstTime As TimeSpan


Connect:
        Do
            If ExitReceiveThread Then Exit Sub 'This will shut down the Windows Thread
            If Disabled Then Exit Sub 'This API Control instance has been disabled.
            If PortWentAway Then
                FirstTime = Date.Now
                LogFirstError = True
                Do
                    If ExitReceiveThread Then Exit Sub
                    If Disabled Then Exit Sub
                    If MyHSPI.bShutDown Then 'If we are shutting down, exit this thread now.
                        ExitReceiveThread = True
                        Exit Sub
                    End If

                    ' Leaves the wait as soon as PortWentAway is found cleared.
                    If Not PortWentAway Then Exit Do

                    ' Probes the device with a throwaway connect. Success clears PortWentAway;
                    ' failure logs, throttled like the Ethernet warning, and sleeps 2 s.
                    HidDevice = New USBHID.HIDAccess
                    Dim PortFound As Boolean = True
                    Try
                        HidDevice.Connect()
                    Catch ex As Exception
                        PortFound = False
                    End Try
                    If PortFound Then
                        Try
                            HidDevice.Disconnect()
                        Catch ex As Exception
                        End Try
                        PortWentAway = False
                        Exit Do
                    End If
                    SinceFirstTime = Date.Now.Subtract(FirstTime)
                    If LogFirstError Or (SinceFirstTime.Minutes Mod 10 = 0 AndAlso SinceFirstTime.Seconds = 0) Then
                        LogFirstError = False
                        LogWarning("The USB HID interface was not found in the system.  Will keep waiting for it...")
                    End If
                    System.Threading.Thread.Sleep(2000)
                Loop
                If PortWentAway = True Then Continue Do
            End If


            ' The previous device object is disconnected before a new one is created, so only one
            ' connection is open.
            If HidDevice IsNot Nothing Then
                Try
                    HidDevice.Disconnect()
                Catch ex As Exception
                End Try
            End If
            HidDevice = New USBHID.HIDAccess

            Dim BufSize As Integer

            Try
                HidDevice.Connect()
                If LogFirstError Then
                    LogFirstError = False
                    ' Reads and discards whatever the device has buffered, 20 ms apart, until a
                    ' read returns no data. These bytes never reach ProcessByte.
                    Do
                        BufSize = HidDevice.ReadData()
                        If BufSize < 1 Then Exit Do
                        'We read the data as rapidly as possible for the first read.
                        Threading.Thread.Sleep(20)
                    Loop
                End If
            Catch ex As Exception
                LogWarning("Could not find USB interface")
                LogDebug("ERROR: Could not find USB HID Interface. Exception: " & ex.Message)
                PortInitStatus = "Could not find the USB Interface"
                ' A failed connect here ends the thread rather than retrying.
                Exit Do
            End Try

            Try
                ZWaveAPIThread_Start_Check()
            Catch ex As Exception
                PortInitStatus = "Failed to start the API Execution Thread: " & ex.Message
                Exit Do
            End Try

            PortInitStatus = "ok"

            If Not PortWentAway Then
                ' InitProc is queued on the thread pool to run alongside this loop.
                Threading.ThreadPool.QueueUserWorkItem(Sub() Me.InitProc(), Me)
            End If

            Dim mq_item As transmitq_item = Nothing

            Do
                Try
                    ' Received data starts at RcvBuffer index 2. A read returning 3 feeds
                    ' RcvBuffer(2) to RcvBuffer(4) into ProcessByte.
                    BufSize = HidDevice.ReadData()
                    If BufSize <> 0 Then
                        For i = 0 To BufSize - 1
                            ProcessByte(HidDevice.RcvBuffer(i + 2))
                        Next
                    End If
                    ' Pumps pending Windows messages for this thread on each pass.
                    Application.DoEvents()
                    Application.DoEvents()

                    ' Same rule as the Ethernet loop: send only between received frames and one
                    ' item per pass. The 10 ms sleep happens only when nothing is sent.
                    If TransmitQ.Count > 0 And GotSOF = False Then
                        Try
                            If TransmitQ.TryDequeue(mq_item) Then

                                LogDebugComm(HIDNID() & " S > " & Debug_Frame(mq_item.buf))
                                Me.GotAck = False
                                Me.GotNak = False
                                Me.GotByte = False

                                RThreadProc_USBHID_Transmit(mq_item)

                            End If
                        Catch ex As Exception
                            ' A transmit failure flags the device as lost, so Connect waits in the
                            ' probing loop until the device answers again.
                            LogError(": Exception transmitting from USB: " & ex.Message)
                            PortInitStatus = "USB HID Error 1 = " & ex.Message
                            PortWentAway = True
                            GoTo Connect
                        End Try
                    Else
                        Threading.Thread.Sleep(10)
                    End If

                Catch ex As Exception
                    ' A read failure reconnects directly without setting PortWentAway. If that
                    ' connect fails, the thread ends.
                    LogDebug("USB Receive thread (HID) error-2: " & ex.Message)
                    PortInitStatus = "USB HID Error 2 = " & ex.Message
                    GoTo Connect

                End Try
                ' Only ExitReceiveThread ends the inner loop; Disabled is checked only at Connect.
                If ExitReceiveThread Then
                    Me.PortInitStatus = "shutdown"
                    LogInfo("Exiting USB/HID Communications Thread")
                    Exit Do
                End If
            Loop
            Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' Sends one queued frame to the HID device. Frames of 62 bytes or fewer go out in one write.
    ''' Longer frames are split into 62-byte writes with a 10 ms pause after each full chunk, so 130
    ''' bytes go out as 62, 62 and 6.
    ''' </summary>
    Private Sub RThreadProc_USBHID_Transmit(ByRef tqi As transmitq_item)
        'Transmit the frame to the Z-Wave USB Stick.  Call this from the RThreadProc_USBHID
        'as this calling function keeps the status variables shared by the transmit and
        'receive portion of the communications logic.


        Me.GotAck = False
        Me.GotNak = False

        If tqi.count > 62 Then
            Dim b() As Byte
            Dim BS As New List(Of Byte)
            For i As Integer = 0 To tqi.count - 1
                BS.Add(tqi.buf(i))
                ' Flushes the chunk when it reaches 62 bytes. Any remainder is written after the
                ' loop.
                If BS.Count > 61 Then
                    b = BS.ToArray
                    HidDevice.WriteData(b, b.Length)
                    b = Nothing
                    BS.Clear()
                    Threading.Thread.Sleep(10)
                End If
            Next
            If BS.Count > 0 Then
                b = BS.ToArray
                HidDevice.WriteData(b, b.Length)
            End If
        Else
            HidDevice.WriteData(tqi.buf, tqi.count)
        End If
    End Sub

End Class
