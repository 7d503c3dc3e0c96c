' Shared routines for the plug-in: timed waits, turning a pair of bytes into a number, checking
' whether a file can be opened exclusively, a background factory reset, and a scan that rebuilds
' plug-in devices missing behind HomeSeer devices. The factory reset runs on its own thread. It
' erases each controller, deletes the configuration and database files, and optionally deletes the
' HomeSeer devices, appending HTML progress text to FactoryResetProgress as it goes. It ends by
' setting ConfigWebPage.reset_complete and then ForceDisconnect, in that order. The orphan scan
' walks the HomeSeer device list and asks DM for each Z-Wave device by its reference.
Imports System.IO
Imports System.Threading

Imports HomeSeerAPI
Imports Scheduler


Partial Module Util

    Public DBLock As New Object

    Public colTrigs_Sync As Collections.SortedList
    Public colTrigs As Collections.SortedList
    Public colActs_Sync As Collections.SortedList
    Public colActs As Collections.SortedList

    Private LogHold As Queue

    Friend HE2 As HSCompWebTable

    Function Erl() As Integer
        Return 0 'Replace with Erl in VB6, no need in VB.NET
    End Function

    ''' <summary>
    ''' Blocks the caller for roughly the requested time; sub-millisecond requests return at once
    ''' and the shortest real wait is 10 ms.
    ''' </summary>
    Friend Sub DoWait(ByVal WaitPeriodMS As Double)
        Dim waitTask As WaitTaskClass
        Dim waitThread As Thread

        If WaitPeriodMS < 1 Then
            Exit Sub
        End If

        ' Raises waits of 1 to 9 ms to 10 ms, so a request of 3.4 sleeps 10 ms.
        If WaitPeriodMS < 10 Then
            WaitPeriodMS = 10
        End If

        ' Shorter waits sleep on the calling thread; CInt rounds to the nearest whole number, with
        ' halves going to the even one, so 5999.7 sleeps 6000 ms.
        If WaitPeriodMS < 6000 Then
            Thread.Sleep(CInt(WaitPeriodMS))
            Exit Sub
        End If

        ' Waits of 6000 ms or more run WaitTaskClass.WaitPeriod on a new thread, and Join still
        ' blocks the caller until that thread ends.
        waitTask = New WaitTaskClass
        waitThread = New Thread(AddressOf waitTask.WaitPeriod)
        ' PeriodMS is set before Start so the new thread reads the requested period.
        waitTask.PeriodMS = WaitPeriodMS
        waitThread.Start()
        waitThread.Join()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Joins the two bytes as text around a period and parses the result with the invariant
    ''' culture, so the period is the decimal separator whatever the system culture. For example, 3
    ''' and 25 give 3.25; since digits are not padded, 5 and 50 both give 5.5.
    ''' </summary>
    Friend Function BytesToSingle(ByVal bteWhole As Byte, ByVal bteDecimal As Byte) As Single
        Dim sTemp As String

        sTemp = bteWhole.ToString() & "." & bteDecimal.ToString()

        Return Convert.ToSingle(sTemp, Globalization.CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Tries to open the file for read and write with no sharing; if that open fails for any
    ''' reason, including a missing file or denied access, the result is True.
    ''' </summary>
    Friend Function IsFileInUse(filePath As String) As Boolean

        Dim stream As FileStream = Nothing
        Try
            stream = New FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Return False
        Catch ex As Exception
            Return True
        Finally
            ' Releases the probe handle so the check does not itself keep the file open.
            If stream IsNot Nothing Then
                stream.Close()
                stream.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' HTML progress text, appended to by FactoryResetProc on its own thread and read by whatever
    ''' shows the reset status.
    ''' </summary>
    Friend FactoryResetProgress As String = ""

    Friend Sub FactoryResetStart()
        Dim resetThread As Thread

        ' Runs the reset on a separate thread so the caller returns at once while progress builds
        ' up in FactoryResetProgress.
        resetThread = New Thread(AddressOf Util.FactoryResetProc)
        resetThread.Start()

    End Sub

    Private Sub FactoryResetProc()
        Dim i As Integer
        Dim NW As clsZWNetwork_V3dot0
        Dim networks() As clsZWNetwork_V3dot0
        Dim z As ZWaveAPI
        Dim DV As clsZWDataManager.clsZWStuff

        ' Assigning instead of appending clears text left from an earlier reset.
        FactoryResetProgress = "Reset Starting..."

        If DM.Network_Count > 0 Then
            networks = DM.Network_Get_All
            If networks Is Nothing Then
            Else
                For Each NW In networks
                    If NW Is Nothing Then
                    Else
                        Try
                            ' A failed lookup is handled like a missing entry, so the remaining
                            ' networks are still reset.
                            DV = DM.IFStuff_Get(NW.HomeID)
                        Catch Ex As Exception
                            DV = Nothing
                        End Try
                        If DV Is Nothing Then
                        Else
                            If DV.gZWave Is Nothing Then
                                'Do nothing
                            Else
                                ' Each controller is erased and then its API is shut down;
                                ' failures are swallowed so one failing controller does not stop
                                ' the others.
                                For i = 0 To DV.IFace_Count_MinusOne
                                    z = DV.IFace_Get_ByIndex(i)
                                    If z Is Nothing Then
                                    Else
                                        Try
                                            FactoryResetProgress &= "<br>Erasing controller " & z.gFriendlyName & "..."
                                            z.EraseController(False, True, False, Nothing)
                                            z.ShutDown_ZWaveAPI()
                                        Catch Exception As Exception
                                        End Try
                                    End If
                                Next
                            End If
                            ' Final sits in its own Try, so any exception there, including one
                            ' from an absent gZWave, is ignored and the loop moves on to the next
                            ' network.
                            Try
                                DV.gZWave.Final()
                            Catch exX As Exception
                            End Try
                        End If
                    End If
                Next
            End If
        End If
        FactoryResetProgress &= "<br>Deleting INI file..."
        ' The two-second pauses between steps leave time for each progress line to be shown before
        ' the next one.
        Thread.Sleep(2000)
        Try
            IO.File.Delete(FixPath(gExePath & "\Config\Z-Wave.ini"))
            IO.File.Delete(FixPath(gExePath & "\Config\Z-Wave.ini.bak")) ' the copy ReadINI restores a missing INI from
        Catch exException As Exception
        End Try
        FactoryResetProgress &= "<br>Deleting database file..."
        Thread.Sleep(2000)
        Try
            ' The two database files are deleted in separate Try blocks, so a failure on the first
            ' still lets the second be deleted.
            IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\Z-Wave2.db"))
        Catch exException As Exception
        End Try
        Try
            IO.File.Delete(FixPath(gExePath & "\Data\Z-Wave\Z-Wave.db"))
        Catch exException As Exception
        End Try
        ' HomeSeer devices are removed only when the config page option asks for it; then every
        ' device whose interface is Z-Wave is deleted by its reference.
        If ConfigWebPage.reset_delete_devices Then
            Dim Dev As Scheduler.Classes.clsDeviceEnumeration
            Dim DevStuff As Scheduler.Classes.DeviceClass
            Dim DPE As PlugExtraData.clsPlugExtraData
            Dim z_Dev As clsZWaveDevice

            FactoryResetProgress &= "<br>Deleting HomeSeer devices owned by Z-Wave..."
            Thread.Sleep(2000)
            Try
                Dev = CType(hs.GetDeviceEnumerator, Scheduler.Classes.clsDeviceEnumeration)
                If Dev Is Nothing Then Exit Try
                Do While Not Dev.Finished
                    DevStuff = Dev.GetNext
                    If DevStuff Is Nothing Then Continue Do
                    If DevStuff.Interface(Nothing) = "Z-Wave" Then
                        hs.DeleteDevice(DevStuff.Ref(Nothing))
                    End If
                Loop
            Catch exSpecific As Exception
            End Try
        End If
        FactoryResetProgress &= "<br>Restarting plug-in, it will appear in the interfaces within 30 seconds, redirecting..."
        Thread.Sleep(2000)
        'Publish that the plug-in can be re-instated
        ConfigWebPage.reset_complete = True
        ' reset_complete is published three seconds before ForceDisconnect, so it is already set
        ' when the plug-in disconnects.
        Thread.Sleep(3000)
        'Force a shutdown with the reset flags already set
        ForceDisconnect = True

    End Sub

    ''' <summary>
    ''' Finds HomeSeer devices that name Z-Wave as their interface but have no matching plug-in
    ''' device, and tries to rebuild those that carry enough PlugExtraData.
    ''' </summary>
    Friend Sub LookForOrphans()
        Dim Dev As Scheduler.Classes.clsDeviceEnumeration
        Dim DevStuff As Scheduler.Classes.DeviceClass
        Dim DPE As PlugExtraData.clsPlugExtraData
        Dim z_ref As Integer
        Dim z_Dev As clsZWaveDevice

        ' There is nothing to scan without a HomeSeer connection or when it has no devices.
        If hs Is Nothing Then Exit Sub
        If hs.DeviceCount < 1 Then Exit Sub

        Try
            Dev = CType(hs.GetDeviceEnumerator, Scheduler.Classes.clsDeviceEnumeration)
            If Dev Is Nothing Then Exit Sub
            Do While Not Dev.Finished
                DevStuff = Dev.GetNext
                If DevStuff Is Nothing Then Continue Do
                If DevStuff.Interface(Nothing) = "Z-Wave" Then
                    'This claims to be one of ours, but is it?
                    z_ref = DevStuff.Ref(Nothing)
                    z_Dev = Nothing
                    Try
                        ' A lookup that throws counts as no plug-in device for this reference.
                        z_Dev = DM.Device_Get(z_ref)
                    Catch ex As Exception
                        z_Dev = Nothing
                    End Try
                    If z_Dev Is Nothing Then
                        'We have a HomeSeer DeviceRef for a Z-Wave device that doesn't exist any more.
                        'The HomeSeer PlugExtraData may hold a NodeID/HomeID and InstanceID, and if it
                        'holds enough of them an attempt is made to rebuild the plug-in object from it.

                        'So, let's check if this is a child created correctly
                        DPE = DevStuff.PlugExtraData_Get(Nothing)
                        If DPE Is Nothing Then

                        Else
                            ' With fewer than three named PlugExtraData entries the device is left
                            ' untouched; with three or more, a warning is logged and
                            ' CreateZWDeviceFromHSInfo is tried.
                            If DPE.NamedCount < 3 Then
                                'To have any hope of rebuilding it, HomeSeer needs to know the node and homeid, but
                                'realistically the homeid and instance stuff. Without them the orphan is left alone.
                            Else
                                'HomeSeer has a HomeSeer device that it thinks is owned by this plug-in, but Z-Wave does not.

                                LogWarning("HomeSeer device " & hs.DeviceName(z_ref) & _
                                           " indicates it is owned by this plug-in but no device exists in " & _
                                           "this plug-in to match it - attempting to create it from the HomeSeer device " & _
                                           "information.", Nothing, "")

                                ' We have enough to attempt a rebuild. Try that....so try to create the device here and now.
                                Try
                                    ' Success, a False result and an exception are each logged; an
                                    ' exception here does not end the scan.
                                    If CreateZWDeviceFromHSInfo(DevStuff) = True Then
                                        LogInfo("Creation of Z-Wave plug-in object from HomeSeer data was successful.", Nothing, "")
                                    Else
                                        LogWarning("Creation of Z-Wave plug-in object from HomeSeer data was UNSUCCESSFUL.", Nothing, "")
                                    End If
                                Catch exCreate As Exception
                                    LogError("Creation of Z-Wave plug-in object from HomeSeer data was UNSUCCESSFUL.", Nothing, "")
                                End Try
                            End If
                        End If
                    End If
                End If
            Loop
        Catch ex As Exception
            ' Any other exception ends the scan for the remaining devices and is logged with its
            ' message.
            LogError("Orphan handling exception: " & ex.Message, Nothing, "")
        End Try
    End Sub

#Region "Multi-stage encryption functions for Config web page passwords"

    ''' <summary>
    ''' A fixed seed makes this generator give the same sequence on every run of the process.
    ''' </summary>
    Private MyRandom As New Random(19960401)

    ''' <summary>
    ''' A fixed en-US culture that does not depend on the machine's settings.
    ''' </summary>
    Friend ReadOnly en_US As New System.Globalization.CultureInfo("en-US")
    Friend CRYPTO_PW As String = "CRYPTO_PASSWORD_PLACEHOLDER"
    Private ref As Integer = 100
    Friend s1 As String = "h"
    Friend s2 As String = "5"
    Friend s3 As String = "9"
    Friend s4 As String = "3"
    Friend s5 As String = "8"
    Friend s6 As String = "5"
    Friend s7 As String = "7"
    Friend s8 As String = "4"
    Friend s9 As String = "6"

    Private vCache As Version = Nothing

#End Region

#Region "Version checking code - Edit _UI_Sync_ stuff to control each project"

    Private _UI_Sync_Table() As Byte = {1, 27, 94, 18, 89, 83, 11, 49, 51, 67, 101, 62, 76, 84, 58, 69, 75, 61, 113, 111, 119, 77, _
                                        31, 107, 21, 101, 43, 104, 89, 6, 28, 60, 13, 3, 35, 63, 83, 119, 37, 36, 6, 94, 21, 11, 81, _
                                        23, 49, 123, 73, 117, 107, 110, 42, 69, 69, 40, 81, 119, 82, 47, 76, 108, 93, 109, 13, 90, 42, _
                                        100, 54, 91, 83, 7, 20, 20, 81, 54, 43, 1, 25, 90, 105, 91, 95, 31, 123, 44, 121, 70, 58, 108, _
                                        100, 44, 65, 83, 92, 87, 29, 66, 43, 60}
    Private _UI_Sync_Row() As Byte = {31, 75, 1, 14, 81, 91, 121, 64, 4, 10, 64, 28, 3, 120, 78, 123, 101, 105, 79, 37, 5, 92, 35, _
                                      66, 8, 100, 124, 125, 24, 11, 42, 59, 52, 89, 111, 111, 34, 10, 16, 31, 1, 71, 106, 115, 119, _
                                      33, 61, 121, 14, 15, 9, 118, 21, 29, 18, 102, 67, 52, 2, 21, 96, 8, 42, 85, 23, 28, 100, 94, _
                                      106, 112, 25, 70, 69, 77, 91, 23, 46, 40, 47, 13, 22, 50, 106, 111, 78, 1, 54, 13, 26, 85, 48, _
                                      80, 92, 14, 47, 125, 109, 37, 36, 15}
    Private _UI_Sync_Column() As Byte = {14, 101, 25, 41, 117, 48, 88, 55, 8, 97, 42, 40, 35, 102, 56, 68}


#End Region

End Module
