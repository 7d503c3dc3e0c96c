Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Security.Cryptography
Imports HomeSeerAPI

''' <summary>
''' Module for global variables and constants
''' </summary>
''' <remarks></remarks>
Module Globals

    Friend Const TIME_STAMP As String = "hh:mm:ss:ffff"
    Friend Const vbCrLf As String = Microsoft.VisualBasic.Constants.vbCrLf
    Friend Const vbLf As String = Microsoft.VisualBasic.Constants.vbLf
    Friend Const vbCr As String = Microsoft.VisualBasic.Constants.vbCr
    Friend Const vbTab As String = Microsoft.VisualBasic.Constants.vbTab
    Friend Const vbNullChar As String = Microsoft.VisualBasic.Constants.vbNullChar

    ''' <summary>
    ''' Used to configure the DB
    ''' </summary>
    ''' <param name="DoWhat"></param>
    ''' <param name="SaveThis"></param>
    ''' <param name="ref"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DoDBConfigItem(ByVal DoWhat As DBDoWhat, ByVal SaveThis As Object, Optional ByVal ref As Integer = 0) As Boolean
        DoDBConfigItem = True
        Return DoDBConfigItem
    End Function

    Friend Sub SaveConfigDBReal(ByVal what As Integer) 'The part inside a database transaction
    End Sub

    Friend MyHSPI As HSPI = Nothing
    Public hs As HomeSeerAPI.IHSApplication
    ''' <summary>
    ''' External devices need to know the interface with which they are associated
    ''' </summary>
    ''' <remarks></remarks>
    Public Const IFACE_NAME As String = "Z-Wave"

    Public Const INI_FILE As String = "Z-Wave.ini"

    Friend zwEventActionQ_real As New Queue 'Holds the address of the device to do, so we can have up to QLen items. Not more than once!
    Friend zwEventActionQ As Queue 'Holds the address of the device to do, so we can have up to QLen items. Not more than once!
    Friend AREV_ZWEA As New AutoResetEvent(False) '(initial) State -> non-signaled
    Friend ZWEA_Thread As Threading.Thread

    Friend DM As clsZWDataManager = Nothing
    ''' <summary>
    ''' Information about all available products
    ''' </summary>
    ''' <remarks></remarks>
    Friend It As clsZWaveProductIS = Nothing
    ''' <summary>
    ''' Controls what Command Classes are supported by the plugin
    ''' </summary>
    ''' <remarks></remarks>
    Friend CCUse As clsCommandClassUse = Nothing

    Friend gProgStartDone As Boolean = False
    Friend gProgStartTime As Date

    Friend gExePath As String = ""
    Friend gMultiConfigResult As String = ""

    Friend gConfigFilename As String = "Z-Wave2.db"
    Friend Const gDBFile As String = "Z-Wave2.db"
    Friend Const DBVersion As Integer = 20140824
    Friend Const IRDBVersion As Integer = 20150826
    Friend gInterfaceStatus As IPlugInAPI.strInterfaceStatus

    Friend RM As HSResCode = Nothing

    Friend FixedLocations As String() 'Locations available for user to pick from

    'When the device has no location available then trying to use the first setup location
    'better than leaving it to None
    'Note when setting up new devices the first location is the default if non is set.
    'But multiple scheme have not been implemented, so some manual editing of the setup calls is
    'necessary for setting up devices in multiple schemes.
    Friend bUseLocation2 As Boolean = False

    Friend bLocationFirst As Boolean = True

    Friend gGlobalTempScaleF As Boolean = True

    ''' <summary>
    ''' Time until first attempt fails
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DEFAULT_SEND_TIMEOUT As Integer = 8000
    Public gEnablePolling As Boolean = True
    Public gDeviceDebug As Boolean = False
    Public gSendTimeout As Integer = DEFAULT_SEND_TIMEOUT
    Friend DBVersion_from_DB As Integer = -1 'Until we load it

    Friend StartingAPI As Boolean = False
    Friend SystemThreads As New List(Of Thread)
    Friend gSaveConfigPending As Boolean = False
    Friend gLastControllerSceneProg_ID As Integer = -1
    Friend gLastControllerSceneProg_Date As Date

    'Was Globals.Device_Count_ForceOne. It was supposed to consider a single controller as a master.
    'Disabled for now, because there's no way to now which one is the controller to be considered as a master
    Friend ZWave_Controller_OnlyOne As Boolean = False
    ''' <summary>
    ''' When adding all the devices on startup
    ''' </summary>
    ''' <remarks></remarks>
    Friend ForceDisconnect As Boolean = False
    Friend CreatingDevices As Boolean = False
    ''' <summary>
    ''' For most commands, if we take more that this long then something is wrong, 20 seconds
    ''' </summary>
    ''' <remarks></remarks>
    Friend Response_Wait As Integer = 20000
    Friend Response_Wait_Secure As Integer = 40000
    Private mvargDebugLog As Boolean = False

    Friend Property gDebugLog As Boolean
        Set(ByVal value As Boolean)
            If value And Not mvargDebugLog Then 'Turning on
                mvargDebugLog = value
                LogDebug("DEBUG ENABLED, Version=" & PluginVersion(), Nothing, "")
            Else
                If Not (value) And mvargDebugLog Then 'Turning off
                    LogDebug("========== DEBUG DISABLED =====================================================", Nothing, "")
                    mvargDebugLog = value
                Else 'Same state is being set
                    mvargDebugLog = value
                End If
            End If
        End Set
        Get
            Return mvargDebugLog
        End Get
    End Property

    Friend Class clsHSDeviceState
        Friend OKToLog As Boolean = True
        Friend Name As String = ""
    End Class
    Friend HSDevState As Hashtable
    Friend HSDevState_Sync As Hashtable
End Module
