' Implements the Z-Wave plug-in's side of the host plug-in interface: a JSON dispatcher for
' web-page requests, reflection-based generic calls, fixed identity answers, and startup.
' ZwaveFunction finds the selected interface in gInterfaceSettings by a trimmed, upper-cased key.
' It then serializes network or interface data, reports on ControllerPage.MyControllerFunc, or
' starts a new controller operation, with MyManageModeInProgress keeping a second operation from
' starting. InitIO reads INI settings, restores interface settings and builds and registers the
' web pages, returning "" on success or an error text with bShutDown set. InitIO_InitInterfaces
' retries interface initialization every four seconds and sets gProgStartDone only once every
' interface succeeds.
Imports HomeSeerAPI
Imports System.Text
Imports Scheduler
Imports System.Web.Script.Serialization
Imports HS = Scheduler


Partial Public Class HSPI
    Implements IPlugInAPI

    ''' <summary>
    ''' Dispatches on zwfunction. The nodeinfo and interfaces branches, and result when its
    ''' interface is found, return their own JSON. Every other path falls through to the final
    ''' wrapper {"Response":"..."} around sResult. An unrecognised name or "status" therefore yields
    ''' {"Response":""}.
    ''' </summary>
    Public Function ZwaveFunction(ByVal zwfunction As String, ByVal selected_interface_unique As String) As String

        Dim sResult As String = ""
        Dim ISet As Interface_INI_Data = Nothing
        Select Case zwfunction
            Case "nodeinfo"
                '/jsonstatus?zwfunction=nodeinfo&selected_interface_unique=" + selected_interface_unique,

                Try
                    ' The key is trimmed and upper-cased, so " abc " and "ABC" select the same
                    ' entry. Any exception from the lookup, such as calling Trim on a Nothing
                    ' argument, leaves ISet as Nothing.
                    ISet = gInterfaceSettings(selected_interface_unique.Trim.ToUpper)
                Catch ex As Exception
                    ISet = Nothing
                End Try

                ' With no interface found, nodeinfo falls out of the Select and returns the empty
                ' Response wrapper instead of network details.
                If ISet IsNot Nothing Then
                    Dim Details As ZWhoWebPage.NetworkDetails
                    ' The raw details object is serialized as a whole, so the caller gets its full
                    ' JSON structure rather than a Response string.
                    Details = ZWhoPage.GetPagePlugin_NetDetails_Raw(ISet.API.MyNetwork)
                    Dim js As JavaScriptSerializer = New JavaScriptSerializer()
                    sResult = js.Serialize(Details)
                    Return sResult
                End If
            Case "result"
                '/jsonstatus?zwfunction=result&selected_interface_unique=" + selected_interface_unique,
                If ControllerPage IsNot Nothing AndAlso ControllerPage.MyControllerFunc IsNot Nothing Then
                    ' When ControllerPage or its function object is missing, this branch is
                    ' skipped and the reply is {"Response":""}.
                    Try
                        ISet = gInterfaceSettings(selected_interface_unique.Trim.ToUpper)
                    Catch ex As Exception
                        ISet = Nothing
                    End Try

                    If ISet IsNot Nothing Then
                        ' rootref is reset to 0 when a controller command starts. It therefore
                        ' reads 0 until something during the current operation sets it.
                        Return "{ ""Response"":""" & ControllerPage.MyControllerFunc.Result.ToString() & """,""rootref"":""" + ISet.API.gZWave.LastCreatedRootDeviceRef.ToString() + """ }"
                    Else
                        sResult = "Error, z-wave interface not found"
                    End If


                End If

            Case "isrunning"
                '/jsonstatus?zwfunction=isrunning&selected_interface_unique=" + selected_interface_unique,
                If RemoveFailedNodeObjectFromJSON IsNot Nothing AndAlso RemoveFailedNodeObjectFromJSON.Running Then
                    sResult = "True"
                Else
                    If ControllerPage IsNot Nothing AndAlso ControllerPage.MyControllerFunc IsNot Nothing Then
                        sResult = ControllerPage.MyControllerFunc.Running.ToString()
                    Else
                        sResult = "False"
                    End If
                End If
            Case "clearstatus"
                '/jsonstatus?zwfunction=clearstatus&selected_interface_unique=" + selected_interface_unique
                If ControllerPage IsNot Nothing AndAlso ControllerPage.MyControllerFunc IsNot Nothing Then
                    ' The status text is cleared only when a controller function object exists.
                    ' Either way the reply is an empty Response.
                    ZwaveFunctionStatus = ""
                End If
            ' Does nothing and returns {"Response":""}.
            Case "status"
                ''/jsonstatus?zwfunction=status&selected_interface_unique=" + selected_interface_unique,


            Case "interfaces"
                '/jsoninterfaces?zwfunction=interfaces
                '/jsoninterfaces?zwfunction=status&selected_interface_unique=" + selected_interface_unique,

                Dim retAR As New ArrayList
                ' Enabled interfaces are added in the list's index order and disabled ones are
                ' left out. With none enabled, List serializes as an empty array while Name and
                ' Version are still sent.
                For vv = 0 To gInterfaceSettings.Count - 1
                    ISet = gInterfaceSettings.GetByIndex(vv)
                    If ISet.Disabled = False Then
                        retAR.Add(ISet)
                    Else
                        'just skip this one
                    End If
                Next

                ' The wrapper yields JSON shaped as
                ' {"Name":"Interfaces","Version":"1.0","List":[...]}, with each interface
                ' serialized from its public members.
                Dim retObj2 As New top
                retObj2.Name = "Interfaces"
                retObj2.Version = "1.0"
                retObj2.List = retAR

                Dim js As JavaScriptSerializer = New JavaScriptSerializer()
                sResult = js.Serialize(retObj2)
                Return sResult

            Case "abort"
                ' A running replace-failed-node job is aborted through its own method. Otherwise
                ' the controller function's Abort flag is set and the in-progress flag cleared, so
                ' a new command is accepted even before the old one notices the flag.
                If RemoveFailedNodeObjectFromJSON IsNot Nothing AndAlso RemoveFailedNodeObjectFromJSON.Running Then
                    RemoveFailedNodeObjectFromJSON.ReplaceFailedNodeAbort()
                Else
                    If ControllerPage.MyControllerFunc IsNot Nothing Then
                        ControllerPage.MyControllerFunc.Abort = True
                        ControllerPage.MyManageModeInProgress = False
                    End If
                End If
            ' All seven controller commands share one path: precheck, busy guard, interface
            ' lookup, mode selection, then a fresh ControllerFunction is started.
            Case "add", "remove", "addunsecure", "nodetest", "optimize", "optimizefull", "restartinterface"
                'controller commands
                Dim doit As Boolean = True
                ' A non-empty check text becomes the response and any stored ErrorString is
                ' cleared, so that error is reported once. doit is tested below together with the
                ' busy flag.
                Dim checkresult As String = ControllerPage.ControllerActionCheck(doit)
                If checkresult <> "" Then
                    sResult = checkresult
                    If ControllerPage.MyControllerFunc IsNot Nothing Then ControllerPage.MyControllerFunc.ErrorString = ""
                Else
                    ' A finished controller function may leave MyManageModeInProgress True.
                    ' Clearing it here stops a completed run from blocking the next command.
                    If ControllerPage IsNot Nothing AndAlso ControllerPage.MyControllerFunc IsNot Nothing Then
                        If ControllerPage.MyControllerFunc.Running = False Then
                            ControllerPage.MyManageModeInProgress = False
                        End If
                    End If

                    ' Only one operation runs at a time. If the flag is still set, the request is
                    ' ignored and the reply is an empty Response.
                    If doit And Not ControllerPage.MyManageModeInProgress Then

                        Try
                            ISet = gInterfaceSettings(selected_interface_unique.Trim.ToUpper)
                        Catch ex As Exception
                            ISet = Nothing
                        End Try

                        If ISet Is Nothing Then
                            sResult = "Unable to find selected Z-Wave Interface, cannot continue."
                        Else
                            ' The flag is raised before the new function is built, so a request
                            ' arriving meanwhile already sees an operation in progress.
                            ControllerPage.MyManageModeInProgress = True

                            ' The Case list limits zwfunction to these seven names, so exactly one
                            ' of these tests assigns MyManageMode.
                            If zwfunction = "add" Then
                                ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node
                            End If
                            If zwfunction = "remove" Then
                                ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Remove_Node
                            End If
                            If zwfunction = "addunsecure" Then
                                ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.bb_Add_Node_Unsecure
                            End If
                            If zwfunction = "nodetest" Then
                                ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Test_Connectivity
                            End If
                            If zwfunction = "optimize" Then
                                ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network
                            End If
                            If zwfunction = "optimizefull" Then
                                ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.cc_Optimize_Network_Full
                            End If
                            If zwfunction = "restartinterface" Then
                                ControllerPage.MyManageMode = ZW_ControllerConst.enumMM.gg_Interface_Restart_Single
                            End If

                            ' Each command replaces the previous ControllerFunction, so result and
                            ' isrunning report only the latest one. Target, rootref reset and Func
                            ' are all set before Start runs.
                            ControllerPage.MyControllerFunc = New ControllerFunction
                            ControllerPage.MyControllerFunc.APITarget = ISet.API
                            ISet.API.gZWave.LastCreatedRootDeviceRef = 0
                            ControllerPage.MyControllerFunc.Func = ControllerPage.MyManageMode
                            ControllerPage.MyControllerFunc.Start()

                        End If

                    End If
                End If

        End Select

        ' Default reply for every branch that does not return earlier. sResult is embedded as is.
        Return "{ ""Response"":""" & sResult & """ }"

    End Function

    ''' <summary>
    ''' Generic plug-in method to invoke named method with parameters
    ''' </summary>
    ''' <param name="proc">Name of method to call</param>
    ''' <param name="parms">Input parameters</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginFunction
        ' Resolves proc to a public method of this class by exact name and invokes it with parms.
        ' A missing name is logged and Nothing is returned. An overloaded name makes GetMethod
        ' throw AmbiguousMatchException. A wrong argument count also throws. Exceptions thrown
        ' inside the called method arrive wrapped in a TargetInvocationException, so the logged
        ' message is the wrapper's.
        Try

            Dim ThisType As Type = Me.GetType()
            Dim method As System.Reflection.MethodInfo = ThisType.GetMethod(proc)

            If method Is Nothing Then
                Call Util.LogError("Method " & proc & " does not exist in this plugin.")
                Return Nothing
            End If

            Return method.Invoke(Me, parms)

        Catch ex As Exception
            Call Util.LogError("Error in PluginProc: " & ex.Message)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' parms is passed as the property's index arguments. A non-indexed property needs Nothing or
    ''' an empty array, and any mismatch is logged with Nothing returned.
    ''' </summary>
    Public Function PluginPropertyGet(ByVal proc As String, ByVal parms() As Object) As Object Implements HomeSeerAPI.IPlugInAPI.PluginPropertyGet
        Try

            Dim ThisType As Type = Me.GetType()
            Dim prop As System.Reflection.PropertyInfo = ThisType.GetProperty(proc)

            If prop Is Nothing Then
                Call Util.LogError("Property " & proc & " does not exist in this plugin.")
                Return Nothing
            End If

            Return prop.GetValue(Me, parms)

        Catch ex As Exception
            Call Util.LogError("Error in PluginPropertyGet: " & ex.Message)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Sets a non-indexed public property by name. A value not assignable to the property's type
    ''' raises an exception that is logged, leaving the property unchanged.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal proc As String, ByVal value As Object) Implements HomeSeerAPI.IPlugInAPI.PluginPropertySet
        Try

            Dim ThisType As Type = Me.GetType()
            Dim prop As System.Reflection.PropertyInfo = ThisType.GetProperty(proc)

            If prop Is Nothing Then
                Call Util.LogError("Property " & proc & " does not exist in this plugin.")
                Exit Sub
            End If

            prop.SetValue(Me, value, Nothing)

        Catch ex As Exception
            Call Util.LogError("Error in PluginPropertySet: " & ex.Message)
        End Try

    End Sub

    ' Must be present for all plug-ins to implement the properties and methods of the 
    ' IPlugInAPI interface.  Failure to implement anything will result in a syntax error.

    Public Function SupportsMultipleInstances() As Boolean Implements IPlugInAPI.SupportsMultipleInstances
        ' The plug-in runs as a single instance, and the next two members match that with no
        ' separate-instance support and an empty instance name.
        Return False
    End Function

    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function

    Public Function InstanceFriendlyName() As String Implements IPlugInAPI.InstanceFriendlyName
        Return ""
    End Function

    Public Overloads ReadOnly Property Name As String Implements HomeSeerAPI.IPlugInAPI.Name
        Get
            Return "Z-Wave"
        End Get
    End Property

    Public Overloads Function Capabilities() As Integer Implements HomeSeerAPI.IPlugInAPI.Capabilities
        ' Declares the plug-in as an I/O plug-in to the host.
        Return HomeSeerAPI.Enums.eCapabilities.CA_IO
    End Function

    Public Overloads Function AccessLevel() As Integer Implements HomeSeerAPI.IPlugInAPI.AccessLevel
        Return 1
    End Function

    Public Overloads ReadOnly Property HSCOMPort As Boolean Implements HomeSeerAPI.IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each setting is read from the Settings section of INI_FILE, with the shown default when
    ''' absent. Convert.ToBoolean accepts only "True" or "False" in any case, and Convert.ToInt32
    ''' rejects non-numbers. Either failure escapes to InitIO, which shuts down startup.
    ''' </summary>
    Private Sub GetSettings()

        'note, only a few of these are set via INI, most are set via the config page

        bUseLocation2 = Convert.ToBoolean(hs.GetINISetting("Settings", "bUseLocation2", "True", INI_FILE).Trim)
        bLocationFirst = Convert.ToBoolean(hs.GetINISetting("Settings", "bLocationFirst", "False", INI_FILE).Trim)
        gGlobalTempScaleF = Convert.ToBoolean(hs.GetINISetting("Settings", "gGlobalTempScaleF", "True", INI_FILE).Trim)
        gSendTimeout = Convert.ToInt32(hs.GetINISetting("Settings", "gSendTimeout", CStr(DEFAULT_SEND_TIMEOUT), INI_FILE).Trim)
        gEnablePolling = Convert.ToBoolean(hs.GetINISetting("Settings", "gEnablePolling", "True", INI_FILE).Trim)
        gDeviceDebug = Convert.ToBoolean(hs.GetINISetting("Settings", "gDeviceDebug", "False", INI_FILE).Trim)

    End Sub


#Region "STARTUP"

    ''' <summary>
    ''' Runs the startup steps in order and returns "" on success. Each essential step that fails
    ''' returns its own message with bShutDown True, while the resource, crypto and table steps
    ''' swallow their errors. Interface initialization is not done here.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO

        Try

            gProgStartTime = Date.Now

            If gDebugLog Then
                LogDebug("InitIO called, version is " & PluginVersion())
            End If

            ' Only OS type 0 proceeds. Any other value returns an error without setting bShutDown.
            If hs.GetOSType <> 0 Then
                '0=Win32NT(windows), 5=Linux, 6=MacOSX
                hs.WriteLog("Z-Wave", "This plug-in is formatted for Windows and will not run on this OS, exiting")
                Return "Error, wrong OS type"
            End If


            Try
                ' Bad INI values stop startup before any interface settings are restored.
                GetSettings()
            Catch ex As Exception
                bShutDown = True
                Return "General error setting up simple stuff InitIO: " & ex.Message
            End Try

            Dim ISet As Interface_INI_Data = Nothing
            Dim Iapi As clsZWNetwork_V3dot0 = Nothing
            Dim zWApi As ZWaveAPI = Nothing

            Try
                'set up settings
                RestoreInterfaceSettings()

            Catch ex As Exception
                bShutDown = True
                Return "General error restoring interface settings and options in InitIO: " & ex.Message
            End Try


            ' Only log output; startup continues regardless.
            If gDebugLog Then
                LogWarning("=============================================================================================================================================")
                LogWarning("Debug Logging is ENABLED - Monitor your file system as debug logs in the HomeSeer '\Debug Logs' directory can consume a lot of storage space!")
                LogWarning("=============================================================================================================================================")
            End If



            Try
                ' Resource texts follow the current UI culture. A failure to create them is logged
                ' and startup continues.
                Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentUICulture

                Try
                    RM = New HSResCode(ci)
                Catch ex As Exception
                    LogError("Error starting Resource Manager - messages may not display properly: " & ex.Message)
                End Try

            Catch ex As Exception

            End Try

            Try
                ' Failures in either statement are swallowed, so startup continues even if they do
                ' not complete.
                CRYPTO_PW = DecodeHex2(CRYPTO_PW, en_US)
                HE2 = New HSCompWebTable
            Catch ex As Exception

            End Try

            Try

                ' Each page object is created and then registered under the same name in the
                ' Z-Wave group. A failure returns an error, and pages registered before it remain
                ' registered.
                ConfigPage = New ConfigWebPage("ZWaveConfig")
                hs.RegisterPage("ZWaveConfig", "Z-Wave", "")

                ControllerPage = New ControllersWebPage("ZWaveControllers")
                hs.RegisterPage("ZWaveControllers", "Z-Wave", "")

                ZWhoPage = New ZWhoWebPage("ZWaveWho")
                hs.RegisterPage("ZWaveWho", "Z-Wave", "")

                ScenesPage = New ScenesWebPage("ZWaveScenes")
                hs.RegisterPage("ZWaveScenes", "Z-Wave", "")

            Catch ex As Exception
                bShutDown = True
                Return "Error registering web pages with the HomeSeer server."
            End Try

            Try
                ' These two pages are created but not registered here. A failure still aborts
                ' startup.
                AssPage = New WebCode_Associations("ZWaveAssoc")
                SettingsPage = New WebCode_Settings("ZWaveNodeSettings")
            Catch ex As Exception
                bShutDown = True
                Return "Error creating web utility pages with the HomeSeer server."
            End Try

            ' bShutDown is cleared only once every earlier step has passed.
            bShutDown = False


            Return ""

        Catch ex As Exception
            bShutDown = True
            Return "General error in InitIO: " & ex.Message
        End Try
    End Function

    Private Sub InitIO_LoadSimpleAVCommands()

        Dim bAVResult As Boolean = False
        Try
            ' A False result or an exception is only logged, so startup never stops here, and the
            ' message notes that only infrared devices are affected.
            bAVResult = Process_SimpleAVCommands()
            If bAVResult = False Then
                LogWarning("The Simple AV Commands failed to load (Only affects Z-Wave infrared devices).")
            End If
        Catch ex As Exception
            LogError("The Simple AV Commands encountered an exception upon loading (Only affects Z-Wave infrared devices): " & ex.Message)
        End Try

    End Sub

    Private Sub InitIO_InitInterfaces()

        While True

            Dim fails As List(Of InterfaceInitFailure)
            Try
                ' A Nothing or empty failure list means every interface initialized. An exception
                ' sets bShutDown and exits, so gProgStartDone stays unset.
                fails = InitInterfaces(True)
            Catch ex As Exception
                bShutDown = True
                Exit Sub
            End Try

            If fails IsNot Nothing AndAlso fails.Count > 0 Then
                For Each f As InterfaceInitFailure In fails
                    If f.ISet Is Nothing Then
                        'log aleady shows error in init
                        Continue For
                    End If
                    Try
                        ' Logging is guarded so a failing field lookup or conversion cannot stop
                        ' the retry loop.
                        LogWarning("Z-Wave Interface " & f.ISet.FriendlyName & " (Node " & f.ISet.Node.ToString & ") on Network " & HomeIDRawToString(f.ISet.HomeIDRaw) & " FAILED initialization with the message: " & f.Result & ", will keep trying.")
                    Catch ex As Exception

                    End Try
                Next

                ' Checked only after a failed pass. The flag is reset so a later call will retry
                ' again, and leaving here skips the startup-complete log and gProgStartDone.
                If AbortInterfaceRetry = True Then
                    AbortInterfaceRetry = False
                    Exit Sub
                End If

                fails.Clear()
                ' Four seconds between passes. This blocks the calling thread for the whole retry
                ' period.
                Threading.Thread.Sleep(4000)
            Else
                Exit While
            End If

        End While

        ' Runs only after every interface succeeded. Errors from LookForOrphans are ignored so the
        ' startup-complete state is still reached.
        DoWait(1000)
        Try
            LookForOrphans()
        Catch ex As Exception

        End Try

        LogInfo("*******************************************************************************")
        LogInfo("   STARTUP COMPLETE: All configured interfaces were successfully initialized.")
        LogInfo("*******************************************************************************")
        ' The only place in this class that marks startup as done.
        gProgStartDone = True

    End Sub
#End Region

#Region "SPINNER"
    ''' <summary>
    ''' Returns "" when not spinning. Otherwise it builds the markup for a jQuery dynamic spinner
    ''' with id "spinner", height 40px, top 8 and left 450.
    ''' </summary>
    Private Function Spinner(ByVal Spinning As Boolean) As String
        Dim stb As New StringBuilder

        Dim dsp As Scheduler.clsJQuery.jqDynSpinner = Nothing
        If Spinning = True Then
            dsp = New Scheduler.clsJQuery.jqDynSpinner("spinner")
        Else
            Return ""
        End If
        dsp.style = "height:40px"
        dsp.top = 8
        dsp.left = 450
        stb.Append(dsp.Build)
        Return stb.ToString
    End Function
#End Region


End Class
