''' <summary>
''' Runs a full resync of one device on a background thread and exposes its outcome as a status. The
''' constructor supplies the network and the device. Start checks both and launches Start_Proc,
''' which records OK or error when the sync returns or throws. Abort ends a live thread early.
''' </summary>
Class clsRescanObject
    Public Enum eStatus
        Not_Started = 1
        Running = 2
        Finished_OK = 3
        Finished_Error = 4
    End Enum

    Private zNet As clsZWNetwork_V3dot0 = Nothing
    Private zdFunction As clsZWaveDevice = Nothing
    Private ProcThread As System.Threading.Thread = Nothing

    Private mvarStatus As eStatus = eStatus.Not_Started
    Public ReadOnly Property Status() As eStatus
        Get
            ' A Running value is trusted only while the thread exists and is alive; a thread that
            ' ended without recording a result reads as Finished_Error.
            If mvarStatus <> eStatus.Running Then Return mvarStatus

            'is thread available?
            If ProcThread Is Nothing Then Return eStatus.Finished_Error

            'is thread alive?
            If Not ProcThread.IsAlive Then Return eStatus.Finished_Error

            'must be running...
            Return eStatus.Running
        End Get
    End Property

    Public Sub Abort()
        'is thread available?
        If ProcThread Is Nothing Then Exit Sub

        'is thread alive?
        If Not ProcThread.IsAlive Then Exit Sub

        ' Status is set before the abort, so a read right after the call already reports
        ' Finished_Error.
        mvarStatus = eStatus.Finished_Error
        ProcThread.Abort()
    End Sub

    Public Sub Start()
        If zNet Is Nothing Then
            mvarStatus = eStatus.Finished_Error
            Exit Sub
        End If

        If zdFunction Is Nothing Then
            mvarStatus = eStatus.Finished_Error
            Exit Sub
        End If

        ProcThread = New System.Threading.Thread(AddressOf Start_Proc)
        ProcThread.Name = "Rescan_Proc_" & Util.DeviceName(zdFunction) & "_" & GTS()
        ' Running is set before the thread starts, so a fast worker's final status cannot be
        ' overwritten afterwards.
        mvarStatus = eStatus.Running
        ProcThread.Start()
    End Sub

    Private Sub Start_Proc()
        Try
            'resync all devices
            zNet.gZWave.Devices_00_Start(True, Nothing, ZW_ConstantsEnums.SyncType.Full, zdFunction, 0)
            mvarStatus = eStatus.Finished_OK
        Catch ex As Exception
            mvarStatus = eStatus.Finished_Error
        End Try
    End Sub

    Public Sub New(ByRef zNetwork As clsZWNetwork_V3dot0, ByRef zd As clsZWaveDevice)
        zNet = zNetwork
        zdFunction = zd
    End Sub
End Class
