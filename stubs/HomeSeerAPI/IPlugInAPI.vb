' Stands in for the host library HomeSeerAPI (an outside library that can't be had): the plug-in interface
' IPlugInAPI that the host calls on a plug-in, with the members the plug-in class HSPI implements, and the
' nested structures and enums passed through it.
Imports System.Collections.Generic
Imports System.Collections.Specialized

Namespace HomeSeerAPI
    Public Interface IPlugInAPI

        ' ---- nested types ----
        <Serializable()>
        Structure strTrigActInfo
            Public evRef As Integer
            Public UID As Integer
            Public TANumber As Integer
            Public SubTANumber As Integer
            Public DataIn As Byte()
        End Structure

        <Serializable()>
        Structure strMultiReturn
            Public sResult As String
            Public DataOut As Byte()
            Public TrigActInfo As strTrigActInfo
        End Structure

        <Serializable()>
        Structure strInterfaceStatus
            Public intStatus As Integer
            Public sStatus As String
        End Structure

        Enum enumPollResult
            Success = 0
            Device_Not_Found = 1
            Calling_Wrong_Plugin = 2
            Error_Occured = 3
            Poll_Not_Done = 4
            Device_is_root = 5
            Device_Not_Ready = 6
            Command_Not_Available = 7
            CC_Not_Supported = 8
            Job_Enqueued = 9
            Job_Succeeded = 10
        End Enum

        <Serializable()>
        Structure PollResultInfo
            Public Result As enumPollResult
            Public Value As Double
        End Structure

        ' ---- general ----
        Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object
        Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object
        Sub PluginPropertySet(ByVal proc As String, ByVal value As Object)
        Function SupportsMultipleInstances() As Boolean
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        Function InstanceFriendlyName() As String
        ReadOnly Property Name As String
        Function Capabilities() As Integer
        Function AccessLevel() As Integer
        ReadOnly Property HSCOMPort As Boolean
        Function InitIO(ByVal port As String) As String
        Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object)
        Function InterfaceStatus() As strInterfaceStatus
        Function PollDevice(dvref As Integer) As PollResultInfo
        Function RaisesGenericCallbacks() As Boolean
        Function Search(SearchString As String, RegEx As Boolean) As SearchReturn()
        Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))
        Sub ShutdownIO()

        ' ---- pages and device configuration ----
        Function GenPage(link As String) As String
        Function PagePut(data As String) As String
        Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function SupportsAddDevice() As Boolean
        Function ConfigDevice(ref As Integer, user As String, userRights As Integer, newDevice As Boolean) As String
        Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn

        ' ---- actions ----
        Function ActionCount() As Integer
        Property ActionAdvancedMode As Boolean
        Function ActionBuildUI(ByVal sUnique As String, ActInfo As strTrigActInfo) As String
        Function ActionConfigured(ByVal ActInfo As strTrigActInfo) As Boolean
        Function ActionReferencesDevice(ByVal ActInfo As strTrigActInfo, ByVal dvRef As Integer) As Boolean
        Function ActionFormatUI(ByVal ActInfo As strTrigActInfo) As String
        ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String
        Function ActionProcessPostUI(PostData As NameValueCollection, ActInfoIN As strTrigActInfo) As strMultiReturn
        Function HandleAction(ActInfo As strTrigActInfo) As Boolean

        ' ---- triggers and conditions ----
        Property Condition(TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers() As Boolean
        ReadOnly Property TriggerCount() As Integer
        ReadOnly Property TriggerName(TriggerNumber As Integer) As String
        ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String
        Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerConfigured(ByVal TrigInfo As strTrigActInfo) As Boolean
        Function TriggerReferencesDevice(ByVal TrigInfo As strTrigActInfo, ByVal dvRef As Integer) As Boolean
        Function TriggerFormatUI(ByVal TrigInfo As strTrigActInfo) As String
        Function TriggerProcessPostUI(ByVal PostData As NameValueCollection, ByVal TrigInfoIn As strTrigActInfo) As strMultiReturn
        Function TriggerTrue(ByVal TrigInfo As strTrigActInfo) As Boolean
    End Interface
End Namespace
