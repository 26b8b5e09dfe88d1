' Connects HomeSeer devices to a KNX bus: it shows and saves each device's group-address/action
' pairs, turns HomeSeer control events into KNX telegrams, and handles start-up, shutdown, polling
' and web-page requests. ConfigFeature builds the settings page from the pairs kept in each
' feature's plug extra data. OnDeviceConfigChange reads the edited views back by the first three
' letters of their ids, checks them, stores them and adds or removes the poll button. SetIOMulti
' sends each event to SetIOMultiOne, which reads the data point types from the device's subtype
' description and takes a colour, typed or fallback send path. UpdateStatusNow polls through the
' shared GroupAddressTable, and the web entry points all go to the single ConfigPage.
Imports System.Text

Imports Knx.Falcon
Imports Knx.Bus.Common
Imports Knx.Bus.Common.Configuration
Imports Knx.Falcon.Sdk

Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging

Public Class plugin

    ''' <summary>
    ''' The page name is passed to the web_config constructor, so ConfigPage serves requests under
    ''' this name.
    ''' </summary>
    Dim sConfigPage As String = "branelorKNX_Config"
    Dim ConfigPage As New web_config(sConfigPage)

    ''' <summary>
    ''' Holds the page object from the latest SelectPage call; it is typed Object, so its
    ''' postBackProc and GetPagePlugin calls are late-bound.
    ''' </summary>
    Dim WebPage As Object

    Dim actions As New classes.hsCollection
    Dim action As New classes.action
    Dim triggers As New classes.hsCollection
    Dim trigger As New classes.trigger
    Dim Commands As New classes.hsCollection

    Const Pagename = "Events"


    ''' <summary>
    ''' Maps a page element name to the newest value queued for it; AjaxReturn turns the whole map
    ''' into the reply text.
    ''' </summary>
    Private AjaxUpdateList As Dictionary(Of String, String)

    ''' <summary>
    ''' Removing the key before adding it makes a second update for the same element replace the
    ''' first instead of raising a duplicate-key exception.
    ''' </summary>
    Private Sub AjaxUpdate(ByVal sElementName As String, ByVal sValue As String)
        If AjaxUpdateList.ContainsKey(sElementName) = True Then
            AjaxUpdateList.Remove(sElementName)
        End If
        AjaxUpdateList.Add(sElementName, sValue)


    End Sub

    ''' <summary>
    ''' Writes the queued updates as one flat JSON array in which keys and values alternate. For
    ''' example {a:"1", b:"x""y"} gives ["a","1","b","x\"y"], with embedded quotes escaped. An empty
    ''' map gives an empty string, not "[]".
    ''' </summary>
    Private Function AjaxReturn() As String
        Dim sB As New StringBuilder
        Dim first As Boolean = True
        For Each kv As KeyValuePair(Of String, String) In AjaxUpdateList
            If first = True Then
                sB.Append("[")
                first = False
            Else
                sB.Append(",")
            End If
            sB.Append("""")
            sB.Append(kv.Key)
            sB.Append("""")
            sB.Append(",")
            sB.Append("""")
            sB.Append(Replace(kv.Value, """", "\"""))
            sB.Append("""")
        Next

        ' The closing bracket is only added when an opening one was written, which keeps the empty
        ' case as "".
        If first = False Then sB.Append("]")

        AjaxReturn = sB.ToString

    End Function
#Region "Device Features"

    ''' <summary>
    ''' Returns one JSON settings page holding a block of views for every feature of the device, or
    ''' an empty string when the device has no feature list or any step throws.
    ''' </summary>
    Public Function ConfigFeature(ByVal refDevice As Integer, user As String, userRights As Integer, newDevice As Boolean) As String

        Dim dev As HomeSeer.PluginSdk.Devices.HsDevice = hs.GetDeviceWithFeaturesByRef(refDevice)

        Dim sPageName As String = "deviceconfig"
        Try
            Dim fd As HomeSeer.Jui.Views.Page = PageFactory.CreateDeviceConfigPage(sPageName, "Device Settings").Page

            Dim colFeatures As List(Of Integer) = GetFeatureList(refDevice)

            ' An empty string here tells the caller there is nothing to configure.
            If colFeatures Is Nothing Then Return ""

            For Each fRef As Integer In colFeatures
                Dim PlugExtraData As PlugExtraData = hs.GetPropertyByRef(fRef, EProperty.PlugExtraData)

                '**************************************************************************************************
                'This section gets a list of the Plugin Defined Actions for this specific Feature. Store in colDevicePairs
                '**************************************************************************************************
                Dim colDevicePairs As List(Of KNXGroupAddresPair) = PEDGet(PlugExtraData, PEDName)

                ' A feature with no stored pairs still gets one placeholder pair so the page
                ' always shows an editable row for it.
                If colDevicePairs Is Nothing OrElse colDevicePairs.Count = 0 Then
                    Dim nPair As New KNXGroupAddresPair
                    nPair.dvRef = fRef
                    nPair.Name = "New Feature"
                    nPair.Action = enumActions.Set
                    nPair.DPT = enumDataPointTypes.Not_Set
                    colDevicePairs = New List(Of KNXGroupAddresPair)
                    colDevicePairs.Add(nPair)
                End If
                '*********************************************************
                'This section builds the Actual Webview for each of the GroupAddress-Action pairs
                '*********************************************************
                Dim cnt = 0
                ' Each pair's position (cnt) goes into its views, and OnDeviceConfigChange uses
                ' that position to match values to pairs.
                Dim colView As New List(Of ViewGroup)
                For Each dp As KNXGroupAddresPair In colDevicePairs
                    colView.Add(BuildSingleActionPair(dp, cnt, fRef))
                    cnt = cnt + 1
                Next dp

                ' An extra blank pair at the next index is always appended, so the user can add a
                ' new group address to the feature.
                Dim npair2 As New KNXGroupAddresPair
                npair2.Action = enumActions.Set
                npair2.DPT = enumDataPointTypes.Not_Set
                npair2.Name = " New Group Address"
                npair2.GroupAddress = ""
                npair2.dvRef = fRef
                npair2.PollMe = False
                colView.Add(BuildSingleActionPair(npair2, cnt, fRef))
                fd.AddViews(colView)
            Next fRef

            ' A feature whose views fail to build sends control to the Catch, so the whole page
            ' comes back empty rather than partly built.
            Return fd.ToJsonString

        Catch ex As Exception
            WriteLog("branelorKNX ERROR", ex.Message, 0, False)

        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Reads every edited view into colData, keyed by view id. It then rebuilds, checks and stores
    ''' the pairs of each feature and keeps the poll button in line with them. Any failure is logged
    ''' and raised as a ConfigDeviceException.
    ''' </summary>
    Function OnDeviceConfigChange(configPage As HomeSeer.Jui.Views.Page, Ref As Integer) As Boolean

        Dim colFeatures As List(Of Integer) = GetFeatureList(Ref)
        Dim colData As New Dictionary(Of String, String)
        For Each viewId As String In configPage.ViewIds

            ' Ids shorter than three characters cannot carry a prefix and are ignored.
            If viewId.Length > 2 Then
                Dim viewIdPrefix = viewId.Substring(0, 3)
                Select Case viewIdPrefix
                    Case "Act"
                        Dim cb As SelectListView = configPage.GetViewById(viewId)
                        colData.Add(viewId, cb.Selection.ToString)

                    Case "Gro"
                        Dim cb As SelectListView = configPage.GetViewById(viewId)
                        Dim selIndex As Integer = cb.Selection
                        Dim cnt = 0
                        ' The select list stores only a position, so it is turned into the
                        ' GroupAddress key found at that position in GAXMLDictionary.Keys. The
                        ' list options must therefore be in that same key order. A position past
                        ' the last key adds nothing for this view.
                        For Each entry As String In GAXMLDictionary.Keys
                            If selIndex = cnt Then
                                colData.Add(viewId, entry)
                                Exit For
                            End If
                            cnt = cnt + 1
                        Next

                    Case "Pol"
                        Dim tv As ToggleView = configPage.GetViewById(viewId)
                        colData.Add(viewId, tv.IsEnabled.ToString)

                    Case "Min"
                        Dim iv As InputView = configPage.GetViewById(viewId)
                        colData.Add(viewId, iv.GetStringValue)

                    Case "Max"
                        Dim iv As InputView = configPage.GetViewById(viewId)
                        colData.Add(viewId, iv.GetStringValue)

                    Case "Del"
                        Dim tv As ToggleView = configPage.GetViewById(viewId)
                        colData.Add(viewId, tv.IsEnabled.ToString)
                End Select

            End If
        Next

        ' Features are processed one at a time, so a check that fails on a later feature stops the
        ' loop after earlier features have already been saved.
        Try

            For Each fRef As Integer In colFeatures
                Dim colDevicePairs As List(Of KNXGroupAddresPair) = ExtractActionPairs(fRef, colData)

                ' Pairs are compared with ActionPairGAComparer, so two pairs that the comparer
                ' treats as equal make the saved set invalid. For example, three pairs that give
                ' only two distinct items are rejected.
                Dim colDeDupePairs As IEnumerable(Of KNXGroupAddresPair) = colDevicePairs.Distinct(New ActionPairGAComparer)
                If colDeDupePairs.Count <> colDevicePairs.Count Then
                    Throw New ConfigDeviceException("Duplicate GroupAddress entries exist")

                End If

                Dim pollFound As Boolean = False
                Dim pollCount As Integer = 0
                For Each obj As KNXGroupAddresPair In colDevicePairs
                    If obj.PollMe = True Then
                        pollFound = True
                        pollCount = pollCount + 1
                    End If
                Next
                ' A feature can have at most one polled address, because UpdateStatusNow polls
                ' only the first PollMe pair it finds.
                If pollCount > 1 Then
                    Throw New ConfigDeviceException("Polling can only be setup on one GroupAddress entry per device")

                End If

                DefineFeatureProperties(Ref, colDevicePairs)

                '**************************************************************************************************
                'This section sets up the plugin extra data fields for the actualy device being interfaced with
                '**************************************************************************************************
                Dim DeviceExtraData As PlugExtraData = hs.GetPropertyByRef(fRef, EProperty.PlugExtraData)
                ' The pairs are written into the feature's plug extra data and then saved back
                ' with UpdatePropertyByRef; without that second call the change would not be kept.
                PEDAdd(DeviceExtraData, PEDName, colDevicePairs)

                hs.UpdatePropertyByRef(fRef, EProperty.PlugExtraData, DeviceExtraData)

                ' The poll button is the control whose own value (not a range) is -99003, the
                ' value SetIOMultiOne treats as a poll request.
                Dim sCC = hs.GetStatusControlsByRef(fRef).Find(Function(c) Not c.IsRange AndAlso c.TargetValue = enumActions.Poll)
                ' When polling is turned on, a Poll button is added only if the feature does not
                ' already have one, so saving again does not add a duplicate.
                If pollFound Then
                    If sCC Is Nothing Then
                        Dim sc As New StatusControl(EControlType.Button)
                        sc.ControlUse = EControlUse.NotSpecified
                        sc.TargetValue = enumActions.Poll
                        sc.Label = enumActions.Poll.ToString
                        hs.AddStatusControlToFeature(fRef, sc)

                    End If
                Else
                    ' When polling is turned off, the feature's status controls are cleared
                    ' through ClearStatusControlsByRef, not just the poll button.
                    If sCC IsNot Nothing Then
                        hs.ClearStatusControlsByRef(fRef)
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "OnDeviceConfigChange Ref" + Ref.ToString + " " + ex.Message, 0, False)
            ' Errors are rewrapped so the settings page gets the message. This includes the
            ' duplicate and polling checks raised above.
            Throw New ConfigDeviceException(ex.Message)
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Controls are applied one by one in list order, and each gets its own send attempt.
    ''' </summary>
    Sub SetIOMulti(colSend As List(Of HomeSeer.PluginSdk.Devices.Controls.ControlEvent))
        For Each CC As ControlEvent In colSend
            SetIOMultiOne(CC)
        Next
    End Sub

    ''' <summary>
    ''' Turns one control event into KNX sends. It uses the device's semicolon-separated data point
    ''' types from its subtype description: the colour path first, then a typed pass, then a
    ''' fallback pass over the positive types. The first send ends the method.
    ''' </summary>
    Private Sub SetIOMultiOne(CC As HomeSeer.PluginSdk.Devices.Controls.ControlEvent)
        Dim ControlValue As Double
        Dim GroupAddress As String = ""
        Dim device_ref As Integer = CC.TargetRef

        ' CInt rounds the value to a whole number (2.5 becomes 2). The numeric cases further down
        ' send CC.ControlValue, so fractional values still reach them.
        ControlValue = CInt(CC.ControlValue)

        Dim typeInfo As TypeInfo = hs.GetPropertyByRef(device_ref, EProperty.DeviceType)
        ' The interface name and the one character after it are removed, and the rest is split on
        ' ";". For example, a remainder of "5;-7" gives {"5","-7"}.
        Dim dptString = typeInfo.SubTypeDescription.Substring(utils.IFACE_NAME.Length() + 1)
        Dim dpts() As String = Split(dptString, ";", , CompareMethod.Binary)
        ' Six types together with six colour tables mark a colour device. Without the tables, the
        ' event continues to the normal paths.
        If dpts.Length = 6 Then
            Dim colorTables = PEDGetColor(device_ref)
            If colorTables IsNot Nothing AndAlso colorTables.Length = 6 Then
                Dim GArr(2) As String
                Dim DPTArr(2) As enumDataPointTypes
                Dim cnt = 0
                For indx As Integer = 0 To 5
                    Dim dataType = CInt(dpts(indx))
                    ' Negative entries are skipped here. The color path needs exactly three
                    ' non-negative types, which receive hue, saturation and brightness in the
                    ' order found, each on the address its colour table holds (saturation and
                    ' brightness share a DPT).
                    If dataType < 0 Then
                        Continue For
                    End If
                    ' The first key of the colour table at the same index is used as the group
                    ' address for that channel.
                    GArr(cnt) = colorTables(indx).Keys.Cast(Of String)().First()
                    DPTArr(cnt) = dataType
                    cnt += 1

                Next
                ' ControlString holds the RGB text, and the three rounded HSB numbers are sent in
                ' the order the addresses were collected.
                If cnt = 3 Then
                    Dim arrHSB() As Double = RgbToHSB(CC.ControlString)
                    For ind2 As Integer = 0 To 2

                        EncodeAndSend(GArr(ind2), CInt(arrHSB(ind2)), DPTArr(ind2))
                    Next
                Else
                    WriteLog("branelorKNX ERROR", "Unable to Find H, S and B Group Addresses for color control of device " + device_ref.ToString, 0, False)
                End If
                ' A colour device stops here even when sending was not possible, so the colour
                ' event never reaches the typed paths.
                Return
            End If

        End If

        ' The first pass handles connection commands, polls and the typed value checks. Each type
        ' looks up its address with the absolute value, so negative types can still be polled but
        ' are never sent values here.
        For Each dtp As String In dpts
            If Not (IsNumeric(dtp)) Then
                Console.WriteLine("SetioMulti Invalid DeviceType/DPT " + dtp)
                Continue For
            End If

            Dim dataType = CInt(dtp)
            ' The root type only handles Connect and Disconnect. It returns either way, so no
            ' other type in the list is tried.
            If dataType = enumDataPointTypes.KNX_Root Then
                If CC.ControlValue = enumActions.Connect Then
                    KNXSetupConnection()
                ElseIf CC.ControlValue = enumActions.Disconnect Then
                    KNXCloseConnection()
                End If
                Return
            End If
            Dim dpt As enumDataPointTypes = dataType


            GroupAddress = branelorKNX.FindDeviceGroupAddress(device_ref, Math.Abs(dataType), False)
            If GroupAddress = "" Then

                Continue For
            End If

            ' A poll request goes to the first type that has a group address, whatever its data
            ' point type.
            If ControlValue = enumActions.Poll Then
                KNXPollDevice(GroupAddress, False)
                Return
            End If

            If dataType > 0 Then
                Select Case dataType
                    Case enumDataPointTypes.Switch, enumDataPointTypes.Boolean,
                     enumDataPointTypes.Enable, enumDataPointTypes.Ramp, enumDataPointTypes.Alarm,
                     enumDataPointTypes.Binary, enumDataPointTypes.Step, enumDataPointTypes.UpDown,
                     enumDataPointTypes.OpenClose, enumDataPointTypes.Trigger,
                     enumDataPointTypes.Occupancy, enumDataPointTypes.WindowDoor, enumDataPointTypes.SceneAB,
                     enumDataPointTypes.ShutterBlinds, enumDataPointTypes.HeatCool
                        ' Only the On, Off and Toggle values are accepted; any other value leaves
                        ' the Select so the next type can be tried.
                        If ControlValue = enumActions.Binary_Off OrElse ControlValue = enumActions.Binary_On Then
                            branelorKNX.EncodeAndSend(GroupAddress, ControlValue, dpt)
                            Return
                        ElseIf ControlValue = enumActions.Binary_Toggle Then
                            ' For a toggle, a current value of 0 or -11002 sends On, and anything
                            ' else sends Off.
                            Dim NewVal = CInt(hs.GetPropertyByRef(device_ref, EProperty.Value))
                            If NewVal = 0 OrElse NewVal = enumActions.Binary_Off Then
                                NewVal = enumActions.Binary_On
                            Else
                                NewVal = enumActions.Binary_Off
                            End If
                            branelorKNX.EncodeAndSend(GroupAddress, NewVal, dpt)
                            Return
                        End If
                    Case enumDataPointTypes.Switch_Control, enumDataPointTypes.Boolean_Control, enumDataPointTypes.Enable_Control,
                         enumDataPointTypes.Ramp_Control, enumDataPointTypes.Alarm_Control, enumDataPointTypes.Binary_Control,
                         enumDataPointTypes.Step_Control
                        ' This accepts the values from Control_Toggle up to Control_On. Toggle
                        ' reads the current value: 0 or Control_Off sends Control_On, and anything
                        ' else sends Control_Off.
                        If ControlValue <= enumActions.Control_On AndAlso ControlValue >= enumActions.Control_Toggle Then
                            Dim NewVal As Integer
                            If ControlValue = enumActions.Control_On Then
                                NewVal = enumActions.Control_On
                            ElseIf ControlValue = enumActions.Control_Off Then
                                NewVal = enumActions.Control_Off
                            ElseIf ControlValue = enumActions.Control_Toggle Then
                                NewVal = CInt(hs.GetPropertyByRef(device_ref, EProperty.Value))
                                If NewVal = 0 OrElse NewVal = enumActions.Control_Off Then
                                    NewVal = enumActions.Control_On
                                Else
                                    NewVal = enumActions.Control_Off
                                End If
                            End If
                            branelorKNX.EncodeAndSend(GroupAddress, NewVal, dpt)
                            Return
                        End If

                    Case enumDataPointTypes.Dimming_Step, enumDataPointTypes.Blinds_Step
                        ' Only values inside the Step_Increase_7 to Step_Decrease_0 range are
                        ' sent, and they are passed on unchanged.
                        If ControlValue >= enumActions.Step_Increase_7 AndAlso ControlValue <= enumActions.Step_Decrease_0 Then
                            branelorKNX.EncodeAndSend(GroupAddress, ControlValue, dpt)
                            Return
                        End If

                    Case enumDataPointTypes.OneOctet_Building_Mode
                        If ControlValue = enumActions.BuildingMode_InUse OrElse ControlValue = enumActions.BuildingMode_NotUsed OrElse ControlValue = enumActions.BuildingMode_Protection Then
                            branelorKNX.EncodeAndSend(GroupAddress, ControlValue, dpt)
                            Return
                        End If
                    Case enumDataPointTypes.OneOctet_Occupancy_Mode
                        If ControlValue = enumActions.OccupancyMode_Occupied OrElse ControlValue = enumActions.OccupancyMode_Standby OrElse ControlValue = enumActions.OccupancyMode_NotOccupied Then
                            branelorKNX.EncodeAndSend(GroupAddress, ControlValue, dpt)
                            Return
                        End If


                    Case enumDataPointTypes.OneOctet_HVAC_Mode
                        ' Next lowers the current value by one and Previous raises it by one. A
                        ' direct mode value is used as it is.
                        If ControlValue <= enumActions.TStatMode_Next AndAlso ControlValue >= enumActions.TStatMode_Building_Protection Then
                            Dim newvalue As Integer = -1
                            Dim currentValue As Integer = CInt(hs.GetPropertyByRef(CC.TargetRef, EProperty.Value))
                            Select Case ControlValue
                                Case enumActions.TStatMode_Next
                                    newvalue = currentValue - 1
                                Case enumActions.TStatMode_Previous
                                    newvalue = currentValue + 1

                                Case Else
                                    newvalue = CInt(ControlValue)
                            End Select
                            ' The result is clamped to the range from
                            ' TStatMode_Building_Protection to TStatMode_Auto, so stepping past
                            ' either end sends the end value again.
                            If newvalue > enumActions.TStatMode_Auto Then newvalue = enumActions.TStatMode_Auto
                            If newvalue < enumActions.TStatMode_Building_Protection Then newvalue = enumActions.TStatMode_Building_Protection
                            branelorKNX.EncodeAndSend(GroupAddress, newvalue, dpt)
                            Return
                        End If


                    ' The numeric types send the unrounded value and leave range handling to
                    ' EncodeAndSend.
                    Case enumDataPointTypes.OneOctet_Scale100, enumDataPointTypes.OneOctet_Scale360, enumDataPointTypes.OneOctet_Scale255, enumDataPointTypes.OneOctet_Unscaled
                        branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                        Return
                    Case enumDataPointTypes.OneOctet_Signed_Percent, enumDataPointTypes.OneOctet_StatusWithMode
                        branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                        Return
                    Case enumDataPointTypes.TwoOctet_Unsigned
                        branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                        Return

                    Case enumDataPointTypes.TwoOctet_Signed
                        branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                        Return

                    Case enumDataPointTypes.FourOctet_Unsigned
                        branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                        Return

                    Case enumDataPointTypes.FourOctet_Signed
                        branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                        Return

                    ' Any type in this numeric range also sends the raw value.
                    Case 14000 To 14079
                        branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                        Return

                    Case Else


                End Select


            End If


        Next


        ' The fallback pass takes the first positive type that has a group address. Its Case Else
        ' sends any value, so this pass ends the method unless a scene value is out of range.
        For Each dataType As String In dpts
            If Not (IsNumeric(dataType)) Then Continue For
            Dim dpt As enumDataPointTypes = CInt(dataType)
            If dpt > 0 Then
                GroupAddress = branelorKNX.FindDeviceGroupAddress(device_ref, CInt(dataType), False)
                If Not GroupAddress = "" Then
                    Select Case dpt
                        ' Text types send the value first and then the text the user gave.
                        Case 4001, 4002, 16000, 16001
                            branelorKNX.EncodeAndSend(GroupAddress, ControlValue, dpt)
                            branelorKNX.EncodeAndSendText(GroupAddress, CC.ControlString, dpt)
                            Return
                        Case 17001
                            ' Scene numbers 1 to 64 are encoded with the flag True, and -1 to -64
                            ' with the flag False. Values outside both ranges go on to the next
                            ' type.
                            If ControlValue >= 1 AndAlso ControlValue <= 64 Then
                                KNXSendByte(GroupAddress, branelorKNX.EncodeSceneValue(ControlValue, True), Knx.Bus.Common.Priority.Low)
                                Return
                            ElseIf ControlValue >= -64 AndAlso ControlValue <= -1 Then
                                KNXSendByte(GroupAddress, branelorKNX.EncodeSceneValue(ControlValue, False), Knx.Bus.Common.Priority.Low)
                                Return
                            End If

                        Case 18001
                            If ControlValue >= 1 AndAlso ControlValue <= 64 Then
                                KNXSendByte(GroupAddress, branelorKNX.EncodeSceneValue(ControlValue, True), Knx.Bus.Common.Priority.Low)
                                Return
                            ElseIf ControlValue >= -64 AndAlso ControlValue <= -1 Then
                                KNXSendByte(GroupAddress, branelorKNX.EncodeSceneValue(ControlValue, False), Knx.Bus.Common.Priority.Low)
                                Return
                            End If

                        Case Else
                            branelorKNX.EncodeAndSend(GroupAddress, CC.ControlValue, dpt)
                            Return
                    End Select
                End If
            End If
        Next

        ' This is reached only when no type led to a send.
        WriteLog("branelorKNX ERROR", "Unable to Find Command " + ControlValue.ToString + " for device " + device_ref.ToString, 0, False)

    End Sub

    ''' <summary>
    ''' Converts RGB text to hue 0–360, saturation 0–100 and brightness 0–100, all rounded. For
    ''' example, "FF8000" gives max about 1, min 0 and hue 0.502/6×360, so the result is
    ''' {30,100,100}.
    ''' </summary>
    Private Function RgbToHSB(ByVal sRGB As String) As Double()

        Dim rgbStrLength As Integer = sRGB.Length
        Dim RedInt As Integer
        Dim GreenInt As Integer
        Dim BlueInt As Integer
        ' Only the last six characters are read as hexadecimal, so a leading "#" is ignored. Text
        ' shorter than six characters counts as black, {0,0,0}.
        If rgbStrLength >= 6 Then

            RedInt = Convert.ToInt32(sRGB.Substring(rgbStrLength - 6, 2), 16)
            GreenInt = Convert.ToInt32(sRGB.Substring(rgbStrLength - 4, 2), 16)
            BlueInt = Convert.ToInt32(sRGB.Substring(rgbStrLength - 2, 2), 16)
        Else
            RedInt = 0
            GreenInt = 0
            BlueInt = 0

        End If

        Dim red As Double = RedInt * 0.0039215686      'c.R / 255;
        Dim green As Double = GreenInt * 0.0039215686  '/ 255;
        Dim blue As Double = BlueInt * 0.0039215686    '/ 255;

        Dim max As Double
        If red < green Then max = green Else max = red
        If blue > max Then max = blue

        Dim min As Double
        If red < green Then min = red Else min = green
        If blue < min Then min = blue

        Dim chroma As Double = max - min

        Dim hue As Double = 0
        Dim lightness As Double = max
        ' Saturation is always in range [0.0 - 1.0] so need to convert it to [0 - 100]
        Dim saturation As Double
        ' Black (max 0) would divide by zero, so its saturation is set to 0.
        If lightness = 0 Then saturation = 0 Else saturation = chroma / lightness * 100
        lightness = lightness * 100
        ' Grey has zero chroma, so its hue stays 0. When red is the largest, adding 6 keeps the
        ' hue from going negative.
        If Not chroma = 0 Then
            If red = max Then
                hue = (green - blue) / chroma
                If green < blue Then hue += 6
            ElseIf green = max Then
                hue = (blue - red) / chroma + 2
            Else
                hue = (red - green) / chroma + 4
            End If
            ' Normalize
            hue = hue / 6 * 360
        End If

        Return New Double() {
            Math.Round(hue),
            Math.Round(saturation),
            Math.Round(lightness)
        }
    End Function

#Region "Initialization"
    ''' <summary>
    ''' Registers the Config and Doc pages, starts the standard plug-in and then the KNX side, and
    ''' returns an empty string on success or the first fatal message.
    ''' </summary>
    Public Function InitIO() As String
        Dim msg As String = ""
        ' Stage records how far start-up got, so a caught exception reports it, for example
        ' "Progress=3 …" for a failure inside IniPlugIn.
        Dim stage As String = "1"
        Try


            hs.RegisterFeaturePage(utils.IFACE_NAME, "KNX.html", "Config")
            stage = "2"
            hs.RegisterFeaturePage(utils.IFACE_NAME, "branelorKNX.pdf", "Doc")
            stage = "3"
            msg = branelorStd.IniPlugIn()     '' Startup the Homeseer Standard Plug-In
            stage = "4"
            If msg <> "" Then
                WriteLog("branelorKNX ERROR", msg, 0, False)
                Return msg
            End If
            '   Startup this Specific Interface
            stage = "5"
            msg = ReadXML()
            ' Without knx.xml the plug-in still starts, with no group addresses to offer.
            If msg <> "" Then WriteLog("branelorKNX ERROR", msg, 0, False)

            stage = "7"
            msg = branelorInit()
            If msg <> "" Then
                WriteLog("branelorKNX ERROR", msg, 0, False)
                Return msg
            End If
            stage = "6"
            Return msg

        Catch ex As Exception
            ' After an exception, the stage message is both logged and returned.
            msg = "Progress=" & stage & " " & ex.Message
            WriteLog("branelorKNX ERROR", msg, 0, True)

        End Try

        Return msg
    End Function

    Public Sub ShutdownIO()
        Try
            ' Errors from branelorShutdown are swallowed, so bShutDown is always set.
            Try
                branelorShutdown()    ' Stop the generalized stuff
            Catch
            End Try

            bShutDown = True
        Catch ex As Exception
            Log("Error ending " & IFACE_NAME & " Plug-In", ELogType.Warning)
        End Try
    End Sub
#End Region
#Region "Poll Devices"

    ''' <summary>
    ''' Polls the first PollMe pair found in GroupAddressTable for the given reference and returns
    ''' its result. It returns Ignore when no pair for that reference is polled.
    ''' </summary>
    Public Function UpdateStatusNow(devOrFeatRef As Integer) As EPollResponse
        Dim colFeatures As List(Of KNXGroupAddresPair) = GroupAddressTable.FindAll(Function(x) x.dvRef = devOrFeatRef)

        For Each fpair As KNXGroupAddresPair In colFeatures
            If fpair.PollMe Then
                ' The flag True is passed here, while the poll button in SetIOMultiOne passes
                ' False.
                Return KNXPollDevice(fpair.GroupAddress, True)
            End If
        Next

        Return EPollResponse.Ignore
    End Function


#End Region

#Region "WebPage"
    ''' <summary>
    ''' Every page name leads to the one ConfigPage.
    ''' </summary>
    Private Function SelectPage(ByVal pageName As String) As Object

        Return ConfigPage

    End Function

    ''' <summary>
    ''' Post-backs from any page are handled by ConfigPage through the late-bound WebPage.
    ''' </summary>
    Function postBackProc(
    page As String, data As String, user As String, userRights As Integer) As String
        WebPage = SelectPage(page)

        Return WebPage.postBackProc(page, data, user, userRights)
    End Function

    ''' <summary>
    ''' Page requests are also handed to ConfigPage, along with the query string.
    ''' </summary>
    Function GetPagePlugin(
        ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, queryString As Dictionary(Of String, String)) As String
        WebPage = SelectPage(pageName)

        Return WebPage.GetPagePlugin(pageName, user, userRights, queryString)

    End Function


#End Region

End Class
