' Holds shared status fields, enums and helper types for the HSPI plug-in class, creates its
' global objects when an instance is built, and supplies localized strings through HSResCode. The
' constructor creates the data manager, product information and command-class-use objects and the
' synchronized interface settings list, then records the instance in Globals.MyHSPI. HSResCode
' must be given a culture when created. Its GS function then looks up strings by tag in that
' culture, falling back to the tag itself or to an error text.
Imports HomeSeerAPI
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Reflection

Partial Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI
#Region "Variable declarations"
    ''' <summary>
    ''' Stores the latest message from an information request of a Zwave Controller function.
    ''' </summary>
    Public ZwaveFunctionStatus As String = ""
    Private ConfigDeviceMessage As String = ""
    Private FunctionMessage As String = ""
    Private AuditResult As String = ""
#End Region

#Region "Enumerated values"
    Friend Enum eConfigDeviceFunction
        Nada
        Rescan
        Remove
        Optimize_Light
        Optimize_Regular
        Optimize_Full
        Audit
        Node_Options
        Node_Associations
        Find_Best
        Replace
    End Enum
    Friend Enum CDReturnTo
        Nowhere = 0
        Options = 1
        Functions = 2
        Tabs = 3
    End Enum
    ''' <summary>
    ''' Backed by a Byte and marked Serializable, so each value takes one byte and can be written by
    ''' the binary formatter imported above.
    ''' </summary>
    <Serializable()> Enum ConfigResult As Byte
        Unknown = 0
        Success = 1
        Queued = 2
        Failed = 3
    End Enum
#End Region


#Region "Variable declarations - CONTINUED"
    Friend ConfigDeviceFunction As eConfigDeviceFunction = eConfigDeviceFunction.Nada
    Friend SpinnerSpinning As Boolean = False
    Friend OptionsSpinnerSpinning As Boolean = False
    Friend NodeSettingsPostData As String = ""
    Friend NodeSettingsDisplayed As Boolean = False
    Friend NodeAssociationsDisplayed As Boolean = False
    Private RescanStarted As DateTime = Date.MinValue
    Private RFNSpinner As Boolean = False
    Private ShowAddNewPollRate As Boolean = False
    Private InUpdateActionsList As Boolean = False
    Private UpdateActionsList_FirstTime As Boolean = False
    Private InUpdateTriggerList As Boolean = False
    Private UpdateTriggerList_FirstTime As Boolean = False
    Friend ListRoot As Boolean = False
    Private Last_Controller_Change As Date = Date.MinValue
    Private Structure InfoList
        Public Description As String
        Public Info As String
    End Structure
   
#End Region

#Region "Variables used in the execution of EventsAndTriggers"
    Private Class top
        Public Name As String = ""
        Public Version As String = ""
        Public List As ArrayList
    End Class

    Private Class SetIOMultiExec
        Public col As List(Of HomeSeerAPI.CAPI.CAPIControl)
        Public API As ZWaveAPI = Nothing
    End Class
    <Serializable()>
    Private Class MEEAScenes
        Public dvRef As Integer
        Public dvButton As Integer
        Public dvNode As Integer
        Public dvScene As String = ""
        Public DeviceName As String = ""
        Public SceneID As Integer
        Public SceneType As ZW_ConstantsEnums.ZWave_Scene_Type
    End Class
    ''' <summary>
    ''' Pairs the HomeSeer trigger/action info with an EvTrig_ZWAVE object so both can be passed and
    ''' stored as one value.
    ''' </summary>
    Friend Structure MyTrigInfo
        Public TrigInfo As HomeSeerAPI.IPlugInAPI.strTrigActInfo
        Public evTrig As EvTrig_ZWAVE
    End Structure
#End Region

#Region "Variables to help understand the ""method"" text of an event"
    Friend ZConfig_Location As String = ""
    Friend ZConfig_Location2 As String = ""

#End Region

    Public Sub New()
        'Initialize the various global objects

        Try
            ' Each global object is built in its own Try block. A failure is logged, the matching
            ' Globals member is not assigned, and the later objects are still created.
            Globals.DM = New clsZWDataManager
        Catch ex As Exception
            Util.LogError("Exception loading the Data Manager: " & ex.Message, Nothing, "")
        End Try

        Try
            Globals.It = New clsZWaveProductIS
        Catch ex As Exception
            Util.LogError("Exception loading product information (IS) file: " & ex.Message, Nothing, "")
        End Try

        Try
            Globals.CCUse = New clsCommandClassUse
        Catch ex As Exception
            Util.LogError("Exception initializing Command Class Use Flags: " & ex.Message, Nothing, "")
        End Try

        Try
            gInterfaceSettings_Sync = New System.Collections.SortedList
            ' Synchronized returns a thread-safe wrapper over gInterfaceSettings_Sync. Both names
            ' reach the same entries, but only access through gInterfaceSettings takes the
            ' wrapper's lock.
            gInterfaceSettings = System.Collections.SortedList.Synchronized(gInterfaceSettings_Sync)
        Catch ex As Exception

        End Try

        ' This line runs last and outside any Try, so the global reference to this instance is set
        ' even when an earlier object failed to load.
        Globals.MyHSPI = Me
    End Sub
End Class

Friend Class HSResCode
    Private mvarRM As System.Resources.ResourceManager = Nothing
    Private mvarCult As System.Globalization.CultureInfo

    Public Sub New(Cult As System.Globalization.CultureInfo)
        ' A missing culture stops construction with an exception, because GS passes mvarCult to
        ' every lookup.
        If Cult Is Nothing Then
            Throw New Exception("The Culture information MUST be supplied when initializing this class.")
        End If
        mvarCult = Cult
        ' If the ResourceManager cannot be created, the error is only logged and mvarRM stays
        ' Nothing. GS then reaches its general Catch and returns the error text.
        Try
            'catch initialization errors
            mvarRM = New System.Resources.ResourceManager("ZUpdate.Resources", System.Reflection.Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Util.LogError("Error starting Resource Manager - messages may not display properly: " & ex.Message, Nothing, "")
        End Try
    End Sub
    ''' <summary>
    ''' Gets a string from the resource file, based on the TagName supplied.
    ''' </summary>
    ''' <param name="TagName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GS(ByRef TagName As String) As String
        ' A Nothing or empty tag returns an empty string before any lookup is tried.
        If TagName Is Nothing Then Return ""
        If Util.StringIsNullOrEmpty(TagName) Then Return ""
        Try
            ' ResourceManager.GetString returns Nothing for a key that is absent from a resource
            ' set it did find, so callers can receive Nothing as well as text.
            Return mvarRM.GetString(TagName, mvarCult)
        Catch ex As System.Resources.MissingManifestResourceException
            ' When no resources exist for the culture or its fallbacks, the tag itself is
            ' returned, so the caller still has readable text; for example, GS("Title") gives
            ' "Title".
            Return TagName
        Catch ex As Exception
            Return "Error getting resource: " & ex.Message
        End Try
    End Function
End Class
