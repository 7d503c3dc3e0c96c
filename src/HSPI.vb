' Exposes script- and JSON-callable entry points of the plug-in that act on Z-Wave networks:
' reading and writing device configuration parameters, removing failed nodes, reporting controller
' details, requesting routes and neighbor updates, polling levels, and sending no-op or raw
' frames. The configuration calls first resolve a network by HomeID, or use the single network
' when no HomeID is given. They then check the network, the root device, its API, the API's
' initialization and its App object, in that order, and stop with a logged warning and a failure
' value at the first check that fails. Most other calls pick the first enabled main interface from
' the shared gInterfaceSettings list and forward the request to its API. Shutdown state and
' interface settings are held in Shared fields across instances, while Configuration_Get leaves
' its success flag in an instance field for callers to read afterwards.
Option Strict On
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports System.Threading
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses
Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI

    Friend ControllerPage As ControllersWebPage
    Friend ConfigPage As ConfigWebPage
    Friend ZWhoPage As ZWhoWebPage
    Friend ScenesPage As ScenesWebPage
    Friend AssPage As WebCode_Associations
    Friend SettingsPage As WebCode_Settings

    Friend FirmwareUpdateInProgress As Boolean

    ''' <summary>
    ''' Holds the outcome of the most recent Configuration_Get. It is reset to False at the start of
    ''' each call and exposed through Configuration_Get_Result, so it only describes a call when
    ''' read straight after that call on the same instance.
    ''' </summary>
    Private mvarConfiguration_Get_Result As Boolean

    Private Shared gInterfaceSettings_Sync As SortedList = Nothing
    ''' <summary>
    ''' Shared map whose values are Interface_INI_Data. ZwaveFunctionRemoveNode looks entries up by
    ''' the trimmed, upper-cased unique interface id. GetMainInterface and GetControllerInfo walk it
    ''' by index, which follows the SortedList's key order.
    ''' </summary>
    Friend Shared gInterfaceSettings As SortedList = Nothing
    ''' <summary>
    ''' Shared across all instances and written by both bShutDown and bShutDown_ShutdownIO.
    ''' </summary>
    Friend Shared mvarShutDown As Boolean = False
    Public Shared AbortInterfaceRetry As Boolean

    Private FunctionMessageNodeID As Integer
    Private AuditRef, NodeSettingsRef, NodeAssocRef As Integer

    Friend Shared ReturnMeTo As CDReturnTo
    Friend SPIF As clsSmallProcInterfaceReassign

    Friend zdFunction As clsZWaveDevice
    Friend RemoveFailedNodeObjectFromJSON As RFNSObject
    Private RemoveFailedNodeObject As RFNSObject
    Private RescanObject As clsRescanObject

    ''' <summary>
    ''' Worker threads are paired with Shared AutoResetEvents, so each Set on an event releases at
    ''' most one waiting thread and then the event resets itself.
    ''' </summary>
    Private UpdateActionsList_Thread As Threading.Thread
    Friend Shared UpdateActionsList_ARE As AutoResetEvent
    Private mvarActionAdvanced As Boolean
    Private UpdateTriggerList_Thread As Thread
    Friend Shared UpdateTriggerList_ARE As AutoResetEvent

    ''' <summary>
    ''' These Shared times start at Date.MinValue, which compares earlier than any real time.
    ''' </summary>
    Friend Shared ActionsListTime As Date = Date.MinValue
    Friend Shared TriggerListTime As Date = Date.MinValue

    ''' <summary>
    ''' Setting True while the flag is False calls ShutdownIO once. Setting True again, or setting
    ''' False, only stores the value.
    ''' </summary>
    Public Property bShutDown() As Boolean
        Get
            Return mvarShutDown
        End Get
        Set(ByVal Value As Boolean)
            Dim lCurrentStatus As Boolean
            ' The old value is captured before overwriting so that only the False-to-True
            ' transition triggers ShutdownIO.
            lCurrentStatus = mvarShutDown
            mvarShutDown = Value
            If Value = True And lCurrentStatus = False Then
                ' Exceptions from ShutdownIO are swallowed, so the flag keeps its new value even
                ' if shutdown throws.
                Try
                    ShutdownIO()
                Catch ex As Exception

                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stores the shutdown flag without calling ShutdownIO, unlike the bShutDown setter.
    ''' </summary>
    Public WriteOnly Property bShutDown_ShutdownIO() As Boolean
        Set(ByVal Value As Boolean)
            mvarShutDown = Value
        End Set
    End Property

    Public ReadOnly Property HSOwned As String
        Get
            Return "HSENC2Rxp3Yf8IlqN8485NA/mwPw=="
        End Get
    End Property

    ''' <summary>
    ''' Returns Success when the command call replies with an empty string, and Queued when it
    ''' replies with an error for a node that is not listening. Failed is returned for any lookup,
    ''' validation or exception failure along the way.
    ''' </summary>
    Public Function Configuration_Set(ByVal HomeID As String, ByVal NodeID As Byte, ByVal Param As Byte, ByVal Size As Byte, ByVal Value As Integer) As ConfigResult
        Dim ConfigSetResult As ConfigResult = ConfigResult.Unknown
        Dim mNW As clsZWNetwork_V3dot0 = Nothing
        Dim mRootDevice As clsZWaveDevice = Nothing
        Try
            ' A non-blank HomeID is looked up directly first. If that finds nothing, each known
            ' network's friendly name is compared trimmed and case-insensitively, so " My Net "
            ' matches a friendly name of "my net".
            If HomeID IsNot Nothing AndAlso Not String.IsNullOrEmpty(HomeID.Trim) Then
                mNW = DM.Network_Get_30(HomeID)
                If mNW Is Nothing Then
                    Dim aPossibleNetworks() As clsZWNetwork_V3dot0 = Nothing
                    aPossibleNetworks = DM.Network_Get_All
                    If aPossibleNetworks IsNot Nothing AndAlso aPossibleNetworks.Length > 0 Then
                        Dim lFriendlyID As String = ""
                        For Each mNWHS In aPossibleNetworks
                            If mNWHS Is Nothing Then Continue For
                            lFriendlyID = DM.GetFriendly(mNWHS.HomeID)
                            If lFriendlyID Is Nothing Then Continue For
                            If String.IsNullOrEmpty(lFriendlyID.Trim) Then Continue For
                            If lFriendlyID.Trim.ToLower = HomeID.Trim.ToLower Then
                                mNW = mNWHS
                                Exit For
                            End If
                        Next
                    End If
                End If
            Else
                ' With no HomeID the target is only unambiguous when at most one network exists;
                ' with two or more networks the call fails instead of choosing one.
                If DM.Network_Count > 1 Then
                    LogWarning("SCRIPT: Configuration_Set called, HomeID was not provided (" & NodeID.ToString & ")", Nothing, "")
                    Configuration_Set = ConfigResult.Failed
                    Exit Function
                End If
                mNW = DM.Network_Get_One
            End If
            If mNW Is Nothing Then
                If HomeID Is Nothing Then HomeID = "(null)"
                LogWarning("SCRIPT: Configuration_Set called, HomeID network was not found (" & HomeID & ")", Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
            ' gZWave must exist because the node lookup in the next block dereferences it.
            If mNW.gZWave Is Nothing Then
                LogWarning("SCRIPT: Configuration_Set called, Network for " & mNW.HomeID & " is not initialized.", Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
        Catch ex As Exception
            LogWarning("SCRIPT: Configuration_Set called, exception getting Network:" & ex.Message, Nothing, "")
            Configuration_Set = ConfigResult.Failed
            Exit Function
        End Try
        Try
            ' Each check guards the next dereference: the root device, then its API, then full
            ' initialization of that API, then its App object. The first failure logs a warning
            ' and returns Failed.
            If InvalidNode(NodeID) Then
                LogWarning("SCRIPT: Configuration_Set called, NodeID was invalid (" & NodeID.ToString & ")", Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
            mRootDevice = mNW.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            If mRootDevice Is Nothing Then
                LogWarning("SCRIPT: Configuration_Set called, root device for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " was not found.", Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
            If mRootDevice.API Is Nothing Then
                LogWarning("SCRIPT: Configuration_Set called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " is not valid.", Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
            If Not mRootDevice.API.InitFull Then
                LogWarning("SCRIPT: Configuration_Set called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " is not fully initialized.", Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
            If mRootDevice.API.App Is Nothing Then
                LogWarning("SCRIPT: Configuration_Set called, application interface for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " is not initialized.", Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
        Catch ex As Exception
            LogWarning("SCRIPT: Configuration_Set called, exception getting root device for node " & NodeID.ToString & " := " & ex.Message, Nothing, "")
            Configuration_Set = ConfigResult.Failed
            Exit Function
        End Try
        ' A Size of 0 skips validation and is passed through unchanged. Otherwise only 1, 2 or 4
        ' bytes are accepted, so Size 3 returns Failed before anything is sent.
        If Size > 0 Then
            If (Size = 1) Then
            ElseIf (Size = 2) Then
            ElseIf (Size = 4) Then
            Else
                LogWarning("SCRIPT: Configuration_Set called with an invalid Size parameter: " & Size.ToString, Nothing, "")
                Configuration_Set = ConfigResult.Failed
                Exit Function
            End If
        End If
        Try
            Dim RetStr As String = ""
            RetStr = mRootDevice.API.App.CONFIGURATION_CONFIGURATION_SET(mRootDevice, Param, Value, Size)
            ' A null reply is turned into non-empty error text so it follows the error path
            ' instead of counting as Success.
            If RetStr Is Nothing Then RetStr = "ERROR: Null return from procedure call."
            If String.IsNullOrEmpty(RetStr.Trim) Then
                Configuration_Set = ConfigResult.Success
            Else
                ' An error for a listening node is final. For a node that is not listening, the
                ' same parameter, value and size are queued on the root's wake-up queue, which is
                ' created on first use, and the call reports Queued instead of Failed.
                If mRootDevice.API.IsListening(mRootDevice.Node_ID) Then
                    LogWarning("SCRIPT: Configuration_Set called, error returned = " & RetStr, Nothing, "")
                    Configuration_Set = ConfigResult.Failed
                Else
                    If mRootDevice.ZWRoot.WakeUp_CQ Is Nothing Then mRootDevice.ZWRoot.WakeUp_CQ = New Queue
                    Dim Q_Item As New clsWakeUp_Queue_Item
                    Q_Item.item_type = ZW_ConstantsEnums.enumWakeUp_Queue_Item_Types.CONFIG_COMMAND
                    Q_Item.config_number = Param
                    Q_Item.config_value = Value
                    Q_Item.config_size = Size
                    mRootDevice.ZWRoot.WakeUp_CQ.Enqueue(Q_Item)
                    Configuration_Set = ConfigResult.Queued
                End If
            End If
        Catch ex As Exception
            LogWarning("SCRIPT: Configuration_Set called, exception calling configuration set command:= " & ex.Message, Nothing, "")
            Configuration_Set = ConfigResult.Failed
            Exit Function
        End Try
    End Function

    Public ReadOnly Property Configuration_Get_Result As Boolean
        Get
            Return mvarConfiguration_Get_Result
        End Get
    End Property
    ''' <summary>
    ''' Returns the parameter value read from the node, or -1 on any failure. Because -1 can also be
    ''' a real parameter value, callers must check Configuration_Get_Result after the call. HomeID
    ''' is matched through Network_Get_30 only, without the friendly-name search done in
    ''' Configuration_Set.
    ''' </summary>
    Public Function Configuration_Get(ByVal HomeID As String, _
                                      ByVal NodeID As Byte, _
                                      ByVal Param As Byte) As Integer
        Dim ConfigSetResult As ConfigResult = ConfigResult.Unknown
        Dim mNW As clsZWNetwork_V3dot0 = Nothing
        Dim mRootDevice As clsZWaveDevice = Nothing
        Dim lReportsProcessed As Byte
        Dim lRetValue As Integer
        ' Cleared up front so every early exit leaves the flag False.
        mvarConfiguration_Get_Result = False
        Try
            If HomeID IsNot Nothing AndAlso Not String.IsNullOrEmpty(HomeID.Trim) Then
                mNW = DM.Network_Get_30(HomeID)
            Else
                If DM.Network_Count > 1 Then
                    LogWarning("SCRIPT: Configuration_Get called, HomeID was not provided (" & NodeID.ToString & ")", Nothing, "")
                    mvarConfiguration_Get_Result = False
                    Configuration_Get = -1
                    Exit Function
                End If
                mNW = DM.Network_Get_One
            End If
            If mNW Is Nothing Then
                If HomeID Is Nothing Then HomeID = "(null)"
                LogWarning("SCRIPT: Configuration_Get called, HomeID network was not found (" & HomeID & ")", Nothing, "")
                mvarConfiguration_Get_Result = False
                Configuration_Get = -1
                Exit Function
            End If
            If mNW.gZWave Is Nothing Then
                LogWarning("SCRIPT: Configuration_Get called, Network for " & mNW.HomeID & " is not initialized.", Nothing, "")
                mvarConfiguration_Get_Result = False
                Configuration_Get = -1
                Exit Function
            End If
        Catch ex As Exception
            LogWarning("SCRIPT: Configuration_Get called, exception getting Network:" & ex.Message, Nothing, "")
            mvarConfiguration_Get_Result = False
            Configuration_Get = -1
            Exit Function
        End Try
        Try
            If InvalidNode(NodeID) Then
                LogWarning("SCRIPT: Configuration_Get called, NodeID was invalid (" & NodeID.ToString & ")", Nothing, "")
                mvarConfiguration_Get_Result = False
                Configuration_Get = -1
                Exit Function
            End If
            mRootDevice = mNW.gZWave.Find_Root_Device_Using_ZWave_NodeID(NodeID)
            If mRootDevice Is Nothing Then
                LogWarning("SCRIPT: Configuration_Get called, root device for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " was not found.", Nothing, "")
                mvarConfiguration_Get_Result = False
                Configuration_Get = -1
                Exit Function
            End If
            If mRootDevice.API Is Nothing Then
                LogWarning("SCRIPT: Configuration_Get called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " is not valid.", Nothing, "")
                mvarConfiguration_Get_Result = False
                Configuration_Get = -1
                Exit Function
            End If
            If Not mRootDevice.API.InitFull Then
                LogWarning("SCRIPT: Configuration_Get called, Z-Wave interface for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " is not fully initialized.", Nothing, "")
                mvarConfiguration_Get_Result = False
                Configuration_Get = -1
                Exit Function
            End If
            If mRootDevice.API.App Is Nothing Then
                LogWarning("SCRIPT: Configuration_Get called, application interface for NodeID " & NodeID.ToString & " on network " & mNW.HomeID & " is not initialized.", Nothing, "")
                mvarConfiguration_Get_Result = False
                Configuration_Get = -1
                Exit Function
            End If
        Catch ex As Exception
            LogWarning("SCRIPT: Configuration_Get called, exception getting root device for node " & NodeID.ToString & " := " & ex.Message, Nothing, "")
            mvarConfiguration_Get_Result = False
            Configuration_Get = -1
            Exit Function
        End Try
        Try
            ' The success flag comes from the call's Boolean return and the value from the ByRef
            ' lRetValue, which stays 0 if the call never assigns it.
            mvarConfiguration_Get_Result = mRootDevice.API.App.CONFIGURATION_CONFIGURATION_GET(mRootDevice.Node_ID, Param, lRetValue, lReportsProcessed, -1)
            Configuration_Get = lRetValue
        Catch ex As Exception
            LogWarning("SCRIPT: Configuration_Get called, exception calling configuration get command:= " & ex.Message, Nothing, "")
            mvarConfiguration_Get_Result = False
            Configuration_Get = -1
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Starts a remove-failed-node process on the interface named by selected_interface_unique and
    ''' replies with JSON of the form {"Response":"..."}. An empty Response means no error was
    ''' caught, which is also the reply when the interface key is not found and nothing is started.
    ''' </summary>
    Public Function ZwaveFunctionRemoveNode(nodeid As String, selected_interface_unique As String) As String
        Dim errmsg As String = ""
        'JSON remove failed node process

        Dim ifaceSettings As Interface_INI_Data = Nothing

        Try

            ' Only one such process may run at a time. The running object is kept in
            ' RemoveFailedNodeObjectFromJSON so a later call can check its Running state.
            If (RemoveFailedNodeObjectFromJSON IsNot Nothing AndAlso
                RemoveFailedNodeObjectFromJSON.Running) Then
                errmsg = "Cannot start remove process, a controller function is still running"
            Else
                'save response to string so it can be polled for later.
                ZwaveFunctionStatus = ""

                'use the new unique method
                Try
                    ' A null selected_interface_unique throws on Trim and lands in the Catch,
                    ' where it is treated as no interface. A key that is absent simply returns
                    ' Nothing from the SortedList indexer.
                    ifaceSettings = CType(gInterfaceSettings(selected_interface_unique.Trim.ToUpper), Interface_INI_Data)
                Catch
                    ifaceSettings = Nothing
                End Try

                If ifaceSettings IsNot Nothing Then
                    RemoveFailedNodeObjectFromJSON = New RFNSObject(ifaceSettings.API.MyNetwork())
                    ' nodeid must parse as an integer from 0 to 255. Text such as "abc" or "300"
                    ' throws, and the outer Catch reports the exception message as "Error: ...".
                    RemoveFailedNodeObjectFromJSON.RemoveFailedNode(CType(Convert.ToInt32(nodeid), Byte))
                End If
            End If
        Catch ex As Exception
            errmsg = "Error: " & ex.Message
        End Try

        Return "{ ""Response"":""" & errmsg & """ }"

    End Function

    ''' <summary>
    ''' Only sets the global polling flag; whatever code reads gEnablePolling decides what that
    ''' changes.
    ''' </summary>
    Public Sub SetPolling(enable As Boolean)
        '#Enable or Disable Polling

        If enable Then
            Globals.gEnablePolling = True
        Else
            Globals.gEnablePolling = False
        End If
    End Sub

    ''' <summary>
    ''' Serialized by JavaScriptSerializer in GetControllerInfo, so its public field names become
    ''' the JSON keys, for example {"num_nodes":12,"controller_nodeid":1,"is_primary":true}.
    ''' </summary>
    Public Class controller_data
        Public num_nodes As Integer
        Public controller_nodeid As Integer
        Public is_primary As Boolean
    End Class

    ''' <summary>
    ''' Reports the node count, the controller node id and the primary/SUC/SIS status of the first
    ''' enabled interface flagged as main, found by scanning the settings list in key order. When no
    ''' such interface exists it returns an error Response object.
    ''' </summary>
    Public Function GetControllerInfo(selected_interface_unique As String) As String

        Dim tmpinterface As Interface_INI_Data = Nothing

        Dim bytes As Byte() = Nothing
        Dim aMainController_Found As Boolean

        For indx = 0 To gInterfaceSettings.Count - 1
            tmpinterface = CType(gInterfaceSettings.GetByIndex(indx), Interface_INI_Data)
            If tmpinterface.Disabled Then Continue For
            If tmpinterface.IsMain Then
                aMainController_Found = True
                Exit For
            End If
        Next
        If aMainController_Found Then
            Dim dataInst As New controller_data
            dataInst.num_nodes = tmpinterface.API.CTRL_NodeCountLocal
            dataInst.controller_nodeid = tmpinterface.API.CTRL_Node
            dataInst.is_primary = tmpinterface.API.CTRL_IsSUCorSISorPrimary

            Return (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(dataInst)
        Else
            Return "{ ""Response"":""Error, interface not found"" }"
        End If
    End Function

    ''' <summary>
    ''' Asks the main interface for the node's routing bytes. It returns Nothing when there is no
    ''' enabled main interface or no route, and a nodeid outside 0-255 throws OverflowException on
    ''' the Byte conversion.
    ''' </summary>
    Public Function GetRoutingInfo(ByVal nodeid As Integer, RemoveNonRepeatingNodes As Boolean, selected_interface_unique As String) As Byte()
        Dim RNNU_Result as ZUpdate.ZW_ConstantsEnums.RNNU_ARR_Returns = ZUpdate.ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown
        Dim i As Interface_INI_Data = GetMainInterface()
        If i Is Nothing Then Return Nothing

        Dim Route As byte() = i.API.GetRoutingInfo(CType(nodeid, Byte), RemoveNonRepeatingNodes, True, False)

        If Route Is Nothing Then
            Return Nothing
        Else
            Return (Route)
        End If

    End Function

    ''' <summary>
    ''' Returns the Optimize_Node outcome as its integer enum value, or Invalid_Environment when no
    ''' enabled main interface exists.
    ''' </summary>
    Public Function RequestNodeNeighborUpdate(ByVal nodeid As Integer, selected_interface_unique As String) As Integer
        Dim RNNU_Result As ZUpdate.ZW_ConstantsEnums.RNNU_ARR_Returns = ZUpdate.ZW_ConstantsEnums.RNNU_ARR_Returns.Unknown

        Dim i As Interface_INI_Data = GetMainInterface()
        If i Is Nothing Then Return CInt(ZUpdate.ZW_ConstantsEnums.RNNU_ARR_Returns.Invalid_Environment)

        RNNU_Result = i.API.Optimize_Node(CType(nodeid, Byte), True, False, False, False)

        Return CInt(RNNU_Result)

    End Function

    '#Returns the dimmable level of the node
    Public Function RequestNodeLevel(ByVal nodeid As Integer, selected_interface_unique As String) As Object
        ' Without a main interface the answer is a result marked Command_Not_Available rather than
        ' Nothing.
        Dim i As Interface_INI_Data = GetMainInterface()
        If i Is Nothing Then Return New IPlugInAPI.PollResultInfo With {.Result = IPlugInAPI.enumPollResult.Command_Not_Available}
        Dim Devs As clsZWaveDevice() = i.API.gZWave.Find_Devices_Using_ZWave_NodeID(CType(nodeid, Byte))
        Dim MultilevelSwitchFound As Boolean
        Dim mDevice As clsZWaveDevice = Nothing
        Dim lIgnore As Boolean
        Dim lRetVal As IPlugInAPI.PollResultInfo
        ' Picks the node's first device that supports status, skipping central-scene devices.
        ' Because mDevice is declared outside the loop, it still holds that device after Exit For,
        ' and Request_Node_Level uses it.
        For Each mDevice In Devs
            lIgnore = False
            Select Case mDevice.ZWData.CommandClass
                Case CommandClasses.Types.COMMAND_CLASS_CENTRAL_SCENE
                    lIgnore = True
            End Select
            If lIgnore Then Continue For
            If mDevice.Status_Support Then
                MultilevelSwitchFound = True
                Exit For
            End If
        Next
        ' If no device qualifies, only Result is set to Command_Not_Available in the returned
        ' value.
        If MultilevelSwitchFound Then
            lRetVal = i.API.Request_Node_Level(mDevice, False, False)
        Else
            lRetVal.Result = IPlugInAPI.enumPollResult.Command_Not_Available
        End If
        Return lRetVal
    End Function

    ''' <summary>
    ''' Scans gInterfaceSettings in key order and returns the first entry that is neither Disabled
    ''' nor lacking IsMain, or Nothing if there is none.
    ''' </summary>
    Private Function GetMainInterface() As Interface_INI_Data
        Dim tmpinterface As Interface_INI_Data = Nothing

        Dim bytes As Byte() = Nothing
        For indx = 0 To gInterfaceSettings.Count - 1
            tmpinterface = CType(gInterfaceSettings.GetByIndex(indx), Interface_INI_Data)
            If tmpinterface.Disabled Then Continue For
            If tmpinterface.IsMain Then
                Return tmpinterface
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a no-operation frame to the node, with txoption narrowed to a Byte and then cast to
    ''' the transmit option enum, so values above 255 throw OverflowException. The Boolean from the
    ''' send call is returned as is.
    ''' </summary>
    Public Function SendNullCommand(ByVal nodeid As Integer, txoption As Integer, selected_interface_unique As String) As Boolean
        Dim i As Interface_INI_Data = GetMainInterface()
        If i Is Nothing Then Return False

        Dim results As Byte() = Nothing
        If i.API.App.NO_OPERATION_NO_OPERATION_SET_TX_OPTION(nodeid, CType(CType(txoption, Byte), ZW_ControllerConst.transmit_options_values)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends the given bytes to the node through the main interface with the route-ack transmit
    ''' option, optionally waiting for a reply. Returns an empty string on success and an error text
    ''' otherwise.
    ''' </summary>
    Public Function SendZwaveRaw(nodeid As Integer, data() As Byte, Length As Integer, wait_response As Boolean, selected_interface_unique As String) As String
        Dim i As Interface_INI_Data = GetMainInterface()
        If i Is Nothing Then Return "Error interface not found"

        Dim results As Byte() = Nothing

        ' The condition negates MASTER_Send_Data's Boolean, so a False result from the send maps
        ' to "Error sending".
        If Not i.API.MASTER_Send_Data(CType(nodeid, Byte), -1, data, wait_response,
                                          CType(Nothing, Zensys.ZWave.CommandClasses.Types),
                                          Nothing, results, False,
                                          ZW_ConstantsEnums.ZWSecureTrans.Undefined,
                                          ZW_ConstantsEnums.ZWCRC16Trans.Undefined,
                                          ZW_ControllerConst.transmit_options_values.HOMESEER_OPTION_ROUTE_ACK,
                                          False) = True Then

            Return "Error sending"
        Else
            Return ""
        End If

    End Function


End Class
