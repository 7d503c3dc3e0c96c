' Classifies Z-Wave nodes into specific device models by comparing the manufacturer ID, product
' type and product ID each node reports, and in a few cases its advertised command classes or
' version numbers. Most checks come as an overload pair: one reads a clsZWaveDevice through its
' ZWRoot, the other reads a clsDevicesInfo, usually through its own top-level Manufacturer fields.
' Each function returns True or False without changing its argument. The only class state read is
' MyNetwork, used by the clsDevicesInfo overloads of IsCooperSceneController and
' IsLevitonWallController. Several predicates match on product type alone, so one node can satisfy
' more than one, and the order in which callers test them decides how it is treated.
Imports HSZWLib.zwDatahelper
Imports HSZWLib.zwLibrary
Imports HSZWLib.DriverHelperLibrary
Imports Zensys.ZWave.CommandClasses

Partial Friend Class clsZwave

#Region "Device helper"

#Region "Production Info Devices"

    ''' <summary>
    ''' Matches on manufacturer 134 and product type 3 alone, so any product ID passes. Unlike the
    ''' clsZWaveDevice overload, ID 11 is not excluded here. A clsDevicesInfo that
    ''' IsAEONEnergyPowerStrip accepts is therefore accepted here too, and a caller that must tell
    ''' them apart has to test the power-strip check first.
    ''' </summary>
    Friend Shared Function IsAEONMicroEnergySwitch(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> 134 Then Return False
        If CD.Manufacturer_Prod_Type <> 3 Then Return False
        Return True
    End Function

#End Region

#Region "Pre-Production Device Info"

    ''' <summary>
    ''' Uses the same manufacturer and type test as the clsDevicesInfo overload, but carves out
    ''' product ID 11. As a result, this function and IsAEONEnergyPowerStrip(zd) never both return
    ''' True for one node.
    ''' </summary>
    Friend Shared Function IsAEONMicroEnergySwitch(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Returns False as soon as ZWData is missing, before any ZWRoot field is read; the
        ' identification values themselves are taken from ZWRoot.
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> 3 Then Return False
        ' Example: manufacturer 134, type 3, ID 11 stops here with False, while ID 12 falls
        ' through to True.
        If zd.ZWRoot.Manufacturer_Prod_ID = 11 Then Return False
        Return True
    End Function
    Friend Shared Function IsAEONEnergyPowerStrip(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False
        ' VB's And evaluates both comparisons, which for plain integer tests gives the same result
        ' as AndAlso. Type 3 with ID 11 is exactly the combination that
        ' IsAEONMicroEnergySwitch(zd) rejects.
        If zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 11 Then Return True
        Return False
    End Function
    Friend Shared Function IsAEONEnergyHDSwitch(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False
        ' Type 259 is shared with IsAEONSmartSwitch6 (ID 96) and IsAEONSmartDimmer6 (ID 99), so
        ' only the product ID separates these three models.
        If zd.ZWRoot.Manufacturer_Prod_Type = 259 And zd.ZWRoot.Manufacturer_Prod_ID = 78 Then Return True
        Return False
    End Function
    Friend Shared Function IsAEONSmartSwitch6(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = 259 And zd.ZWRoot.Manufacturer_Prod_ID = 96 Then Return True
        Return False
    End Function
    Friend Shared Function IsAEONSmartDimmer6(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type = 259 And zd.ZWRoot.Manufacturer_Prod_ID = 99 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Reads the IDs through CD.ZWRoot rather than the top-level Manufacturer fields used by most
    ''' clsDevicesInfo overloads. CD.ZWRoot must therefore be set, or the member access throws
    ''' instead of returning False.
    ''' </summary>
    Friend Shared Function IsAEONSmartDimmer6(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID <> 134 Then Return False
        If CD.ZWRoot.Manufacturer_Prod_Type = 259 And CD.ZWRoot.Manufacturer_Prod_ID = 99 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Accepts the same triple as the clsZWaveDevice overload; this side has only the Nothing check
    ''' and no ZWData-style guard.
    ''' </summary>
    Friend Shared Function IsAEONEnergyPowerStrip(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> 134 Then Return False
        If CD.Manufacturer_Prod_Type = 3 And CD.Manufacturer_Prod_ID = 11 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Accepts type 3 only with product IDs 18, 19, 26 or 27, and additionally requires a non-zero
    ''' Z-Wave version.
    ''' </summary>
    Friend Shared Function IsAEONMicroEnergySwitchG2(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> 3 Then Return False
        Select Case zd.ZWRoot.Manufacturer_Prod_ID
            ' The empty Case body is the accept branch: these IDs skip the Return and continue to
            ' the version test below, while every other ID returns False.
            Case 18, 19, 26, 27
            Case Else
                Return False
        End Select
        If zd.ZWData Is Nothing Then Return False
        ' A node whose Node_Version_Info._ZWave is still 0.0 is rejected even when all three IDs
        ' match. The answer for the same node can therefore change from False to True once that
        ' field holds a non-zero value.
        If zd.ZWRoot.Node_Version_Info._ZWave = 0.0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Accepts a single triple, manufacturer 134, type 2, ID 9; each mismatch returns False
    ''' immediately. Type 2 is also used by IsAeonDSB05ZW_US (ID 5) and the first
    ''' IsAEONHomeEnergyMeterG2 triple (ID 28), so the product ID keeps these apart.
    ''' </summary>
    Friend Shared Function IsAEONHomeEnergyMeterG1(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> 134 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> 2 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_ID <> 9 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Accepts two distinct triples, (134, 2, 28) and (134, 258, 95); anything else falls through
    ''' to False.
    ''' </summary>
    Friend Shared Function IsAEONHomeEnergyMeterG2(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        'DSB06 Ver 1.5
        If zd.ZWRoot.Manufacturer_ID = 134 And
            zd.ZWRoot.Manufacturer_Prod_Type = 2 And
            zd.ZWRoot.Manufacturer_Prod_ID = 28 Then Return True
        'DSB06 Ver 1.3.6
        If zd.ZWRoot.Manufacturer_ID = 134 And
            zd.ZWRoot.Manufacturer_Prod_Type = 258 And
            zd.ZWRoot.Manufacturer_Prod_ID = 95 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Besides manufacturer 26 or 121, the node must advertise SCENE_CONTROLLER_CONF. The class
    ''' list is consulted only when Classes_Present is True; otherwise the result is False even for
    ''' a matching manufacturer.
    ''' </summary>
    Friend Shared Function IsCooperSceneController(ByRef zd As clsZWaveDevice) As Boolean
        ' Any exception raised while reading ZWRoot or calling CheckClass is written to the
        ' console, and the function reports False instead of propagating it.
        Try
            If zd Is Nothing Then Return False
            If zd.ZWRoot Is Nothing Then Return False
            If zd.ZWRoot.Manufacturer_ID = 26 Or zd.ZWRoot.Manufacturer_ID = 121 Then
                If zd.ZWRoot.Classes_Present = True Then
                    If zd.ZWRoot.CheckClass(Types.SCENE_CONTROLLER_CONF) = True Then
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            Console.WriteLine("Error in IsCooperSceneController: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Not Shared because it reads MyNetwork. Class presence comes from MyNetwork.Classes_Present
    ''' for CD.Node_ID, while the class test itself is CD.CheckClass. Unlike the clsZWaveDevice
    ''' overload, there is no Try here.
    ''' </summary>
    Friend Function IsCooperSceneController(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 26 Or CD.Manufacturer_ID = 121 Then
            ' Without a MyNetwork instance, the result is False even when the manufacturer
            ' matches.
            If MyNetwork IsNot Nothing Then
                If MyNetwork.Classes_Present(CD.Node_ID) = True Then
                    If CD.CheckClass(Types.SCENE_CONTROLLER_CONF) = True Then Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches every product from manufacturer 2 regardless of type or ID, so it is True wherever
    ''' IsDanfossRXZ, IsDanfossRXZ_123, IsDanfossRETBZ or IsDanfossRadiator is. There is no ZWData
    ''' guard, so zd.ZWRoot must be set.
    ''' </summary>
    Friend Shared Function IsDanfossANYTHING(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 2 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Requires type 32772 and ID 1024 together; IsDanfossRETBZ accepts the same type with any ID.
    ''' </summary>
    Friend Shared Function IsDanfossRXZ(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 32772 And zd.ZWRoot.Manufacturer_Prod_ID = 1024 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads the top-level Manufacturer fields of CD and gives the same answer as the
    ''' clsZWaveDevice overload for the same three values.
    ''' </summary>
    Friend Shared Function IsDanfossRXZ(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 2 Then
            If CD.Manufacturer_Prod_Type = 32772 And CD.Manufacturer_Prod_ID = 1024 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Uses type 2052 with ID 8192, a different type from IsDanfossRXZ, so the two checks never
    ''' both match one node.
    ''' </summary>
    Friend Shared Function IsDanfossRXZ_123(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2052 And zd.ZWRoot.Manufacturer_Prod_ID = 8192 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsDanfossRXZ_123(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 2 Then
            If CD.Manufacturer_Prod_Type = 2052 And CD.Manufacturer_Prod_ID = 8192 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches type 32772 with any product ID, so every node IsDanfossRXZ accepts is accepted here
    ''' as well. To distinguish the two, a caller has to test IsDanfossRXZ first.
    ''' </summary>
    Friend Shared Function IsDanfossRETBZ(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 32772 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Like the clsZWaveDevice overload, this ignores the product ID, so it also accepts everything
    ''' IsDanfossRXZ(CD) does.
    ''' </summary>
    Friend Shared Function IsDanfossRETBZ(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 2 Then
            If CD.Manufacturer_Prod_Type = 32772 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Accepts manufacturer 134, type 2, ID 5. It has no ZWData guard, unlike the meter checks that
    ''' share type 2.
    ''' </summary>
    Friend Shared Function IsAeonDSB05ZW_US(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 5 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsAeonDSB05ZW_US(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 134 Then
            If CD.Manufacturer_Prod_Type = 2 And CD.Manufacturer_Prod_ID = 5 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Accepts product type 100 with any product ID under manufacturer 2.
    ''' </summary>
    Friend Shared Function IsDanfossRadiator(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 2 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 100 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsDanfossRadiator(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 2 Then
            If CD.Manufacturer_Prod_Type = 100 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' An instance member, although it reads no instance state. AndAlso short-circuits, so the
    ''' product ID is compared only when the type is 1.
    ''' </summary>
    Friend Function IsEUROtronicsStellaRadiator(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 328 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 AndAlso zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function
    Friend Function IsEUROtronicsStellaRadiator(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 328 Then
            If CD.Manufacturer_Prod_Type = 1 AndAlso CD.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manufacturer and product type must both match exactly, and then either of two adjacent
    ''' product IDs is accepted. Each failed step returns False in the order written.
    ''' </summary>
    Friend Shared Function IsEvolveThermostat(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWData Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID <> &H113 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_Type <> &H4556 Then Return False
        If zd.ZWRoot.Manufacturer_Prod_ID = &H5434 Then Return True
        If zd.ZWRoot.Manufacturer_Prod_ID = &H5435 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Applies the same three-stage test to the top-level fields of CD; unlike the clsZWaveDevice
    ''' overload, there is no ZWData check.
    ''' </summary>
    Friend Shared Function IsEvolveThermostat(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID <> &H113 Then Return False
        If CD.Manufacturer_Prod_Type <> &H4556 Then Return False
        If CD.Manufacturer_Prod_ID = &H5434 Then Return True
        If CD.Manufacturer_Prod_ID = &H5435 Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Accepts type 1 with ID 38. Type 1 is shared with IsAeonMinimote (ID 3) and one IsAeonKeyFob
    ''' variant (ID 88), so the product ID is what separates them.
    ''' </summary>
    Friend Shared Function IsAeonPanicButton(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 38 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Reads through CD.ZWRoot, so CD.ZWRoot must be set for this overload to return rather than
    ''' throw.
    ''' </summary>
    Friend Shared Function IsAeonPanicButton(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID = 134 Then
            If CD.ZWRoot.Manufacturer_Prod_Type = 1 And CD.ZWRoot.Manufacturer_Prod_ID = 38 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Accepts type 260 with ID 56; no other check in this class uses type 260.
    ''' </summary>
    Friend Shared Function IsAeonDoorBell(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 260 And zd.ZWRoot.Manufacturer_Prod_ID = 56 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Like IsAeonPanicButton(CD), this overload reads through CD.ZWRoot instead of the top-level
    ''' fields.
    ''' </summary>
    Friend Shared Function IsAeonDoorBell(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID = 134 Then
            If CD.ZWRoot.Manufacturer_Prod_Type = 260 And CD.ZWRoot.Manufacturer_Prod_ID = 56 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsAeonKeyFob(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then ' 0x86 AEON Labs
            ' The parentheses are required because VB's And binds tighter than Or. Without them,
            ' types 257 and 513 would match with any product ID. Example: type 513 with ID 88
            ' passes, while type 513 with ID 89 fails.
            If (zd.ZWRoot.Manufacturer_Prod_Type = 257 Or zd.ZWRoot.Manufacturer_Prod_Type = 513 Or zd.ZWRoot.Manufacturer_Prod_Type = 1) And zd.ZWRoot.Manufacturer_Prod_ID = 88 Then Return True ' 0x58 = 88 :  key fob
        End If
        Return False
    End Function
    Friend Shared Function IsAeonKeyFob(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.ZWRoot.Manufacturer_ID = 134 Then ' 0x86 AEON Labs
            ' Uses the same grouping as the clsZWaveDevice overload: any of the three types, and
            ' in every case ID 88.
            If (CD.ZWRoot.Manufacturer_Prod_Type = 257 Or CD.ZWRoot.Manufacturer_Prod_Type = 513 Or CD.ZWRoot.Manufacturer_Prod_Type = 1) And CD.ZWRoot.Manufacturer_Prod_ID = 88 Then Return True ' 0x58 = 88 :  key fob
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts type 1 with ID 3, which keeps it distinct from IsAeonPanicButton (ID 38) and the
    ''' type-1 key fob (ID 88).
    ''' </summary>
    Friend Shared Function IsAeonMinimote(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 134 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 3 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsFibaroSwipe(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Hex and decimal literals compare as the same integers, so mixing &HD01 with 8192 in one
        ' test is purely notation.
        If zd.ZWRoot.Manufacturer_ID = &H10F Then ' 271
            If zd.ZWRoot.Manufacturer_Prod_Type = &HD01 And zd.ZWRoot.Manufacturer_Prod_ID = 8192 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsFibaroSwipe(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = &H10F Then ' 271
            If CD.Manufacturer_Prod_Type = &HD01 And CD.Manufacturer_Prod_ID = 8192 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsAeonMinimote(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 134 Then
            If CD.Manufacturer_Prod_Type = 1 And CD.Manufacturer_Prod_ID = 3 Then Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches on product type only: any of four types under manufacturer 132, with any product ID.
    ''' Example: type 819 gives True, while type 818 reaches the empty Case Else and ends in False.
    ''' </summary>
    Friend Shared Function IsFortrezZSiren(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case 787 ' &H313 = 787 (DSA01) 
                    Return True
                Case 785
                    Return True
                Case 819
                    Return True
                Case 817
                    Return True
                ' An empty Case Else just leaves the Select, so control reaches the final Return
                ' False.
                Case Else
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Applies the same four-type table to CD's top-level fields.
    ''' </summary>
    Friend Shared Function IsFortrezZSiren(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 132 Then
            Select Case CD.Manufacturer_Prod_Type
                Case 787 ' &H313 = 787 (DSA01) 
                    Return True
                Case 785
                    Return True
                Case 819
                    Return True
                Case 817
                    Return True
                Case Else
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Detect original simple version
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns></returns>
    ''' <remarks>5 State Z-Wave Valve</remarks>
    Friend Function IsFortrezZValve_WV01_Original(ByRef zd As clsZWaveDevice) As Boolean
        ' Accepts four product types under manufacturer 132 and ignores the product ID. The same
        ' four appear in IsFortrezZValve_Any, which has to be kept in step whenever this set
        ' changes.
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case 531 ' WV03 v2.0.11  (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 563 ' WV03 v2.0.11 (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 529 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 561 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True

                Case Else
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Mirrors the clsZWaveDevice overload case for case, reading CD's top-level fields.
    ''' </summary>
    Friend Function IsFortrezZValve_WV01_Original(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 132 Then
            Select Case CD.Manufacturer_Prod_Type
                Case 531 ' WV03 v2.0.11  (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 563 ' WV03 v2.0.11 (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 529 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 561 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True

                Case Else
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts four product types (577, 579, 593, 595) with any product ID. This set and the one in
    ''' IsFortrezZValve_WV01_Original share no value, so at most one of the two _WV01 checks is True
    ''' for a node.
    ''' </summary>
    Friend Function IsFortrezZValve_WV01_New(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case 579
                    'WV03 v3.1 (Wired) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 595 'WV03 v3.1 (Battery)
                    Return True
                Case 577 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 593 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True

                Case Else
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Uses the same four types as the clsZWaveDevice overload, mirrored in IsFortrezZValve_Any.
    ''' </summary>
    Friend Function IsFortrezZValve_WV01_New(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 132 Then
            Select Case CD.Manufacturer_Prod_Type
                Case 579
                    'WV03 v3.1 (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 595 'WV03 v3.1 (Battery Valve)
                    Return True
                Case 577 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 593 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True

                Case Else
            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' Leak Gopher valve (LeakSmart or FortrezZ manufacturer id)
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns></returns>
    Friend Function IsLeakGopher(ByRef zd As clsZWaveDevice) As Boolean
        ' zd is not checked for Nothing, so a Nothing argument or ZWRoot throws rather than
        ' returning False. Either manufacturer 371 or 12 is accepted, always with type 3 and ID 2.
        If zd.ZWRoot.Manufacturer_ID = 371 Or zd.ZWRoot.Manufacturer_ID = 12 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 2 Then
                Return True
            End If
        End If
        Return False
    End Function
    Friend Function IsLeakGopher(ByRef CD As clsDevicesInfo) As Boolean
        ' Reads through CD.ZWRoot and has no Nothing check, so both CD and CD.ZWRoot must be set.
        If CD.ZWRoot.Manufacturer_ID = 371 Or CD.ZWRoot.Manufacturer_ID = 12 Then
            If CD.ZWRoot.Manufacturer_Prod_Type = 3 And CD.ZWRoot.Manufacturer_Prod_ID = 2 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' All FortrezZ water valves (original and v3.1 firmware)
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns></returns>
    Friend Function IsFortrezZValve_Any(ByRef zd As clsZWaveDevice) As Boolean
        ' Returns True exactly when IsFortrezZValve_WV01_Original or IsFortrezZValve_WV01_New
        ' would, because it lists both sets of four types. There is no Case Else, so an unlisted
        ' type leaves the Select and returns False.
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type

                'Original water shutoff valves (Version 2.0)
                Case 531 ' WV03 v2.0.11  (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 563 ' WV03 v2.0.11 (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 529 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 561 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True

                'New Water Shutoff #2083 - FortrezZ 5 State Z-wave Valve - v3.1 of firmware
                Case 579
                    'WV03 v3.1 (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 595 'WV03 v3.1 (Battery Valve)
                    Return True
                Case 577 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 593 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True

            End Select
        End If
        Return False
    End Function
    Friend Function IsFortrezZValve_Any(ByRef CD As clsDevicesInfo) As Boolean
        ' Forms the same union of the two valve type sets as the clsZWaveDevice overload, read
        ' from CD's top-level fields.
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 132 Then
            Select Case CD.Manufacturer_Prod_Type

                'Original water shutoff valves (Version 2.0)
                Case 531 ' WV03 v2.0.11  (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 563 ' WV03 v2.0.11 (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 529 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True
                Case 561 ' WV03 v2.02.11 (Battery Valve) #2083 FortrezZ 5 State Z-wave Valve

                    Return True

                'New Water Shutoff #2083 - FortrezZ 5 State Z-wave Valve - v3.1 of firmware
                Case 579
                    'WV03 v3.1 (Wired Valve) #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 595 'WV03 v3.1 (Battery Valve)
                    Return True
                Case 577 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True
                Case 593 ' WV03 v3.1 #2083 FortrezZ 5 State Z-wave Valve
                    Return True

            End Select
        End If
        Return False
    End Function
    ''' <summary>
    ''' zd is not checked for Nothing. Unlike most checks here, the outer Select is keyed on the
    ''' product ID and the inner one on the product type.
    ''' </summary>
    Friend Function IsFortrezZWaterSensor_WWA01(ByRef zd As clsZWaveDevice) As Boolean
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            ' ID 532 needs type 81, and IDs 522, 530 and 534 need type 19 or 83. Example: ID 530
            ' with type 83 gives True, while ID 530 with type 81 gives False.
            Select Case zd.ZWRoot.Manufacturer_Prod_ID
                Case 532 ' WWA01 - type 81 for this detector
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case 81
                            Return True
                        Case Else

                    End Select
                Case 522, 530, 534
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case 19 ' 13 Wired
                            Return True
                        Case 83 ' 0x53 = 83 Battery Wave 
                            Return True
                    End Select
                ' These branches hold only an empty Case Else, so IDs 531 and 533 end in False
                ' exactly like unlisted IDs.
                Case 531
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case Else
                    End Select
                Case 533
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case Else
                    End Select
                Case Else
            End Select
        End If
        Return False
    End Function
    Friend Function IsFortrezZWaterSensor_WWA01(ByRef CD As clsDevicesInfo) As Boolean
        ' Uses the same ID-then-type table as the clsZWaveDevice overload, read from CD's
        ' top-level fields, with no Nothing check on CD.
        If CD.Manufacturer_ID = 132 Then
            Select Case CD.Manufacturer_Prod_ID
                Case 532
                    Select Case CD.Manufacturer_Prod_Type
                        Case 81 ' WWA01
                            Return True
                        Case Else
                    End Select
                Case 522, 530, 534
                    Select Case CD.Manufacturer_Prod_Type
                        Case 19 ' 13 Wired
                            Return True
                        Case 83 ' 0x53 = 83 Battery Wave 
                            Return True
                    End Select
                Case 531
                    Select Case CD.Manufacturer_Prod_Type
                        Case Else
                    End Select
                Case 533
                    Select Case CD.Manufacturer_Prod_Type
                        Case Else
                    End Select
                Case Else
            End Select
        End If
        Return False
    End Function
    Friend Function IsFortrezZWaterSensor_WWA02(ByRef zd As clsZWaveDevice) As Boolean
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            ' ID 266 accepts only type &H61, while ID 268 accepts type &H23 or &H63. Example: ID
            ' 268 with type &H61 gives False.
            Select Case zd.ZWRoot.Manufacturer_Prod_ID
                Case 266  'old format section
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case &H61 ' 97 Battery wave
                            Return True ' hoses

                    End Select
                Case 268 'new format section  (&H010C)
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type
                        Case &H23 ' 35 hard wired
                            Return True ' hoses

                        Case &H63 ' 99 Battery Wave
                            Return True  ' hoses

                    End Select
                Case Else
            End Select
        End If
        Return False
    End Function
    Friend Function IsFortrezZWaterSensor_WWA02(ByRef CD As clsDevicesInfo) As Boolean
        ' Applies the same two-branch table to CD's top-level fields; CD must not be Nothing.
        If CD.Manufacturer_ID = 132 Then
            Select Case CD.Manufacturer_Prod_ID
                Case 266 'old format section
                    Select Case CD.Manufacturer_Prod_Type
                        Case &H61 ' 97
                            Return True ' hoses

                    End Select
                Case 268 '(&H010C)
                    Select Case CD.Manufacturer_Prod_Type
                        Case &H23 ' 35
                            Return True ' hoses
                        Case &H63 ' 99
                            Return True  ' hoses

                    End Select
                Case Else
            End Select
        End If
        Return False
    End Function
    Friend Function IsFortrezZMIMO(ByRef zd As clsZWaveDevice) As Boolean

        If zd.ZWRoot.Manufacturer_ID = 132 Then
            ' Requires product ID &H10A plus one of six types. &H10A equals 266, the same ID as
            ' the first IsFortrezZWaterSensor_WWA02 branch, but the type sets do not overlap, so
            ' the two checks never both match.
            Select Case zd.ZWRoot.Manufacturer_Prod_ID
                Case &H10A
                    Select Case zd.ZWRoot.Manufacturer_Prod_Type

                        Case &H423 ' 1059
                            Return True
                        Case &H433 ' 1075
                            Return True
                        Case &H443 ' 1091
                            Return True
                        Case &H421 ' 1057
                            Return True
                        Case &H431 ' 1073
                            Return True
                        Case &H441 ' 1089
                            Return True

                    End Select
            End Select
        End If
        Return False
    End Function
    Friend Function IsFortrezZ_DWS01(ByRef zd As clsZWaveDevice) As Boolean

        ' Matches on product type alone (&H123 or &H121) under manufacturer 132, with any product
        ' ID. zd is not checked for Nothing.
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            Select Case zd.ZWRoot.Manufacturer_Prod_Type
                Case &H123 ' 291 wired
                    Return True
                Case &H121 ' 289 battery
                    Return True
            End Select

        End If
        Return False
    End Function

#End Region

#Region "Home Manageables"

    Friend Function IsHomeManageablesTempHumidity(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Accepts manufacturer 96 or 112, then requires ID 1 with type 6. The single-line
        ' If...Else returns on both paths, so this function never reaches its end.
        If zd.ZWRoot.Manufacturer_ID = 96 Or zd.ZWRoot.Manufacturer_ID = 112 Then
            If zd.ZWRoot.Manufacturer_Prod_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = 6 Then Return True Else Return False
        Else
            Return False
        End If
    End Function
    Friend Function IsHomeManageablesTempHumidity(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        ' Uses the same test as the clsZWaveDevice overload, read from CD's top-level fields.
        If CD.Manufacturer_ID = 96 Or CD.Manufacturer_ID = 112 Then
            If CD.Manufacturer_Prod_ID = 1 And CD.Manufacturer_Prod_Type = 6 Then Return True Else Return False
        Else
            Return False
        End If
    End Function

#End Region

#Region "Horstmann"
    ''' <summary>
    ''' Horstmann receiver
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns></returns>
    ''' <remarks>HRT4ASRZW</remarks>
    Friend Shared Function IsHorstmann_HRT4ASRZW_Receiver(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Requires type 3 with ID 1. The transmitter check below uses the swapped pair, type 1
        ' with ID 3, so the two never both match one node.
        If zd.ZWRoot.Manufacturer_ID = 89 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 3 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Horstmann transmitter
    ''' </summary>
    ''' <param name="zd"></param>
    ''' <returns></returns>
    ''' <remarks>HRT4ZW</remarks>
    Friend Shared Function IsHorstmann_HRT4ZW_Transmitter(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 89 Then
            ' Requires type 1 with ID 3 under manufacturer 89.
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 3 Then Return True
        End If
        Return False

    End Function

#End Region

#Region "HSI"

    Friend Shared Function IsHSM100(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Manufacturer 30 or 12 is accepted; both blocks test the same pair, type 2 with ID 1.
        If zd.ZWRoot.Manufacturer_ID = 30 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        If zd.ZWRoot.Manufacturer_ID = 12 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsMIMO(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 132 Then
            ' Accepts one triple, (132, 1123, 517). It is separate from IsFortrezZMIMO, which
            ' requires product ID &H10A.
            If zd.ZWRoot.Manufacturer_Prod_Type = 1123 And zd.ZWRoot.Manufacturer_Prod_ID = 517 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsSchlage(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Accepts every product from manufacturer 108, regardless of type or ID.
        If zd.ZWRoot.Manufacturer_ID = 108 Then Return True
        Return False
    End Function
    Friend Shared Function IsEZMotionPlug(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        ' Tests the same triple (30, 4, 1) as IsHSM200(CD), so for any CD the two functions return
        ' the same value.
        If CD.Manufacturer_ID = 30 Then
            If CD.Manufacturer_Prod_Type = 4 And CD.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsHSM200(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Accepts manufacturer 30 or 12 with type 4 and ID 1.
        If zd.ZWRoot.Manufacturer_ID = 30 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 4 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        If zd.ZWRoot.Manufacturer_ID = 12 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 4 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If

        Return False
    End Function
    Friend Function IsHSM200(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        ' Only manufacturer 30 is accepted here, whereas the clsZWaveDevice overload also takes
        ' 12. A node reporting 12 therefore matches IsHSM200(zd) but not this overload.
        If CD.Manufacturer_ID = 30 Then
            If CD.Manufacturer_Prod_ID = 1 And CD.Manufacturer_Prod_Type = 4 Then Return True
        Else
            Return False
        End If
        Return False
    End Function

    Friend Shared Function IsHSM100(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 30 Then
            ' Takes the product type from CD but the product ID from CD.ZWRoot, so CD.ZWRoot must
            ' be set whenever the manufacturer is 30 or 12.
            If CD.Manufacturer_Prod_Type = 2 And CD.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        If CD.Manufacturer_ID = 12 Then
            If CD.Manufacturer_Prod_Type = 2 And CD.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function

    Friend Shared Function IsHSM100WithoutCCVersion(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        ' The test is True only when the manufacturer is neither 30 nor 12, so either of those two
        ' values passes on.
        If CD.Manufacturer_ID <> 30 And CD.Manufacturer_ID <> 12 Then Return False
        ' Or rejects the node if either the type is not 2 or the ID is not 1. This leaves the same
        ' identity that IsHSM100 accepts.
        If CD.Manufacturer_Prod_Type <> 2 Or CD.Manufacturer_Prod_ID <> 1 Then Return False

        ' Only three exact application-version values qualify, and the equality is exact. For
        ' example, an _App of 1.03 returns False. The last two literals carry the F suffix, which
        ' makes them Single values.
        If CD.Node_Version_Info._App = 1.0 Then Return True
        If CD.Node_Version_Info._App = 1.01F Then Return True
        If CD.Node_Version_Info._App = 1.02F Then Return True

        Return False
    End Function
    Friend Shared Function IsIntermaticPE653(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Requires manufacturer 5, type &H5045 and ID &H653 all together.
        If zd.ZWRoot.Manufacturer_ID = 5 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H5045 And zd.ZWRoot.Manufacturer_Prod_ID = &H653 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsIntermaticPE653(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 5 Then
            If CD.Manufacturer_Prod_Type = &H5045 And CD.Manufacturer_Prod_ID = &H653 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsHSM101(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Accepts manufacturer 30 or 12 with type 2 and ID 2. Only the product ID separates this
        ' check from IsHSM100 (ID 1).
        If zd.ZWRoot.Manufacturer_ID = 30 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 2 Then Return True
        End If
        If zd.ZWRoot.Manufacturer_ID = 12 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 2 And zd.ZWRoot.Manufacturer_Prod_ID = 2 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsHSM101(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 30 Then
            If CD.Manufacturer_Prod_Type = 2 And CD.Manufacturer_Prod_ID = 2 Then Return True
        End If
        If CD.Manufacturer_ID = 12 Then
            If CD.Manufacturer_Prod_Type = 2 And CD.Manufacturer_Prod_ID = 2 Then Return True
        End If
        Return False
    End Function
#End Region

#Region "EverSpring"
    Friend Shared Function IsEverSpringSP103(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Requires type &H101 with ID 1. Manufacturer 96 is also accepted by
        ' IsHomeManageablesTempHumidity, where type 6 keeps the checks apart.
        If zd.ZWRoot.Manufacturer_ID = 96 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = &H101 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsEverSpringSP103(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 96 Then
            If CD.Manufacturer_Prod_Type = &H101 And CD.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsEverSpringST812(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 96 Then
            ' Accepts type 11 with any product ID under manufacturer 96.
            If zd.ZWRoot.Manufacturer_Prod_Type = 11 Then Return True
        End If
        Return False
    End Function
#End Region

#Region "FirstAlert"
    Friend Shared Function IsFirstAlertSmokeCO(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Both checks in this region use manufacturer 312 and type 1, so the product ID (2 here, 1
        ' below) is what separates the two models.
        If zd.ZWRoot.Manufacturer_ID = 312 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 2 Then Return True
        End If
        Return False
    End Function
    Friend Shared Function IsFirstAlertSmoke(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 312 Then
            If zd.ZWRoot.Manufacturer_Prod_Type = 1 And zd.ZWRoot.Manufacturer_Prod_ID = 1 Then Return True
        End If
        Return False
    End Function
#End Region

#Region "Leviton"
    Friend Shared Function IsLevitonWallController(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        If zd.ZWRoot.Manufacturer_ID = 29 Then
            ' Masking with &HFF00 keeps only the high byte of the product type, so each Case
            ' covers 256 types. Example: &H0803 And &HFF00 = &H0800, which returns True. By
            ' contrast, &H0A03 masks to &H0A00, matches no Case, and falls through to the class
            ' test.
            Select Case zd.ZWRoot.Manufacturer_Prod_Type And &HFF00
                Case &H700 : Return True
                Case &H800 : Return True ' 2048
                Case &H900 : Return True
                Case &HD00 : Return True
                Case &H1100 : Return True ' 4352
                Case &H1200 : Return True
                Case &H1300 : Return True
            End Select
            ' This is the fallback for manufacturer-29 nodes outside the listed families: it
            ' returns True only when the class list is present and includes SCENE_CONTROLLER_CONF.
            ' Unlike IsCooperSceneController(zd), it is not wrapped in a Try.
            If zd.ZWRoot.Classes_Present = True Then
                If zd.ZWRoot.CheckClass(Types.SCENE_CONTROLLER_CONF) = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Friend Function IsLevitonWallController(ByRef CD As clsDevicesInfo) As Boolean
        If CD Is Nothing Then Return False
        If CD.Manufacturer_ID = 29 Then

            ' 1792 is &H700 written in decimal, so these seven families are the same as in the
            ' clsZWaveDevice overload.
            Select Case CD.Manufacturer_Prod_Type And &HFF00
                Case 1792
                    Return True
                Case &H800
                    Return True
                Case &H900
                    Return True
                Case &HD00
                    Return True
                Case &H1100
                    Return True
                Case &H1200
                    Return True
                Case &H1300
                    Return True


            End Select
            ' The fallback reads class presence from MyNetwork by CD.Node_ID. Without MyNetwork,
            ' any type outside the listed families yields False.
            If MyNetwork IsNot Nothing Then
                If MyNetwork.Classes_Present(CD.Node_ID) = True Then
                    If CD.CheckClass(Types.SCENE_CONTROLLER_CONF) = True Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#End Region

    Friend Shared Function IsACTZIR000(ByRef zd As clsZWaveDevice) As Boolean
        If zd Is Nothing Then Return False
        ' Accepts manufacturer 1 with type &H4952 and any product ID. Both comparisons are
        ' evaluated, because And does not short-circuit.
        If zd.ZWRoot.Manufacturer_ID = 1 And zd.ZWRoot.Manufacturer_Prod_Type = &H4952 Then Return True
        Return False
    End Function

#End Region

End Class
