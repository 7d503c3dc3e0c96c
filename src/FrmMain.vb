' Drives a Windows Forms firmware updater for Z-Wave devices in four steps: choose and enable a
' serial or Ethernet interface, manage the network's nodes, pick nodes and an image file, then
' send the image. Long operations run on new threads that share form fields such as ISetActive,
' ItemsToProgram, SelectedNodeID and AbortUpdate, and they reach controls only through helpers
' that re-invoke themselves on the UI thread. InitTH keeps one interface entry in
' HSPI.gInterfaceSettings and initializes it, and later calls reach the library API through
' ISetActive. An update runs UpdateTH, which calls StartUpdate for each node, watches the device's
' byte count, and then refreshes version info through ResetAbortButton and UpdateVersions.
Imports System.IO
Imports System.Threading
Imports Scheduler
Imports HomeSeerAPI
Imports Zensys.ZWave
Imports Zensys.Utils
Imports ZW_ConstantsEnums

Public Class FrmMain

  ''' <summary>
  ''' Each delegate below lets its matching method call itself again on the UI thread when
  ''' InvokeRequired is true, so worker threads can use those methods to change controls.
  ''' </summary>
  Private Delegate Sub UpdateLogDelegate(ByVal msg As String)
  Private Delegate Sub UpdateItemDelegate(ByVal nodeid As Integer)
  Private Delegate Sub EnableDisabledButtonDelegate()
  Private Delegate Sub EraseDoneDelegate()
  Private Delegate Sub EnableStep1Delegate()
  Private Delegate Sub RemoveDoneDelegate()
  Private Delegate Sub AddSecDoneDelegate()
  Private Delegate Sub FirmwareUpdateUIDelegate()
  Private Delegate Sub ProgressUpdateDelegate()
  Private Delegate Sub ResetAbortButtonDelegate()

  Public Enum zw_functions
    zw_idle
    zw_add
    zw_remove
  End Enum

  ''' <summary>
  ''' One checked node queued for an update, with the manufacturer, product type and product ID that
  ''' LstDevices_ItemChecked compares so that a batch holds only one kind of device.
  ''' </summary>
  Private Class fwitem
    Public nodeid As Byte
    Public manid As Integer
    Public prodtype As Integer
    Public prodid As Integer
    Public done As Boolean = False
  End Class

  ''' <summary>
  ''' Set in FrmMain_Load to the running form, giving shared access to that instance.
  ''' </summary>
  Public Shared gFrmMain As FrmMain

  ''' <summary>
  ''' Both timers are one-shot: each Tick handler disables its own timer on the first tick, so they
  ''' only delay the startup checks until the form is up.
  ''' </summary>
  Private WithEvents TmrWarn As New System.Windows.Forms.Timer
  Private WithEvents TmrStart As New System.Windows.Forms.Timer

  Private Const USB_INTERFACE As String = "USB Z-Wave Interface"
  Private plug As HSPI
  ''' <summary>
  ''' The interface entry in use. Worker threads read its API. It is set back to Nothing when
  ''' initialization fails, so the next Enable builds a fresh entry.
  ''' </summary>
  Private ISetActive As Interface_INI_Data
  ''' <summary>
  ''' These three hold the user's interface, port and address choices. The change handlers write
  ''' them and InitTH reads them on its worker thread.
  ''' </summary>
  Private selected_interface As String = ""
  Private selected_comport As String = ""
  Private selected_ip As String = ""
  Private FunctionToExecute As zw_functions = zw_functions.zw_idle
  Private MyControllerFunction As ControllerFunction
  ''' <summary>
  ''' Kept in a field because FunctionAddTH, running on the helper's thread, calls UpdateUI on this
  ''' same object.
  ''' </summary>
  Private AddCallbackTH As CallBackThread
  ''' <summary>
  ''' Nodes queued for the next update, rebuilt on every check change; UpdateTH and UpdateVersionsTH
  ''' both loop over it.
  ''' </summary>
  Private ItemsToProgram As New ArrayList
  ''' <summary>
  ''' Folder name "&lt;manufacturer&gt;_&lt;product ID&gt;_&lt;product type&gt;" for the first
  ''' checked node; empty while no supported node is checked.
  ''' </summary>
  Private SelectedDir As String = ""
  ''' <summary>
  ''' Set by the Abort button or by the status poller. UpdateTH, FirmwareStatusUpdateTH and
  ''' UpdateUIProgress all read it, and UpdateTH sets it after the last node to stop the polling
  ''' loops.
  ''' </summary>
  Private AbortUpdate As Boolean
  Private SelectedFile As String = ""
  ''' <summary>
  ''' Node currently being flashed. StartUpdate's metadata request, the status poller and the
  ''' progress display all look the device up by this value rather than by a parameter.
  ''' </summary>
  Private SelectedNodeID As Byte
  ''' <summary>
  ''' Nodes finished in the running batch; shown in LblProgress and used as ProgressAll's value.
  ''' </summary>
  Private UpdatesComplete As Integer
  ''' <summary>
  ''' Completion text written by the poller and shown once by UpdateFirmwareUpdateUI, which clears
  ''' it after display.
  ''' </summary>
  Private StatCompletion As String = ""

  Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    gFrmMain = Me
    gExePath = My.Application.Info.DirectoryPath
    LblVersion.Text = My.Application.Info.Version.ToString

    ' manually add USB and ZNet interface options
    CmbInterfaces.Items.Add(USB_INTERFACE)
    CmbInterfaces.Items.Add("HomeSeer Z-NET Ethernet")

    ' disable the enable interface button and others all until they select an interface
    EnableStep1()

    ' initialize interface
    plug = New HSPI
    hs = New hsapi
    ' InitIO returns an empty string on success; any other text is logged and startup carries on.
    Dim InitIOResult As String = plug.InitIO("")
    If InitIOResult <> "" Then UpdateLog("Error initializing: " & InitIOResult)
    hsutil.gRegister = New clsRegister

    ' get setting from the ini file
    If HSPI.gInterfaceSettings.Count > 0 Then

      ' Only the first saved entry is used, in line with InitTH, which keeps a single entry.
      Dim ISettings As Interface_INI_Data = HSPI.gInterfaceSettings.GetByIndex(0)
      ISetActive = ISettings
      If Not ISettings.IFace Is Nothing Then
        ' Setting CmbInterfaces.SelectedItem raises its change handler, which fills the port list;
        ' only after that can the saved port be selected, and CmbComPort's own handler then sets
        ' selected_comport.
        If ISettings.IFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.c_COMPORT Then
          ' com port
          CmbInterfaces.SelectedItem = USB_INTERFACE
          CmbComPort.SelectedItem = ISettings.COMPort
        ElseIf ISettings.IFace.ZModel = ZW_ConstantsEnums.ZwaveInterfaceModel.d_ETHERNET Then
          ' Zipgateway
          CmbInterfaces.SelectedItem = "HomeSeer Z-NET Ethernet"
          TxtIP.Text = ISettings.IPAddress
          selected_ip = ISettings.IPAddress
        End If
      End If

    End If

    ' TmrStart (500 ms) ticks before TmrWarn (1000 ms), so the license check comes ahead of the
    ' first-run warning.
    TmrWarn.Interval = 1000      ' interval to display warning really should be longer
    TmrWarn.Enabled = True       ' enable timer

    TmrStart.Interval = 500
    TmrStart.Enabled = True       ' enable timer

    ' check for updates to the utility
    CheckForUpdates()

  End Sub

  ''' <summary>
  ''' Runs the updater twice. The first run uses /justcheck and blocks until it exits. An exit code
  ''' of 0 starts a second run with no arguments, which is not awaited. Any exception, such as a
  ''' process that cannot start, is swallowed, so a failure here never stops the form from loading.
  ''' </summary>
  Private Sub CheckForUpdates()

    Dim ZU As New Process

    Try
      ' the updater will check for updates and try to update itself

      If File.Exists(gExePath & "\ZFlashUpdater.exe") Then

        ' run first just to check for updates
        ZU.StartInfo.Arguments = "/justcheck"
        ZU.StartInfo.FileName = "ZFlashUpdater.exe"
        ZU.StartInfo.UseShellExecute = False
        ZU.Start()
        ZU.WaitForExit()

        Dim Ret As Integer = ZU.ExitCode

        If Ret = 0 Then

          ' run unattended mode
          ZU.StartInfo.Arguments = ""
          ZU.StartInfo.FileName = "ZFlashUpdater.exe"
          ZU.StartInfo.UseShellExecute = False
          ZU.Start()

        End If

      End If

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Enables the control for the chosen interface and records the choice. For USB the port list is
  ''' rebuilt from the current serial port names; null or blank names are skipped and the rest are
  ''' trimmed.
  ''' </summary>
  Private Sub CmbInterfaces_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbInterfaces.SelectedIndexChanged

    ' what interface is selected?
    ' based on the interface, re-enable things and get the interface settings
    Dim Ifacename As String = CmbInterfaces.SelectedItem

    Select Case Ifacename
      Case Is = USB_INTERFACE

        CmbComPort.Enabled = True
        TxtIP.Enabled = False
        CmbComPort.Items.Clear()

        For Each strT As String In My.Computer.Ports.SerialPortNames
          If strT Is Nothing Then
            Continue For
          ElseIf String.IsNullOrEmpty(strT.Trim()) Then
            Continue For
          Else
            CmbComPort.Items.Add(strT.Trim())
          End If
        Next

        selected_interface = USB_INTERFACE

      Case Is = "HomeSeer Z-NET Ethernet"

        TxtIP.Enabled = True
        CmbComPort.Enabled = False
        selected_interface = "HomeSeer Z-NET Ethernet"

    End Select

  End Sub

  ''' <summary>
  ''' The button text doubles as state: "Enable" starts InitTH, and any other text starts
  ''' DisableInterfaceTH. Step 1 is disabled first so a second click cannot start another thread;
  ''' each thread re-enables it when done.
  ''' </summary>
  Private Sub ButEnableInterface_Click(sender As Object, e As EventArgs) Handles ButEnableInterface.Click
    ' enable the interface

    If ButEnableInterface.Text = "Enable" Then

      If selected_interface = "HomeSeer Z-NET Ethernet" Then

        Dim result As MsgBoxResult = MsgBox("If your Z-NET is currently enabled in another controller or software, you will need to shut down that controller/software before enabling the Z-NET here.", MsgBoxStyle.OkCancel)

        If result = MsgBoxResult.Cancel Then
          ' do nothing
          Exit Sub
        End If

      End If

      ' disable to prevent being clicked again
      GroupBoxStep1.Enabled = False

      Dim FuncThread As New Thread(AddressOf InitTH)
      FuncThread.Start()

    Else

      GroupBoxStep1.Enabled = False

      ' disable interface and de-register an interface with the library
      Dim FuncThread As New Thread(AddressOf DisableInterfaceTH)
      FuncThread.Start()
    End If

  End Sub

  ''' <summary>
  ''' Shuts down the API of the single stored entry. ISetActive is left in place, so a later Enable
  ''' with the same COM port reuses it without rewriting settings. The buttons are reset through
  ''' EnableEnableButton in every case.
  ''' </summary>
  Private Sub DisableInterfaceTH()
    ' called from a thread

    ' disable interface and de-register an interface with the library
    If ISetActive IsNot Nothing Then
      ' get the interface settings
      Dim item As Interface_INI_Data = HSPI.gInterfaceSettings.GetByIndex(0)
      If item IsNot Nothing Then
        item.API.ShutDown_ZWaveAPI()
      End If
    End If
    EnableEnableButton()

  End Sub

  ''' <summary>
  ''' Returns the form to the not-enabled state: step 2 and the network buttons turn off while step
  ''' 1 stays usable.
  ''' </summary>
  Private Sub EnableEnableButton()

    If Me.InvokeRequired Then
      Dim d As New EnableDisabledButtonDelegate(AddressOf EnableEnableButton)
      Me.Invoke(d, New Object() {})
    Else
      ButEnableInterface.Text = "Enable"
      GroupBoxStep2AddDeviceToBeUpdated.Enabled = False
      GroupBoxStep1.Enabled = True
      ButAddToNetwork.Enabled = False
      ButErase.Enabled = False
    End If
  End Sub

  ''' <summary>
  ''' Builds or reuses the single interface entry, then initializes it. Success syncs existing
  ''' device info and enables step 2. Any failure clears ISetActive and resets the form to step 1.
  ''' </summary>
  Private Sub InitTH()
    ' the init will update and register the interface with the hs-z-wave library

    Dim NeedToAdd As Boolean
    Dim initok As Boolean
    Dim ISettings As Interface_INI_Data

    Select Case selected_interface
      Case USB_INTERFACE
        ' first get the selected comports setting from the ini file, is it different?
        If ISetActive IsNot Nothing Then
          ' Only the COM port is compared; a matching port skips rewriting the settings and goes
          ' straight to initialization.
          If ISetActive.COMPort <> selected_comport Then
            NeedToAdd = True
          End If
        Else
          ISetActive = New Interface_INI_Data

          NeedToAdd = True
        End If

        If NeedToAdd Then
          Try

            ISetActive.IsMain = True
            ' A fresh GUID becomes the entry's key; the collection stores it trimmed and
            ' upper-cased.
            ISetActive.Unique = GenGUID()

            ISetActive.COMPort = selected_comport
            ISetActive.IFace = New clsZW_IFace(ZwaveInterfaceModel.c_COMPORT)

            ' Clearing first leaves exactly one entry, which is why later code can read it back
            ' with GetByIndex(0).
            HSPI.gInterfaceSettings.Clear()

            HSPI.gInterfaceSettings.Add(ISetActive.Unique.Trim.ToUpper, ISetActive)

            'save them to the ini file
            SaveSettings(False)
            ' Reading index 0 again after SaveSettings points ISetActive at whatever object the
            ' collection holds now.
            ISetActive = HSPI.gInterfaceSettings.GetByIndex(0)

            initok = True

          Catch ex As Exception
            ' Any failure while building or saving the entry shows this message and leaves initok
            ' False, which sends the form back to step 1.
            MsgBox("Error, check interface settings.")
            initok = False
          End Try
        Else
          initok = True
        End If

      Case "HomeSeer Z-NET Ethernet" ' Z-NET

        If ISetActive IsNot Nothing Then
          ' The saved entry is reused only if it is an Ethernet one with the typed address.
          If ISetActive.IFace.ZModel <> ZwaveInterfaceModel.d_ETHERNET OrElse ISetActive.IPAddress <> selected_ip Then
            NeedToAdd = True
          Else
            ISettings = ISetActive
          End If
        Else
          NeedToAdd = True
        End If

        If NeedToAdd Then
          ISettings = New Interface_INI_Data
          ISettings.IsMain = True
          ISettings.Unique = GenGUID()

          ' set the ip address
          ISettings.IPAddress = TxtIP.Text
          ISettings.IFace = New clsZW_IFace(ZwaveInterfaceModel.d_ETHERNET)
          ' Every new Ethernet entry uses port 2001; the address is TxtIP's text as typed.
          ISettings.Port = 2001

          ' clear out old interfaces
          HSPI.gInterfaceSettings.Clear()
          ISetActive = ISettings ' set as active interface here

          HSPI.gInterfaceSettings.Add(ISettings.Unique.Trim.ToUpper, ISettings)

          'save them to the ini file
          SaveSettings(False)
          ISetActive = HSPI.gInterfaceSettings.GetByIndex(0)
        End If

        ' The Ethernet path always counts as ready here; a failure can only come from
        ' InitSingleInterface below.
        initok = True

    End Select

    If initok Then

      ' An empty Result string means success. Any other value clears ISetActive and resets to step
      ' 1, so the next attempt builds a new entry.
      Dim InitResult As InterfaceInitFailure = InitSingleInterface(ISetActive.Unique, True)

      If InitResult.Result = "" Then
        ' success

        ISetActive = HSPI.gInterfaceSettings.GetByIndex(0)

        ' if there are other devices
        If ISetActive.API.LocalNodeList.Count > 1 Then
          ' as a last thing, get the MFG/Model/ID/Version for each existing Z-Wave device
          LogInfo("Getting manufacturer information for existing devices...")
          ' Full sync of all nodes so that RefreshDevices, called next, has manufacturer, product
          ' and version data to filter and show.
          ISetActive.API.gZWave.Devices_00_Start(True, Nothing, ZW_ConstantsEnums.SyncType.Full)
        End If

        LogInfo("Init Done.")

        EnableDisabledButton()

      Else
        ISetActive = Nothing
        EnableStep1()
      End If

    Else
      ISetActive = Nothing
      EnableStep1()
    End If

  End Sub

  ''' <summary>
  ''' Switches to the enabled state: the button reads "Disable", erase and add-to-network turn on,
  ''' and the device list is rebuilt before step 1 is re-enabled and both progress bars are cleared.
  ''' </summary>
  Private Sub EnableDisabledButton()

    If Me.InvokeRequired Then
      Dim d As New EnableDisabledButtonDelegate(AddressOf EnableDisabledButton)
      Me.Invoke(d, New Object() {})
    Else
      ButEnableInterface.Text = "Disable"
      ButAddToNetwork.Enabled = True
      ButErase.Enabled = True

      GroupBoxStep2AddDeviceToBeUpdated.Enabled = True

      ' get all devices attached to the library
      RefreshDevices()

      GroupBoxStep1.Enabled = True
      LblStatus.Text = ""
      LblProgress.Text = ""
      ProgressAll.Value = 0
      ProgressDevice.Value = 0

    End If
  End Sub

  Private Sub UpdateVersions()
    ' Called from ResetAbortButton on the UI thread; the per-node syncs run on a new thread
    ' instead.
    Dim FuncThread As New Thread(AddressOf UpdateVersionsTH)
    FuncThread.Start()
  End Sub

  Private Sub UpdateVersionsTH()

    Try
      LogInfo("Updating version info...")
      For Each itm As fwitem In ItemsToProgram
        ' Full sync of only this node, then its version cell is refreshed; any exception quietly
        ' ends the loop.
        ISetActive.API.gZWave.Devices_00_Start(True, Nothing, ZW_ConstantsEnums.SyncType.Full, , itm.nodeid)
        UpdateSingleItemInList(itm.nodeid)
      Next
      LogInfo("Version updates complete.")

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Finds the node in LocalNodeList and writes its application version string into column 4 of the
  ''' matching checked row. Rows are matched by the node ID text in column 0. Both progress bars are
  ''' then set to full.
  ''' </summary>
  Private Sub UpdateSingleItemInList(ByVal nodeid As Integer)

    If Me.InvokeRequired Then
      Dim d As New UpdateItemDelegate(AddressOf UpdateSingleItemInList)
      Me.Invoke(d, New Object() {nodeid})
    Else
      ' go through all devices attached to the library
      For Each rootdev As clsZWaveRoot_3dot0 In ISetActive.API.LocalNodeList

        If rootdev.NodeID = nodeid Then

          For i = 0 To LstDevices.CheckedItems.Count - 1
            Dim Item As ListViewItem = LstDevices.CheckedItems.Item(i)
            Dim val As Integer = Convert.ToInt32(Item.SubItems(0).Text)
            If val = nodeid Then
              Item.SubItems(4).Text = rootdev.Node_Version_Info._AppString
              Exit For
            End If
          Next

        End If

      Next

      ' ProgressAll.Maximum is one more than the batch size (see ButStartUpdate), so this is what
      ' fills its last step.
      ProgressAll.Value = ProgressAll.Maximum
      LblStatus.Text = "Updates Complete"
      ProgressDevice.Value = ProgressDevice.Maximum

    End If
  End Sub

  ''' <summary>
  ''' Rebuilds LstDevices with only the nodes that have a nonzero manufacturer ID and the PIC_DLoad
  ''' class. Columns are node ID, short manufacturer name, product ID, product type and application
  ''' version. The check handler and UpdateSingleItemInList rely on column 0 holding the node ID and
  ''' column 4 the version. An exception leaves the list as far as it got.
  ''' </summary>
  Private Sub RefreshDevices()
    Try

      ' While CTRL_IsSecondaryOrInclusion is true, adding and removing nodes from this form is
      ' turned off.
      If ISetActive.API.CTRL_IsSecondaryOrInclusion Then
        ButtonAddDevice.Enabled = False
        ButtonRemoveDevice.Enabled = False
      Else
        ButtonAddDevice.Enabled = True
        ButtonRemoveDevice.Enabled = True
      End If

      LstDevices.View = View.Details
      LstDevices.Items.Clear()

      ' get all devices attached to the library
      For Each rootdev As clsZWaveRoot_3dot0 In ISetActive.API.LocalNodeList

        ' Each node is looked up again through the network found by the entry's HomeIDRaw, which
        ' supplies the manufacturer and class data used below.
        Dim zwnet As clsZWNetwork_V3dot0 = DM.Network_Get(ISetActive.HomeIDRaw)
        Dim zwdev As clsZWaveDevice = zwnet.gZWave.Find_First_Device_Using_ZWave_NodeID(rootdev.NodeID)

        ' skip the controller nodes
        If zwdev IsNot Nothing AndAlso zwdev.ZWRoot.Manufacturer_ID <> 0 Then

          ' only get devices that have the PIC_DLoad class
          If zwdev.ZWRoot.CheckClass(Zensys.ZWave.CommandClasses.Types.PIC_DLoad) Then

            Dim itm As New ListViewItem(rootdev.NodeID.ToString, 0)

            itm.SubItems.Add(ZWave_Company.ZW_Company.NameShort(zwdev.ZWRoot.Manufacturer_ID, 0, 0))
            itm.SubItems.Add(zwdev.ZWRoot.Manufacturer_Prod_ID.ToString)
            itm.SubItems.Add(zwdev.ZWRoot.Manufacturer_Prod_Type.ToString)
            itm.SubItems.Add(zwdev.ZWRoot.Node_Version_Info._AppString)

            LstDevices.Items.Add(itm)

          End If

        End If

      Next

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Returns the form to its starting state: only interface selection and the Enable button are
  ''' active, and steps 2 to 4 are off. It is public and re-invokes itself on the UI thread, so
  ''' worker threads can call it.
  ''' </summary>
  Public Sub EnableStep1()

    If Me.InvokeRequired Then
      Dim d As New EnableStep1Delegate(AddressOf EnableStep1)
      Me.Invoke(d, New Object() {})
    Else
      CmbInterfaces.Enabled = True
      CmbComPort.Enabled = True
      TxtIP.Enabled = True

      ButEnableInterface.Text = "Enable"

      ButEnableInterface.Enabled = True
      ButAddToNetwork.Enabled = False
      ButErase.Enabled = False

      GroupBoxStep1.Enabled = True
      GroupBoxStep2AddDeviceToBeUpdated.Enabled = False
      GroupBoxStep3SelectFile.Enabled = False
      GroupBoxStep4UpdateDevice.Enabled = False

    End If
  End Sub

  Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

  End Sub

  Private Sub CmbComPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbComPort.SelectedIndexChanged
    selected_comport = CmbComPort.SelectedItem
  End Sub

  Private Sub TxtIP_TextChanged(sender As Object, e As EventArgs) Handles TxtIP.TextChanged
    selected_ip = TxtIP.Text
  End Sub

  Private Sub ButtonAddDevice_Click(sender As Object, e As EventArgs) Handles ButtonAddDevice.Click

    ' Only this box is locked here; GroupBoxStep2Update unlocks it again when the add finishes.
    GroupBoxStep2AddDeviceToBeUpdated.Enabled = False ' while add is in progress, dont let user add a second time

    CmbFiles.Items.Clear()
    GroupBoxStep3SelectFile.Enabled = False
    GroupBoxStep4UpdateDevice.Enabled = False

    ' start a thread to do the add and program the controller function
    ' once done with the add then start a call back
    AddCallbackTH = New CallBackThread(Me, AddressOf FunctionAddTH, Sub() GroupBoxStep2Update())
    ' AddCallbackTH is assigned before Start so FunctionAddTH finds it when it calls UpdateUI.
    AddCallbackTH.Start()

  End Sub

  ''' <summary>
  ''' Runs an unsecure node add on the interface's API; once that call returns, UpdateUI on the
  ''' helper leads to the step 2 refresh.
  ''' </summary>
  Private Sub FunctionAddTH()
    ' start the add callback
    MyControllerFunction = New ControllerFunction
    MyControllerFunction.APITarget = ISetActive.API
    MyControllerFunction.Func = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure
    MyControllerFunction.ZWave_ControllerFunctions_Replicate_Send_or_Add_Node()

    AddCallbackTH.UpdateUI("")

  End Sub

  ''' <summary>
  ''' Callback given to CallBackThread: re-enables step 2 and rebuilds the list so a newly added
  ''' node appears.
  ''' </summary>
  Private Sub GroupBoxStep2Update()
    GroupBoxStep2AddDeviceToBeUpdated.Enabled = True
    RefreshDevices()
  End Sub

  Private Sub ButtonRemoveDevice_Click(sender As Object, e As EventArgs) Handles ButtonRemoveDevice.Click

    GroupBoxStep3SelectFile.Enabled = False
    GroupBoxStep4UpdateDevice.Enabled = False

    ' start a thread to do the remove and program the controller function
    Dim FuncThread As New Thread(AddressOf FunctionRemoveTH)
    FuncThread.Start()

  End Sub

  ''' <summary>
  ''' After the remove call, a full sync runs so LocalNodeList no longer holds the removed node when
  ''' RemoveDoneUpdateUI rebuilds the list. If anything throws, only the error is logged and the
  ''' list is not refreshed.
  ''' </summary>
  Private Sub FunctionRemoveTH()

    Try
      ' start the removed callback
      MyControllerFunction = New ControllerFunction
      MyControllerFunction.APITarget = ISetActive.API
      MyControllerFunction.ZWave_ControllerFunctions_RemoveNode()
      ' update the devices
      ISetActive.API.gZWave.Devices_00_Start(True, Nothing, ZW_ConstantsEnums.SyncType.Full)

      RemoveDoneUpdateUI()

    Catch ex As Exception
      LogInfo("Error removing node: " + ex.Message)
    End Try
  End Sub

  Public Sub RemoveDoneUpdateUI()
    If Me.InvokeRequired Then
      Dim d As New RemoveDoneDelegate(AddressOf RemoveDoneUpdateUI)
      Me.Invoke(d, New Object() {})
    Else
      GroupBoxStep2AddDeviceToBeUpdated.Enabled = True
      RefreshDevices()
    End If
  End Sub


  Private Sub UpdateGroupBox2()
    GroupBoxStep2AddDeviceToBeUpdated.Enabled = True
  End Sub

  ''' <summary>
  ''' Appends one line to the log. It can be called from any thread because it re-invokes itself on
  ''' the UI thread.
  ''' </summary>
  Public Sub UpdateLog(ByVal msg As String)
    If Me.InvokeRequired Then
      Dim d As New UpdateLogDelegate(AddressOf UpdateLog)
      Me.Invoke(d, New Object() {msg})
    Else
      TxtLog.AppendText(msg + vbCrLf)
    End If
  End Sub

  ''' <summary>
  ''' End stops the whole process, including worker threads still running; they are created as
  ''' foreground threads and would otherwise keep it alive.
  ''' </summary>
  Private Sub FrmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
    End
  End Sub

  ''' <summary>
  ''' Asks for confirmation, then locks steps 1 and 2 until EraseDone unlocks them after the erase
  ''' call returns.
  ''' </summary>
  Private Sub ButErase_Click(sender As Object, e As EventArgs) Handles ButErase.Click

    Dim result As MsgBoxResult = MsgBox("Warning, all data on the Z-Wave interface will be erased!", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "Erase Warning")
    If result = MsgBoxResult.Ok Then

      GroupBoxStep2AddDeviceToBeUpdated.Enabled = False
      GroupBoxStep1.Enabled = False

      Dim FuncThread As New Thread(AddressOf EraseFunc)
      FuncThread.Start()
    End If
  End Sub

  ''' <summary>
  ''' The erase runs without a Try block; EraseDone is reached only when the erase call returns
  ''' normally.
  ''' </summary>
  Private Sub EraseFunc()

    MyControllerFunction = New ControllerFunction
    MyControllerFunction.APITarget = ISetActive.API
    MyControllerFunction.ZWave_ControllerFunctions_Network_Erase()

    EraseDone()
  End Sub

  Private Sub EraseDone()

    If Me.InvokeRequired Then
      Dim d As New EraseDoneDelegate(AddressOf EraseDone)
      Me.Invoke(d, New Object() {})
    Else
      RefreshDevices()
      GroupBoxStep1.Enabled = True
      GroupBoxStep2AddDeviceToBeUpdated.Enabled = True
    End If
  End Sub

  ''' <summary>
  ''' Any check change resets steps 3 and 4 and both bars. The file list is then built from the
  ''' first checked row, and ItemsToProgram from every checked row. If a row differs in
  ''' manufacturer, product ID or product type from the first one, the whole queue is dropped.
  ''' </summary>
  Private Sub LstDevices_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles LstDevices.ItemChecked

    Try
      ' new device selected to be updated
      SelectedDir = ""
      LblFileSelected.Text = ""
      CmbFiles.Items.Clear()
      CmbFiles.SelectedText = ""
      CmbFiles.Text = ""
      GroupBoxStep4UpdateDevice.Enabled = False
      ProgressDevice.Value = 0
      ProgressAll.Value = 0

      ' Example: manufacturer ID 1, product ID 2 and product type 3 give the folder
      ' "updates/1_2_3" under the program directory. A missing folder throws inside the inner Try,
      ' leaving only the "Select File..." entry.
      If LstDevices.CheckedItems.Count > 0 Then

        ' only check the first item checked to populate the list,
        Dim Item As ListViewItem = LstDevices.CheckedItems.Item(0)

        Dim val As Integer = Convert.ToInt32(Item.SubItems(0).Text)

        For Each rootdev As clsZWaveRoot_3dot0 In ISetActive.API.LocalNodeList

          If rootdev.NodeID = val Then

            ' A node without PIC_DLoad stops here with a message, and step 3 stays disabled.
            If Not rootdev.CheckClass(Zensys.ZWave.CommandClasses.Types.PIC_DLoad) Then
              MsgBox("This device does not support firmware updates.")
              Exit For
            End If

            Dim devdir As String = rootdev.Manufacturer_ID.ToString + "_" + rootdev.Manufacturer_Prod_ID.ToString + "_" + rootdev.Manufacturer_Prod_Type.ToString
            SelectedDir = devdir

            GroupBoxStep3SelectFile.Enabled = True
            CmbFiles.Items.Clear()
            CmbFiles.Items.Add("Select File...")

            Try
              Dim files() As String
              files = Directory.GetFiles(gExePath & "/updates/" & devdir)

              If files IsNot Nothing Then
                If files.Count > 0 Then
                  For Each f As String In files
                    CmbFiles.Items.Add(Path.GetFileName(f))
                  Next
                End If
              End If

            Catch ex As Exception

            End Try

            Exit For
          End If

        Next

      End If

      ' A new list, so a batch or version refresh still running keeps the nodes it started with.
      ItemsToProgram = New ArrayList

      ' check to see that all items checked are the same mfg/model/id
      If LstDevices.CheckedItems.Count > 0 Then

        Dim itempc As fwitem = Nothing

        ' Each checked row is found in LocalNodeList by its node ID. The first one becomes the
        ' reference, and every later one must match its three IDs.
        For i = 0 To LstDevices.CheckedItems.Count - 1

          Dim Item As ListViewItem = LstDevices.CheckedItems.Item(i)
          Dim val As Integer = Convert.ToInt32(Item.SubItems(0).Text)

          For Each rootdev As clsZWaveRoot_3dot0 In ISetActive.API.LocalNodeList

            If rootdev.NodeID = val Then

              ' get Manufacturer_Prod_ID
              ' get Manufacturer_Prod_Type
              Dim newitem As New fwitem
              newitem.nodeid = rootdev.NodeID
              newitem.manid = rootdev.Manufacturer_ID
              newitem.prodid = rootdev.Manufacturer_Prod_ID
              newitem.prodtype = rootdev.Manufacturer_Prod_Type

              ' first item? then add it to the list and set it as the comparison item
              If itempc Is Nothing Then
                ItemsToProgram.Add(newitem)
                itempc = newitem
              Else
                ' does it match the previous item
                If newitem.manid = itempc.manid And newitem.prodid = itempc.prodid And newitem.prodtype = itempc.prodtype Then
                  ItemsToProgram.Add(newitem) ' yup, add it
                Else
                  ' the item selected is NOT the same as the previous items
                  MsgBox("All selected items must be of the same type.", MsgBoxStyle.Exclamation)
                  ItemsToProgram.Clear()
                  'unselect item
                  GroupBoxStep3SelectFile.Enabled = False
                  CmbFiles.Items.Clear()
                  ' Unchecking e.Item raises ItemChecked again; that nested call rebuilds
                  ' ItemsToProgram and the file list from the rows that are still checked.
                  e.Item.Checked = False
                  Exit Sub
                End If
              End If

              Exit For
            End If

          Next

        Next

      End If

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' The "Select File..." entry opens the file dialog for any file. Other entries are names from
  ''' the device folder, joined to gExePath and SelectedDir. Step 4 is enabled only once
  ''' SelectedFile is set.
  ''' </summary>
  Private Sub CmbFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbFiles.SelectedIndexChanged
    ' nothing selected after the list was cleared
    If CmbFiles.SelectedItem Is Nothing Then Exit Sub

    ' select a file
    If CmbFiles.SelectedItem.ToString.StartsWith("Select File") Then
      Dim result As DialogResult = DlgSelectHexFile.ShowDialog

      If result = Windows.Forms.DialogResult.OK Then

        Dim selFile As String = DlgSelectHexFile.FileName
        If File.Exists(selFile) Then
          GroupBoxStep4UpdateDevice.Enabled = True
          SelectedFile = selFile
          LblFileSelected.Text = SelectedFile
        End If

      End If
    Else

      GroupBoxStep4UpdateDevice.Enabled = True
      SelectedFile = gExePath & "\updates\" & SelectedDir & "\" & CmbFiles.SelectedItem
      LblFileSelected.Text = SelectedFile

    End If

  End Sub

  ''' <summary>
  ''' Sizes the progress bars and starts UpdateTH on a new thread; the UI thread returns at once,
  ''' and the Abort button only sets a flag the worker polls.
  ''' </summary>
  Private Sub ButStartUpdate_Click(sender As Object, e As EventArgs) Handles ButStartUpdate.Click
    'start update
    LblStatus.Text = ""

    ProgressDevice.Minimum = 0
    ProgressDevice.Value = 0

    ProgressAll.Minimum = 0
    ' Example: three queued nodes give a maximum of 4. UpdateTH moves the bar to 3, and the
    ' version refresh fills the last step.
    ProgressAll.Maximum = ItemsToProgram.Count + 1


    If ItemsToProgram Is Nothing Then
      MsgBox("No devices selected!")
      Exit Sub
    End If

    ' Cleared before the worker starts so the poll loops and UpdateUIProgress treat the run as
    ' live.
    AbortUpdate = False

    Dim FuncThread As New Thread(AddressOf UpdateTH)
    FuncThread.Start()

  End Sub

  Private Sub ButAbort_Click(sender As Object, e As EventArgs) Handles ButAbort.Click
    AbortUpdate = True
  End Sub

  ''' <summary>
  ''' Flashes each queued node in turn. StartUpdate sends the request, and a poll loop then waits
  ''' for an "image stored" status, a user abort, or 60 s without new bytes. A normal finish sets
  ''' AbortUpdate, which stops the status pollers, and starts the version refresh.
  ''' </summary>
  Private Sub UpdateTH()

    Dim watch As New System.Diagnostics.Stopwatch

    UpdatesComplete = 0

    For Each itm As fwitem In ItemsToProgram
      LogInfo("Starting firmware update for node " & itm.nodeid.ToString)

      ' Set before StartUpdate because the metadata request, the poller and the progress display
      ' all use it.
      SelectedNodeID = itm.nodeid

      ' get the currently updated bytes count
      Dim bytecnt As Integer = 0

      ' start watchdog timer
      watch.Restart()

      ' get the device root
      Dim rootdev As clsZWaveDevice = ISetActive.API.gZWave.Find_Root_Device_Using_ZWave_NodeID(itm.nodeid)

      Try

        ' For manufacturer ID 12 with an application version above 50, the update is refused with
        ' a message. The whole batch then ends here, without the version refresh that a normal
        ' finish starts.
        If rootdev.ZWRoot.Manufacturer_ID = 12 And rootdev.ZWRoot.Node_Version_Info._App > 50 Then
          MsgBox("This update is not for this device, you already have the latest version.")
          rootdev.Firmware_Abort = True
          Exit Sub
        End If

        rootdev.Firmware_Abort = False
        ' Cleared before starting so a completion status left from an earlier run cannot end this
        ' poll loop at once.
        rootdev.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Uninitialized

        ' start the update process
        StartUpdate(itm.nodeid)
        UpdateUIProgress()

        ' A fixed 10 s wait follows the request before polling begins.
        Thread.Sleep(10000)
        ' poll for progress over watchdog
        Do

          ' Either "image stored" status ends this node; the 20 s wait gives the device time to
          ' restart before the next node starts.
          If rootdev.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_device_restarting Or rootdev.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Image_stored_ok_restart_required Then
            ' done, wait for the device to do it's reset then go to next device
            LogInfo("Update for node " & itm.nodeid.ToString & " complete, please wait while data is saved...")
            Thread.Sleep(20000)
            Exit Do
          End If

          ' Watchdog: the stopwatch restarts each time the byte count changes. Example: if the
          ' count stays at 4096 for more than 60000 ms, this node is aborted and the batch moves
          ' on to the next node.
          If rootdev.Firmware_Byte_Count <> bytecnt Then
            bytecnt = rootdev.Firmware_Byte_Count
            watch.Reset()
            watch.Start()
          End If

          ' A user abort marks the device, clears the bars, shows "Aborted" and ends the batch
          ' without the version refresh.
          If AbortUpdate Then
            rootdev.Firmware_Abort = True
            UpdateUIProgress() 'Update the progress bar
            UpdateFirmwareUpdateUI()
            Exit Sub
          End If

          Thread.Sleep(1000)

          If watch.ElapsedMilliseconds > 60000 Then
            rootdev.Firmware_Abort = True
            LogInfo("Timeout, device has stopped requesting data, update for node " & itm.nodeid.ToString & " aborted.")
            Exit Do
          End If

        Loop

      Catch ex As Exception
        ' An exception is only logged; the node is still counted as done below and the batch
        ' continues.
        LogWarning("Error updating device: " & ex.Message)
      End Try

      ' An abort pressed during the 20 s wait, or after a timeout, still stops the batch before
      ' the next node.
      If AbortUpdate Then
        rootdev.Firmware_Abort = True
        Exit Sub
      End If

      UpdatesComplete += 1
      UpdateUIProgress() 'Update the progress bar
    Next

    ' Setting the flag ends every FirmwareStatusUpdateTH loop; ResetAbortButton then starts the
    ' version refresh.
    AbortUpdate = True
    ResetAbortButton()

  End Sub

  ''' <summary>
  ''' While AbortUpdate is set, both bars and the label are cleared; otherwise the label shows which
  ''' node is in progress and ProgressAll shows how many have finished.
  ''' </summary>
  Private Sub UpdateUIProgress()
    If Me.InvokeRequired Then
      Dim d As New ProgressUpdateDelegate(AddressOf UpdateUIProgress)
      Me.Invoke(d, New Object() {})
    Else
      Try
        If AbortUpdate Then
          ProgressDevice.Value = 0
          ProgressAll.Value = 0
          LblProgress.Text = ""

          Exit Sub
        End If

        ' With UpdatesComplete at 0 and two queued nodes this reads "Updating 1 of 2".
        LblProgress.Text = "Updating " & UpdatesComplete + 1.ToString & " of " & ItemsToProgram.Count.ToString
        ProgressAll.Value = UpdatesComplete

      Catch ex As Exception

      End Try

    End If
  End Sub

  ''' <summary>
  ''' On the UI thread, logs the refresh, sets the status text and starts UpdateVersions.
  ''' </summary>
  Private Sub ResetAbortButton()

    If Me.InvokeRequired Then
      Dim d As New ResetAbortButtonDelegate(AddressOf ResetAbortButton)
      Me.Invoke(d, New Object() {})
    Else

      Try
        LogInfo("Refreshing manufacturer information for existing devices...")

      Catch ex As Exception
      End Try

      LblProgress.Text = ""
      LblStatus.Text = "Updating Version Info..."

      UpdateVersions()

    End If
  End Sub


  ''' <summary>
  ''' Reads the node's firmware metadata, loads the image file into rootdev.FIRMWARE_UPDATE, and
  ''' computes its CRC16. If the image is longer than 200 bytes and the CRC is nonzero, it sends the
  ''' update request and starts the status poller. Any problem ends it early with a log entry and
  ''' nothing sent.
  ''' </summary>
  Private Sub StartUpdate(nodeid As Integer)

    ' start an image update

    Try

      ' get the device
      Dim rootdev As clsZWaveDevice = ISetActive.API.gZWave.Find_Root_Device_Using_ZWave_NodeID(nodeid)
      Dim fwcrc As Short

      ' only want the first 12 bytes of the frame
      ' Returns ACK (5)
      '         Size (16-Byte, Xmit Terminal Res 8*n Bits Xmt Bit Str)
      '         Command Class (12-Byte)
      '         Command (8-Byte,Firmware MD Get)
      '         1 Node ID
      '         Manufacturer ID1 
      '         Manufacturer ID2 
      '         Firmware ID1 
      '         Firmware ID2 
      '         Checksum (LSB)
      '         Checksum (MSB)

      '  Expected Response
      '         Size (16-Byte, Xmit Terminal Res 8*n Bits Xmt Bit Str)
      '         Command Class (12-Byte)
      '         Command (9-Byte,Firmware MD Report)
      '         Manufacturer ID1 
      '         Manufacturer ID2 
      '         Firmware ID1 
      '         Firmware ID2 
      '         Checksum1 
      '         Checksum2 (CRC of upgradeable portion of image)
      Dim MFGbytes() As Byte = Nothing

      Dim rawrep As Byte() = Nothing

      ' Asks the node for its firmware metadata report. More than 7 bytes means manufacturer data
      ' is present, and the 6 bytes from offset 2 are copied out.
      rawrep = ISetActive.API.App.FIRMWARE_UPDATE_MD_FIRMWARE_GET(SelectedNodeID)

      If rawrep IsNot Nothing Then
        ' any more then 7 bytes? then has mfg data
        If rawrep.Length > 7 Then

          ReDim MFGbytes(5)
          Array.Copy(rawrep, 2, MFGbytes, 0, 6)

        End If
      End If

      If MFGbytes IsNot Nothing Then
        If MFGbytes.Length > 5 Then

          ' Each pair is read high byte first: bytes 0x01 and 0x02 give 0x0102. Manufacturer and
          ' firmware ID are stored on the device object for the request below.
          Dim mfgid As UInt16 = MFGbytes(0)
          mfgid = mfgid << 8
          mfgid = mfgid Or MFGbytes(1)
          rootdev.Firmware_MFG = mfgid

          Dim fwid As UInt16 = MFGbytes(2)
          fwid = fwid << 8
          fwid = fwid Or MFGbytes(3)
          rootdev.Firmware_ID = fwid

          Dim oldcrc As UInt16 = MFGbytes(4)
          oldcrc = oldcrc << 8
          oldcrc = oldcrc Or MFGbytes(5)

        End If
      End If

      ' get the file[s] and merge into a byte array
      Dim ready2send As Boolean = False
      Dim HEX As String = ""

      ' get the firmware hex file to send
      If File.Exists(SelectedFile) Then
        Try

          ' The file type comes from the extension. A .hec file is text, decrypted with a key
          ' built from s1 to s9 and then parsed as Intel hex. A .gbl file is sent byte for byte.
          ' Anything else is read as an Intel hex file.
          If SelectedFile.ToLower.EndsWith(".hec") Then

            HEX = File.ReadAllText(SelectedFile)
            ' decrypt it here
            HEX = DecryptData(HEX, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")

            Dim D As SortedList(Of Short, List(Of Byte))
            D = Zensys.Utils.Util.ReadIntelHexData(HEX, 255)
            rootdev.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(D, 255)

          ElseIf SelectedFile.ToLower.EndsWith(".gbl") Then
            rootdev.FIRMWARE_UPDATE = File.ReadAllBytes(FixPath(SelectedFile.Trim))

          Else ' assume hex

            Dim D As SortedList(Of Short, List(Of Byte))
            D = Zensys.Utils.Util.ReadIntelHexFile(FixPath(SelectedFile.Trim), 255)
            rootdev.FIRMWARE_UPDATE = Zensys.Utils.Util.GetBytes(D, 255)

          End If

          ' Use checksum protocols for ZW0201 and ZW0301 (All other chips use CRC and Data length set to 0)
          'should work although for ZW0301 might need to subtract 2*256 from the CRC. Untested though.
          fwcrc = Zensys.Utils.Util.CalcCrc16(New List(Of Byte)(rootdev.FIRMWARE_UPDATE))

        Catch ex As Exception
          ' A read, decrypt or parse failure ends StartUpdate here, and nothing is requested from
          ' the device.
          LogInfo("Error reading firmware file: " & ex.Message)
          Exit Sub
        End Try

        If rootdev.FIRMWARE_UPDATE IsNot Nothing Then
          ' An image of 200 bytes or fewer is not sent; ready2send stays False and the check below
          ' logs the CRC error.
          If rootdev.FIRMWARE_UPDATE.Length > 200 Then
            rootdev.Firmware_CRC = fwcrc
            ready2send = True
          End If
        End If

      Else
        LogInfo("The file was not found and the update cannot proceed.")
        rootdev.Firmware_CRC = 0
        Exit Sub
      End If

      ' Reset before the request so no status from an earlier node carries over.
      rootdev.Firmware_Status = FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Uninitialized

      ' start the process 
      If ready2send AndAlso rootdev.Firmware_CRC <> 0 Then

        ' start the process
        Dim MFGbytes2() As Byte
        Dim MFGIDBytes(1) As Byte
        Dim FWIDByte(1) As Byte
        Dim FWOldCheckSum(1) As Byte

        Try

          ' When the device reported firmware manufacturer 30, the value 30 is sent; otherwise the
          ' node's own manufacturer ID is sent.
          If rootdev.Firmware_MFG = 30 Then
            MFGbytes2 = BitConverter.GetBytes(30)
          Else
            MFGbytes2 = BitConverter.GetBytes(rootdev.ZWRoot.Manufacturer_ID)
          End If

          If MFGbytes2 IsNot Nothing Then

            If MFGbytes2.Length > 1 Then

              ' On little-endian machines BitConverter puts the low byte first, so swapping
              ' indexes 0 and 1 puts the high byte first: 0x0102 becomes {0x01, 0x02}. Firmware ID
              ' and CRC are written low byte first, so CRC 0xABCD becomes {0xCD, 0xAB}.
              MFGIDBytes(0) = MFGbytes2(1)
              MFGIDBytes(1) = MFGbytes2(0)

              FWIDByte(0) = Convert.ToByte(rootdev.Firmware_ID And &HFF)
              FWIDByte(1) = Convert.ToByte((rootdev.Firmware_ID And &HFF00) >> 8)

              If rootdev.Firmware_CRC <> 0 Then
                'Sets the old checksum or CRC
                'This is the value used to verify the update.

                ' Set LSB
                FWOldCheckSum(0) = Convert.ToByte(rootdev.Firmware_CRC And &HFF)
                'Set MSB
                FWOldCheckSum(1) = Convert.ToByte((rootdev.Firmware_CRC And &HFF00) >> 8)

                ' we are good to update !!
                rootdev.Firmware_Status = FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication

                ' A status other than Valid_combination is only logged as text. The byte count is
                ' still zeroed and the poller still starts.
                Dim ReqStatus As FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS = rootdev.API.App.FIRMWARE_UPDATE_MD_FIRMWARE_UPDATE_REQUEST_GET(rootdev.Node_ID, MFGIDBytes, FWIDByte, FWOldCheckSum)
                If ReqStatus <> FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Valid_combination Then LogInfo("Update request for node " & nodeid.ToString & ": " & ZWave_Utils.Firmware_Update_Status_Text(ReqStatus))

                rootdev.Firmware_Byte_Count = 0

                Dim Th As New Thread(AddressOf FirmwareStatusUpdateTH)
                Th.Start()

              End If
            End If
          End If

        Catch ex As Exception

        End Try
      Else
        ' Reached when the image was 200 bytes or fewer, or when its CRC came out as 0.
        LogInfo("Error with firmware file CRC, CRC is 0")
      End If

    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' Polls the current node once a second and copies its completion status text into StatCompletion
  ''' for display. An "unable to receive" status sets AbortUpdate, which ends this loop and makes
  ''' UpdateTH stop the batch. Each successful StartUpdate starts another of these loops, and all of
  ''' them stop only when AbortUpdate turns true.
  ''' </summary>
  Private Sub FirmwareStatusUpdateTH()

    Do

      Try
        Dim rootdev As clsZWaveDevice = ISetActive.API.gZWave.Find_Root_Device_Using_ZWave_NodeID(SelectedNodeID)

        Dim ErrMsg As String = ZWave_Utils.Firmware_Update_Status_Text(rootdev.Firmware_Status)
        StatCompletion = ZWave_Utils.Firmware_Update_Completion_Status_Text(rootdev.Firmware_Completion_Status)

        If rootdev.Firmware_Completion_Status = FIRMWARE_UPDATE_MD_STATUS_REPORT_STATUS.Unable_to_recieve Then
          AbortUpdate = True
        End If

        UpdateFirmwareUpdateUI()

        If AbortUpdate Then
          Exit Do
        End If

      Catch ex As Exception

      End Try

      Thread.Sleep(1000)

    Loop

  End Sub

  ''' <summary>
  ''' Shows the current node's state: "Aborted" when its abort flag is set, otherwise a pending
  ''' completion text once, and otherwise "Sending..." with the byte count as the bar value.
  ''' </summary>
  Private Sub UpdateFirmwareUpdateUI()

    If Me.InvokeRequired Then
      Dim d As New FirmwareUpdateUIDelegate(AddressOf UpdateFirmwareUpdateUI)
      Me.Invoke(d, New Object() {})
    Else
      Try
        Dim rootdev As clsZWaveDevice = ISetActive.API.gZWave.Find_Root_Device_Using_ZWave_NodeID(SelectedNodeID)
        ' The device bar is scaled to the image length, so Firmware_Byte_Count can be used as its
        ' value directly.
        ProgressDevice.Maximum = rootdev.FIRMWARE_UPDATE.Count

        If rootdev.Firmware_Abort Then
          LblStatus.Text = "Aborted"
        Else

          If rootdev.Firmware_Status = FIRMWARE_UPDATE_MD_REQUEST_REPORT_STATUS.Requires_authentication Then
            LblStatus.Text = "Device reports that authentication is required, press button on unit then start again."
          End If

          If StatCompletion <> "" Then
            LblStatus.Text = StatCompletion
            StatCompletion = ""
          Else
            If rootdev.Firmware_Byte_Count > 0 Then
              LblStatus.Text = "Sending..."
              ProgressDevice.Value = rootdev.Firmware_Byte_Count
            End If
          End If

        End If

      Catch ex As Exception

      End Try
    End If

  End Sub

  ''' <summary>
  ''' After confirmation, clears the node list and locks every step, then starts the receive on a
  ''' thread; AddSecDone unlocks steps 1 and 2 and rebuilds the list afterwards.
  ''' </summary>
  Private Sub ButAddToNetwork_Click(sender As Object, e As EventArgs) Handles ButAddToNetwork.Click

    Dim result As MsgBoxResult = MsgBox("Note, this process will add this interface as a secondary to your existing Z-Wave system (start receive data). Start the 'Add Secondary' process on your existing controller, then click OK.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Erase Warning")
    If result = MsgBoxResult.Ok Then

      ' clear things that could be in use
      GroupBoxStep2AddDeviceToBeUpdated.Enabled = False
      GroupBoxStep1.Enabled = False
      CmbFiles.Items.Clear()
      GroupBoxStep3SelectFile.Enabled = False
      GroupBoxStep4UpdateDevice.Enabled = False
      LstDevices.Items.Clear()
      LogInfo("Starting Add/Remove process, please wait...")

      Dim FuncThread As New Thread(AddressOf AddSecFuncTH)
      FuncThread.Start()
    End If

  End Sub

  Private Sub AddSecFuncTH()

    MyControllerFunction = New ControllerFunction
    MyControllerFunction.APITarget = ISetActive.API
    MyControllerFunction.ZWave_ControllerFunctions_Replicate_Receive()

    ' ISetActive is read again from the settings collection before the list is rebuilt from its
    ' API.
    ISetActive = HSPI.gInterfaceSettings.GetByIndex(0)

    AddSecDone()
  End Sub

  Private Sub AddSecDone()

    If Me.InvokeRequired Then
      Dim d As New AddSecDoneDelegate(AddressOf AddSecDone)
      Me.Invoke(d, New Object() {})
    Else
      ' get all devices attached to the library
      RefreshDevices()
      GroupBoxStep1.Enabled = True
      GroupBoxStep2AddDeviceToBeUpdated.Enabled = True
      LogInfo("Done with Add/Remove process")

    End If
  End Sub

  ''' <summary>
  ''' Shows the warning dialog once per machine, tracked by the displayed_warning INI setting.
  ''' </summary>
  Private Sub TmrWarn_Tick(sender As Object, e As EventArgs) Handles TmrWarn.Tick

    TmrWarn.Enabled = False ' no more timer ticks
    Dim Displayed As Boolean

    Try
      ' A missing or unreadable setting leaves Displayed False, so the warning is shown.
      Displayed = Convert.ToBoolean(hs.GetINISetting("Settings", "displayed_warning", "False", "Z-Wave.ini"))
    Catch ex As Exception
    End Try

    If Not Displayed Then
      Dim DW As New DlgWarning
      Dim DLG As DialogResult = DW.ShowDialog()

      ' Cancel ends the program. OK stores the flag so the dialog is not shown again, then opens
      ' the help page.
      If DLG = DialogResult.Cancel Then
        ' no
        End
      Else
        hs.SaveINISetting("Settings", "displayed_warning", "True", "Z-Wave.ini")
        LaunchHelp()
      End If
    End If
  End Sub

  Private Sub LstDevices_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles LstDevices.ColumnClick
    ' Set the ListViewItemSorter property to a new ListViewItemComparer
    ' object. Setting this property immediately sorts the 
    ' ListView using the ListViewItemComparer object.
    LstDevices.ListViewItemSorter = New ListViewItemComparer(e.Column)
    LstDevices.Sort()
  End Sub

  Private Sub LaunchHelp()
    ' Opening a browser can fail (e.g. under Mono); the program goes on without the help page.
    Try
      Process.Start("https://docs.homeseer.com/display/HSPRODKB/Z-Flash")
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Checks the registration status. An unregistered or trial status opens the license dialog, and
  ''' cancelling it ends the program.
  ''' </summary>
  Private Sub TmrStart_Tick(sender As Object, e As EventArgs) Handles TmrStart.Tick
    TmrStart.Enabled = False

    Dim rs As hsutil.REGISTRATION_MODES = clsRegister.GetRegistrationStatus("ZFlash")

    If rs = hsutil.REGISTRATION_MODES.REG_UNREG Or rs = hsutil.REGISTRATION_MODES.REG_TRIAL Then
      Dim dlg As New FrmLicense
      Dim dlgres As DialogResult = dlg.ShowDialog()
      If dlgres = DialogResult.Cancel Then
        End
      End If
    End If

    ' Checked again after the dialog, so closing it with OK while still unregistered or on trial
    ' also ends the program.
    rs = clsRegister.GetRegistrationStatus("ZFlash")

    If rs = hsutil.REGISTRATION_MODES.REG_UNREG Or rs = hsutil.REGISTRATION_MODES.REG_TRIAL Then
      MsgBox("This application does not have a valid license.", MsgBoxStyle.Critical)
      End
    End If

  End Sub

  Private Sub PicHelp_Click(sender As Object, e As EventArgs) Handles PicHelp.Click
    LaunchHelp()
  End Sub

  ''' <summary>
  ''' Sorts list rows by the text of one column; column 0 is used when no column is given.
  ''' </summary>
  Public Class ListViewItemComparer
    Implements IComparer

    Private col As Integer

    Public Sub New()
      col = 0
    End Sub

    Public Sub New(ByVal column As Integer)
      col = column
    End Sub

    ''' <summary>
    ''' Culture-aware text comparison, so numbers compare as text: node "10" sorts before "9". Each
    ''' header click sorts ascending again.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

      Return [String].Compare( _
      CType(x, ListViewItem).SubItems(col).Text, _
      CType(y, ListViewItem).SubItems(col).Text)

    End Function 'Compare

  End Class

End Class
