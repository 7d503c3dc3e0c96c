Imports ZWaveLib

Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave


Partial Friend Class clsZwave

    ''' <summary>
    ''' Ensures the device reports status changes at once by adding the hub's controller to
    ''' association group 1, and to group 2 when the device reports exactly two groups. Errors are
    ''' logged, never thrown to the caller.
    ''' </summary>
    Friend Sub Devices_94_EnableNotifications_Novar_EDS(ByRef zdx As clsZWaveDevice, NoQueue As Boolean, SyncScanType As ZW_ConstantsEnums.SyncType, Optional ByRef Res As ControllerFunction = Nothing)
        If zdx Is Nothing Then
            Util.LogDebug("EnableNotifications_NovarEDS called and passed a device that is NOTHING", Nothing, "")

        Else

            Dim zd As clsZWaveDevice = Nothing
            ' Association work is done on the parent device, so a child passed in is swapped for
            ' the one GetParent returns.
            If zdx.PARENT Then
                zd = zdx
            Else
                zd = zdx.GetParent()
            End If
            Dim qSTR As String = ""
            Try

                'The Association and Multi-Channel Association CC use different commands to get the status of hs-related associations
                'than they do when polling only the "other" (non-hs) associations. Because these notifications are instantaneous, they rely on
                'hs-related associations. Otherwise polling the non-hs ones will work just fine, though not instantaneously, only when the status changes
                'without HS knowing about it.
                'So the short answer is that you will need to work around this by using the HS-only setting/getting commands for the Association and
                'Multi-Channel Association CCs.


                If zd.ZWRoot.CheckClass(Types.ASSOCIATION) Or zd.ZWRoot.CheckClass(Types.MULTI_CHANNEL_ASSOCIATION) Then
                    'turn back on status reporting for node.
                    If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 1, NoQueue, False) Then
                        ' Adds the controller only when the check finds it missing, so repeated
                        ' calls make no duplicate entries.
                        Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") Group 1", Res, "")
                        zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 1, NoQueue, 0)
                    End If

                    ' Group 2 is touched only when exactly two groups are reported; other counts
                    ' leave group 1 alone configured.
                    If zd.ZWRoot.Associations.Num_Ass_Groups_Reported = 2 Then
                        If Not zd.API.App.ASSOCIATION_ASSOCIATION_GET_Get_HomeSeer_Association(zd, 2, NoQueue, False) Then
                            Util.LogInfo("Enabling instant status for Z-Wave device " & Util.DeviceName(zd) & " (" & zd.Node_ID.ToString & ") Group 2", Res, "")
                            zd.API.App.ASSOCIATION_ASSOCIATION_SET_Add_HomeSeer(zd, 2, NoQueue, 0)
                        End If
                    End If

                End If

            Catch ex As Exception
                ' Any exception, including one while handling group 1, ends the attempt and group
                ' 2 is skipped.
                Util.LogError("Error, Exception enabling notifications for Novar device (" & Util.DeviceName(zd) & "):=" & ex.Message, Res, "")
            End Try


        End If
    End Sub

End Class
