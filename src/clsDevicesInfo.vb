' Holds the Z-Wave information gathered for one node: manufacturer identifiers, version and
' association data, a supported command list and a list of per-command-class child data objects.
' The manufacturer properties read through to ZWRoot when it is attached and otherwise use local
' copies. ChildClass, the default property, and ChildClassButton are find-or-create lookups keyed
' by command class, instance and either type, subtype and scale or a scene button, and their
' setters replace or remove entries. CheckClass and CheckClassControlled ask the network found
' from ZWRoot's home ID about this Node_ID. Several getters create their objects on first read so
' callers get usable instances.
Option Strict On
Option Explicit On
Imports HomeSeerAPI
Imports ZWaveLibrary
Imports Zensys.ZWave.CommandClasses

Class clsDevicesInfo

    Public Node_ID As Byte
    ''' <summary>
    ''' When this is Nothing, the manufacturer properties fall back to their local fields, and
    ''' MyNetwork, CheckClass and CheckClassControlled return Nothing or False.
    ''' </summary>
    Public ZWRoot As clsZWaveRoot_3dot0 = Nothing

    Dim mvarMFGID As UInt16
    ''' <summary>
    ''' Reads through to ZWRoot when it is set; writes update both ZWRoot and the local field. A
    ''' value stored before ZWRoot was attached is not copied into it, so ZWRoot's own value hides
    ''' it from then on.
    ''' </summary>
    Public Property Manufacturer_ID As UInt16
        Get
            If Not ZWRoot Is Nothing Then
                ' CUShort would raise an overflow error if ZWRoot held a value outside 0 to 65535.
                Return CUShort(ZWRoot.Manufacturer_ID)
            Else
                Return mvarMFGID
            End If
        End Get
        Set(value As UInt16)
            If Not ZWRoot Is Nothing Then
                ZWRoot.Manufacturer_ID = value
                mvarMFGID = value
            Else
                mvarMFGID = value
            End If
        End Set
    End Property

    Dim mvarMFGPType As UInt16
    ''' <summary>
    ''' Same read-through and write-both rule as Manufacturer_ID, without a conversion on read.
    ''' </summary>
    Public Property Manufacturer_Prod_Type As UInt16
        Get
            If Not ZWRoot Is Nothing Then
                Return ZWRoot.Manufacturer_Prod_Type
            Else
                Return mvarMFGPType
            End If
        End Get
        Set(value As UInt16)
            If Not ZWRoot Is Nothing Then
                ZWRoot.Manufacturer_Prod_Type = value
                mvarMFGPType = value
            Else
                mvarMFGPType = value
            End If
        End Set
    End Property

    Dim mvarMFGPID As UInt16
    ''' <summary>
    ''' Same pattern again for the product ID.
    ''' </summary>
    Public Property Manufacturer_Prod_ID As UInt16
        Get
            If Not ZWRoot Is Nothing Then
                Return ZWRoot.Manufacturer_Prod_ID
            Else
                Return mvarMFGPID
            End If
        End Get
        Set(value As UInt16)
            If Not ZWRoot Is Nothing Then
                ZWRoot.Manufacturer_Prod_ID = value
                mvarMFGPID = value
            Else
                mvarMFGPID = value
            End If
        End Set
    End Property

    Public Property FirmwareVersionString As String = ""
    Public Node_Version As String = ""
    Dim mvarNVI As Class_NoObfuscation.ZWaveVersionInfo = Nothing
    Public ZWPlusInfo As Class_NoObfuscation.ZWavePlusInfo
    ''' <summary>
    ''' The getter creates an empty instance on first read and the setter replaces Nothing with a
    ''' new one, so callers never get Nothing back.
    ''' </summary>
    Public Property Node_Version_Info As Class_NoObfuscation.ZWaveVersionInfo
        Get
            If mvarNVI Is Nothing Then mvarNVI = New Class_NoObfuscation.ZWaveVersionInfo
            Return mvarNVI
        End Get
        Set(value As Class_NoObfuscation.ZWaveVersionInfo)
            If value Is Nothing Then
                mvarNVI = New Class_NoObfuscation.ZWaveVersionInfo
            Else
                mvarNVI = value
            End If
        End Set
    End Property

    Dim mvarSecurity As Boolean = False
    Public Property SecurityDevice() As Boolean
        Get
            Return mvarSecurity
        End Get
        Set(value As Boolean)
            mvarSecurity = value
        End Set
    End Property

    Public Found As Boolean = False 'used to mark when scanning the command class for a specific device type
    Public FoundDevice As clsZWaveDevice = Nothing 'used to save the pointer to the found device
    Public StopCreate As Boolean = False
    Public NotListening As Boolean = False

    Public SecuritySchemeDone As Boolean = False

    Public Node_Name_Retrieved As String = "" 'Used by message to give the info about the name of the node

    Public Node_Location_Retrieved As String = "" 'Used by message to give the info about the location of the node

    Public Got_Assoc_Group_Limits As Boolean = False

    Dim mvarAssociations As Class_NoObfuscation.clsAssInformationV3
    ''' <summary>
    ''' Created in the constructor as well as lazily here; assigning Nothing only lasts until the
    ''' next read, which makes a fresh empty instance.
    ''' </summary>
    Public Property Associations As Class_NoObfuscation.clsAssInformationV3
        Get
            If mvarAssociations Is Nothing Then mvarAssociations = New Class_NoObfuscation.clsAssInformationV3
            Return mvarAssociations
        End Get
        Set(value As Class_NoObfuscation.clsAssInformationV3)
            mvarAssociations = value
        End Set
    End Property

    Public Sensor_Multilevel_Types() As ZW_ConstantsEnums.ZW_Multilevel_Sensor_Type
    Public Sensor_Alarm_Types() As ZW_ConstantsEnums.ZW_SENSOR_ALARM_TYPES
    Public Notification_Types() As ZW_ConstantsEnums.ZW_NOTIFICATION_TYPE = Nothing
    Public Multi_Channel_Endpoint_Caps As List(Of Class_NoObfuscation.MCPacket)

    Public Multi_Instance_Info As Class_NoObfuscation.MIPacket

    Dim mvarMeterSupport As clsMETER_SUPPORTED = Nothing
    Public Property Meter_Support_Obj As clsMETER_SUPPORTED
        Get
            Return mvarMeterSupport
        End Get
        Set(value As clsMETER_SUPPORTED)
            mvarMeterSupport = value
        End Set
    End Property

    Dim mvarSupport() As UInt16
    Dim mvarSimpleAVCommands As List(Of UInt16)
    ''' <summary>
    ''' Answers from a cached list built from the support array with zero entries skipped. The cache
    ''' is filled only while it is missing or empty, and it is not rebuilt when Support_UShort or
    ''' Support_Byte later assign a new array. Example: support {0, 5, 12} gives cache {5, 12}, so
    ''' Cmd 12 returns True and Cmd 0 returns False; if every entry is 0 the cache stays empty and
    ''' is rebuilt on each call.
    ''' </summary>
    Public Function SimpleAVCommandSupported(Cmd As UInt16) As Boolean
        ' No support data, or an empty array, means no command is supported.
        If mvarSupport Is Nothing Then Return False
        If mvarSupport.Length < 1 Then Return False
        If (mvarSimpleAVCommands Is Nothing) OrElse (mvarSimpleAVCommands.Count = 0) Then
            mvarSimpleAVCommands = New List(Of UInt16)
            For Each index As UInt16 In mvarSupport
                Try
                    If index < 1 Then Continue For
                    mvarSimpleAVCommands.Add(index)
                Catch ex As Exception

                End Try
            Next
        End If
        Return mvarSimpleAVCommands.Contains(Cmd)
    End Function


    ''' <summary>
    ''' Gets and sets the stored array itself with no copy, so changes made through the returned
    ''' array affect this object.
    ''' </summary>
    Public Property Support_UShort As UInt16()
        Get
            Return mvarSupport
        End Get
        Set(value() As UInt16)

            mvarSupport = value
        End Set
    End Property
    ''' <summary>
    ''' Narrows each entry with Convert.ToByte, which throws OverflowException for any entry above
    ''' 255; missing or empty data gives Nothing, not an empty array.
    ''' </summary>
    Public Property Support_Byte As Byte()
        Get
            Dim bResult As Byte() = Nothing
            If mvarSupport Is Nothing Then Return bResult
            If mvarSupport.Length < 1 Then Return bResult
            Dim blist As New List(Of Byte)
            For i As Integer = 0 To mvarSupport.Length - 1
                blist.Add(Convert.ToByte(mvarSupport(i)))
            Next
            Return blist.ToArray
        End Get
        Set(value As Byte())
            ' Nothing and an empty array both store Nothing. Otherwise each byte is widened to
            ' UInt16, so {37, 38} reads back as {37, 38} through either property.
            If value Is Nothing Then
                mvarSupport = Nothing
            Else
                If value.Length < 1 Then
                    mvarSupport = Nothing
                Else
                    Dim usList As New List(Of UInt16)
                    For i As Integer = 0 To value.Length - 1
                        usList.Add(value(i))
                    Next
                    mvarSupport = usList.ToArray
                End If
            End If
        End Set
    End Property

    Public Multi_Channel As ZW_ConstantsEnums.Multi_Channel_Status
    Public Multi_Channel_Endpoints As Byte

    Dim mvarCC As List(Of clsZWaveDataV3dot0)
    ''' <summary>
    ''' Getter returns the first child with this command class, filtering on Instance only when it
    ''' is above 0 and on type, subtype and scale only when those arguments are 0 or more. When
    ''' nothing matches, it builds a child with a new reference from Util.GenDevRef, adds it to the
    ''' list and returns it, so the getter never returns Nothing and a lookup can grow the list.
    ''' </summary>
    Default Public Property ChildClass(CC As Types, Instance As Integer, Optional ccType As Integer = -1, Optional ccSubType As Integer = -1, Optional xScale As Integer = -1) As clsZWaveDataV3dot0
        Get
            If mvarCC Is Nothing Then mvarCC = New List(Of clsZWaveDataV3dot0)
            For Each child As clsZWaveDataV3dot0 In mvarCC
                If child Is Nothing Then Continue For
                If child.CommandClass <> CC Then Continue For
                If Instance > 0 AndAlso child.CommandClass_Instance <> Instance Then Continue For
                If ccSubType > -1 AndAlso child.ccs_SubType <> ccSubType Then Continue For
                If ccType > -1 AndAlso child.ccs_Type <> ccType Then Continue For
                If xScale > -1 AndAlso child.ccs_Scale <> xScale Then Continue For
                Return child
            Next
            Dim xChild As New clsZWaveDataV3dot0(ZWRoot, Util.GenDevRef())
            xChild.CommandClass = CC
            xChild.CommandClass_Instance = Instance
            ' Arguments of 0 or below store 0, and a value above 255 makes CByte throw. A lookup
            ' with ccType -1 matches any type but creates type 0, so get(CC, 1) followed by
            ' get(CC, 1, 5) yields two separate children when no type 5 child existed.
            If ccType < 1 Then
                xChild.ccs_Type = 0
            Else
                xChild.ccs_Type = CByte(ccType)
            End If
            If ccSubType < 1 Then
                xChild.ccs_SubType = 0
            Else
                xChild.ccs_SubType = CByte(ccSubType)
            End If

            If xScale < 0 Then
                xChild.ccs_Scale = 0
            Else
                xChild.ccs_Scale = CByte(xScale)
            End If

            mvarCC.Add(xChild)
            Return xChild
        End Get
        Set(value As clsZWaveDataV3dot0)
            ' The setter matches differently from the getter: a type or subtype argument below 1
            ' matches only children whose stored value is 0, not any value. It removes the first
            ' match and appends value at the end when value is not Nothing, so passing Nothing
            ' deletes the entry. The value's own command class and keys are not checked against
            ' the arguments.
            If mvarCC Is Nothing Then mvarCC = New List(Of clsZWaveDataV3dot0)
            ' On an empty list the value is added without matching, even when it is Nothing; the
            ' loops in this class skip Nothing entries.
            If mvarCC.Count < 1 Then
                mvarCC.Add(value)
            Else
                Dim child As clsZWaveDataV3dot0
                For i As Integer = 0 To mvarCC.Count - 1
                    child = mvarCC(i)
                    If child Is Nothing Then Continue For
                    If child.CommandClass <> CC Then Continue For
                    If Instance > 0 AndAlso child.CommandClass_Instance <> Instance Then Continue For
                    If ccType > 0 AndAlso child.ccs_Type <> ccType Then Continue For
                    If ccType < 1 AndAlso child.ccs_Type > 0 Then Continue For
                    If ccSubType > 0 AndAlso child.ccs_SubType <> ccSubType Then Continue For
                    If ccSubType < 1 AndAlso child.ccs_SubType > 0 Then Continue For
                    If xScale > -1 AndAlso child.ccs_Scale <> xScale Then Continue For
                    ' Exit For right after RemoveAt keeps the loop from reading past the shortened
                    ' list, because the For bounds were fixed when the loop began.
                    mvarCC.RemoveAt(i)
                    Exit For
                Next
                If value IsNot Nothing Then mvarCC.Add(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Keyed by command class, Instance (only when above 0) and scene button instead of type,
    ''' subtype and scale. A button of 0 returns Nothing; otherwise a missing child is created with
    ''' the button set and type, subtype and scale 0.
    ''' </summary>
    Public Property ChildClassButton(CC As Types, Instance As Integer, Button As Byte) As clsZWaveDataV3dot0
        Get
            If mvarCC Is Nothing Then mvarCC = New List(Of clsZWaveDataV3dot0)
            If Button < 1 Then Return Nothing
            For Each child As clsZWaveDataV3dot0 In mvarCC
                If child Is Nothing Then Continue For
                If child.CommandClass <> CC Then Continue For
                If Instance > 0 AndAlso child.CommandClass_Instance <> Instance Then Continue For
                If child.Scene_Button <> Button Then Continue For
                Return child
            Next
            Dim xChild As New clsZWaveDataV3dot0(ZWRoot, Util.GenDevRef())
            xChild.CommandClass = CC
            xChild.CommandClass_Instance = Instance
            xChild.Scene_Button = Button
            xChild.ccs_Type = 0
            xChild.ccs_SubType = 0
            xChild.ccs_Scale = 0
            mvarCC.Add(xChild)
            Return xChild
        End Get
        Set(value As clsZWaveDataV3dot0)
            ' With a button above 0, the first matching child is replaced by value, or removed
            ' when value is Nothing, and an empty list takes value directly. With button 0, a
            ' child whose Scene_Button is 0 is only removed and nothing is added.
            If mvarCC Is Nothing Then mvarCC = New List(Of clsZWaveDataV3dot0)
            If Button > 0 Then
                If mvarCC.Count < 1 Then
                    mvarCC.Add(value)
                    Exit Property
                End If
            End If
            Dim child As clsZWaveDataV3dot0
            For i As Integer = 0 To mvarCC.Count - 1
                child = mvarCC(i)
                If child Is Nothing Then Continue For
                If child.CommandClass <> CC Then Continue For
                If Instance > 0 AndAlso child.CommandClass_Instance <> Instance Then Continue For
                If child.Scene_Button <> Button Then Continue For
                mvarCC.RemoveAt(i)
                Exit For
            Next
            If Button > 0 Then
                If value IsNot Nothing Then mvarCC.Add(value)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the list itself, which stays Nothing until one of the ChildClass accessors runs;
    ''' ChildClassesCount covers that case by returning 0.
    ''' </summary>
    Public ReadOnly Property ChildClasses As List(Of clsZWaveDataV3dot0)
        Get
            Return mvarCC
        End Get
    End Property

    Public ReadOnly Property ChildClassesCount As Integer
        Get
            If mvarCC Is Nothing Then Return 0
            Return mvarCC.Count
        End Get
    End Property

    Dim mvarNW As clsZWNetwork_V3dot0 = Nothing
    ''' <summary>
    ''' Reuses the cached network while its HomeID equals ZWRoot.HomeID; otherwise fetches it again
    ''' through DM.Network_Get_30, and any exception gives Nothing. A Nothing result leaves the
    ''' cache empty, so the next call tries the lookup again.
    ''' </summary>
    Private Function MyNetwork() As clsZWNetwork_V3dot0
        If ZWRoot Is Nothing Then Return Nothing
        If (Not mvarNW Is Nothing) AndAlso (mvarNW.HomeID = ZWRoot.HomeID) Then Return mvarNW
        Try
            mvarNW = DM.Network_Get_30(ZWRoot.HomeID)
        Catch ex As Exception
            mvarNW = Nothing
        End Try
        Return mvarNW
    End Function

    ''' <summary>
    ''' True when the network lists CC among the node's supported or securely supported classes; any
    ''' exception during the lookup gives False.
    ''' </summary>
    Friend Function CheckClass(CC As Types) As Boolean
        Try
            If MyNetwork() IsNot Nothing Then
                If MyNetwork.Classes_Supported(Node_ID) IsNot Nothing Then
                    If MyNetwork.Classes_Supported(Node_ID).Count > 0 Then
                        If MyNetwork.Classes_Supported(Node_ID).Contains(CC) Then Return True
                    End If
                End If
                If MyNetwork.Classes_Supported_Secure(Node_ID) IsNot Nothing Then
                    If MyNetwork.Classes_Supported_Secure(Node_ID).Count > 0 Then
                        If MyNetwork.Classes_Supported_Secure(Node_ID).Contains(CC) Then Return True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Needs ZWRoot, a network and Classes_Present for the node before it checks the controlled and
    ''' securely controlled lists. Unlike CheckClass it has no exception handling, so errors from
    ''' the network reach the caller.
    ''' </summary>
    Friend Function CheckClassControlled(CC As Types) As Boolean
        Dim xCC As Boolean = False
        If ZWRoot Is Nothing Then Return False
        If MyNetwork() Is Nothing Then Return False
        If MyNetwork.Classes_Present(Node_ID) = False Then Return False
        If MyNetwork.Classes_Present(Node_ID) = False Then Return False
        If MyNetwork.Classes_Controlled(Node_ID) IsNot Nothing Then
            If MyNetwork.Classes_Controlled(Node_ID).Count > 0 Then
                If MyNetwork.Classes_Controlled(Node_ID).Contains(CC) Then
                    Return True
                End If
            End If
        End If
        If MyNetwork.Classes_Controlled_Secure(Node_ID) IsNot Nothing Then
            If MyNetwork.Classes_Controlled_Secure(Node_ID).Count > 0 Then
                If MyNetwork.Classes_Controlled_Secure(Node_ID).Contains(CC) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Friend WakeUp_Support As ZW_ConstantsEnums.strWakeUp_Supported = Nothing
    Dim mvarWakeUp_CQ As System.Collections.Concurrent.ConcurrentQueue(Of clsWakeUp_Queue_Item)
    ''' <summary>
    ''' Created on first read, and assigning Nothing is undone by the next read. ConcurrentQueue
    ''' lets several threads enqueue and dequeue without extra locking.
    ''' </summary>
    Friend Property WakeUp_CQ As System.Collections.Concurrent.ConcurrentQueue(Of clsWakeUp_Queue_Item)
        Get
            If mvarWakeUp_CQ Is Nothing Then mvarWakeUp_CQ = New Concurrent.ConcurrentQueue(Of clsWakeUp_Queue_Item)
            Return mvarWakeUp_CQ
        End Get
        Set(value As Concurrent.ConcurrentQueue(Of clsWakeUp_Queue_Item))
            mvarWakeUp_CQ = value
        End Set
    End Property
    ''' <summary>
    ''' Creates the wake-up queue and the association object up front; the child class list and the
    ''' command cache stay unset until first used, and version info is created on its first read.
    ''' </summary>
    Public Sub New()
        mvarWakeUp_CQ = New Concurrent.ConcurrentQueue(Of clsWakeUp_Queue_Item)
        mvarAssociations = New Class_NoObfuscation.clsAssInformationV3
    End Sub

End Class
