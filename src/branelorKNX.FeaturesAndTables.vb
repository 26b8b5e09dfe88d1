' Sets up HomeSeer features for KNX group addresses and keeps the plug-in's table of group
' addresses. Discovery passes a feature's address pairs to DefineFeatureProperties, which
' configures the feature and upserts each pair into the module-level GroupAddressTable by address.
' BuildGATable instead rebuilds a full, sorted table from the extra data stored on every device of
' this interface, reading each device through PullPEDData. The Type and Icons helpers each add
' status controls or status graphics to one feature by its reference, and IsColorPicker recognises
' a six-address colour group. Lookups such as FindDeviceGroupAddress and DPTNameToValue read the
' table and the parallel name and value arrays.
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Logging

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Module branelorKNX

    ''' <summary>
    ''' Recognises a colour light from exactly six address pairs. It counts pairs with a negative
    ''' Action as polled, and counts the Scale100 and Scale360 data types. Only a set with two
    ''' Scale360 pairs, four Scale100 pairs and three polled pairs is treated as a colour picker.
    ''' Any other mix, or a list of a different length, returns False and adds nothing to the
    ''' feature.
    ''' </summary>
    Private Function IsColorPicker(featureRef As Integer, ActionPairs As List(Of KNXGroupAddresPair))
        If ActionPairs.Count = 6 Then
            Dim n360 As Integer = 0
            Dim n100 As Integer = 0
            Dim nPolled As Integer = 0
            Dim i As Integer = 0
            Dim GAT(5) As Hashtable
            For Each ap As KNXGroupAddresPair In ActionPairs
                If ap.Action < 0 Then
                    nPolled += 1
                End If
                If ap.DPT = enumDataPointTypes.OneOctet_Scale100 Then
                    n100 += 1
                End If
                If ap.DPT = enumDataPointTypes.OneOctet_Scale360 Then
                    n360 = n360 + 1
                End If
                ' An Action of 0 is overwritten with the pair's DPT value. This happens for every
                ' pair of a six-pair list, whether or not the colour test below passes.
                If ap.Action = 0 Then
                    ap.Action = ap.DPT
                End If

                ' Each of the six tables holds one group address with a starting value of 0.0, in
                ' the same order as ActionPairs, and the array is handed to PEDAddColor.
                GAT(i) = New Hashtable
                GAT(i).Add(ap.GroupAddress, 0.0)
                i = i + 1
            Next
            If n360 = 2 AndAlso n100 = 4 AndAlso nPolled = 3 Then
                ' SetupHSDevice asks once per colour pair; the feature gets one picker.
                If Not hs.GetStatusControlsByRef(featureRef).Exists(Function(c) c.ControlType = EControlType.ColorPicker) Then ColorPickerType(featureRef)
                hs.UpdatePropertyByRef(featureRef, EProperty.MiscFlag, "Color")
                ' The graphic spans 0 to 16777215, the same range as the picker control, so every
                ' colour value shows the custom colour image.
                hs.AddStatusGraphicToFeature(featureRef, New StatusGraphic(sGraphicPath & "custom-color.png", 0, 16777215.0))
                PEDAddColor(featureRef, GAT)
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Carries out preconfiguration tasks associated with a feature following
    ''' device discovery.
    ''' </summary>
    ''' <param name="deviceRef"></param>
    ''' <param name="ActionPairs"></param>
    Friend Sub DefineFeatureProperties(deviceRef As Integer, ActionPairs As List(Of KNXGroupAddresPair))

        ' The feature is configured before the shared table is touched; the loop below only
        ' updates GroupAddressTable.
        SetupHSDevice(deviceRef, ActionPairs, True, 0)

        For Each ap As KNXGroupAddresPair In ActionPairs
            ' A pair whose address is already present replaces the first entry found with that
            ' address instead of adding a second one. The table therefore keeps one entry per
            ' address, as long as it held no duplicates before.
            Dim r As KNXGroupAddresPair = GroupAddressTable.Find(Function(m As KNXGroupAddresPair)
                                                                     Return ap.GroupAddress = m.GroupAddress
                                                                 End Function)
            If Not r Is Nothing Then
                GroupAddressTable.Remove(r)
            End If
            GroupAddressTable.Add(ap)
        Next

    End Sub

    ''' <summary>
    ''' Adds a dimming slider running from 0 to iRange with a percent suffix; for example, an iRange
    ''' of 100 gives 0 to 100%.
    ''' </summary>
    Friend Sub SliderType(iRef As Integer, iRange As Double)
        Dim sc As New StatusControl(EControlType.ValueRangeSlider)
        sc.IsRange = True
        Dim vr As New ValueRange(0, iRange)
        vr.Prefix = ""
        vr.Suffix = "%"
        sc.ControlUse = EControlUse.Dim
        sc.TargetRange = vr
        hs.AddStatusControlToFeature(iRef, sc)
        sc = Nothing
    End Sub

    Friend Sub TextType(iRef As Integer)
        Dim sc As New StatusControl(EControlType.TextBoxString)
        sc.ControlUse = EControlUse.NotSpecified
        hs.AddStatusControlToFeature(iRef, sc)
        sc = Nothing
    End Sub

    ''' <summary>
    ''' Adds a whole-number entry box whose bounds come from the scale stored with the feature. For
    ''' example, a stored Minimum of "" and Maximum of "50", called with nMin 0 and nMax 255, gives
    ''' a range of 0 to 50 and saves Minimum "0" back.
    ''' </summary>
    Friend Sub NumberType(iRef As Integer, nMin As Double, nMax As Double)

        ' An empty Minimum or Maximum of the scale stored with the feature falls back to nMin or
        ' nMax, and only then is the scale written back.
        Dim KNXsc As KNXScale = PEDGetScale(iRef)
        Dim SetupScale As Boolean = False
        Dim vMin As Double
        Dim vMax As Double

        If KNXsc.Minimum = "" Then
            KNXsc.Minimum = nMin.ToString
            vMin = nMin
            SetupScale = True
        Else
            ' A stored bound is text and is converted to Double here, so it must hold a number.
            vMin = KNXsc.Minimum
        End If
        If KNXsc.Maximum = "" Then
            KNXsc.Maximum = nMax.ToString
            vMax = nMax
            SetupScale = True
        Else
            vMax = KNXsc.Maximum
        End If

        ' The scale is written back only when a bound was filled in, so a scale that is already
        ' complete stays unchanged on repeat calls.
        If SetupScale Then
            PEDAddScale(iRef, KNXsc)
        End If

        Dim sc As New StatusControl(EControlType.TextBoxNumber)
        sc.IsRange = True
        Dim vr As New ValueRange(vMin, vMax)
        vr.Prefix = ""
        vr.Suffix = ""
        ' The range shows no decimal places.
        vr.DecimalPlaces = 0
        sc.TargetRange = vr
        sc.ControlUse = EControlUse.NotSpecified
        hs.AddStatusControlToFeature(iRef, sc)
        sc = Nothing
    End Sub

    ''' <summary>
    ''' Adds a colour picker covering 0 to 16777215, the full 24-bit range. IsColorPicker calls it
    ''' only when the feature has no picker yet.
    ''' </summary>
    Friend Sub ColorPickerType(iRef As Integer)
        Dim sc As New StatusControl(EControlType.ColorPicker)
        sc.IsRange = True
        Dim vr As New ValueRange(0, 16777215.0)
        vr.Prefix = ""
        vr.Suffix = ""
        sc.ControlUse = EControlUse.ColorControl
        sc.TargetRange = vr
        hs.AddStatusControlToFeature(iRef, sc)
        sc = Nothing
    End Sub

    ''' <summary>
    ''' Splits 0 to MaxValue into bands that are each 32/360 of MaxValue wide, with one image per
    ''' band. With MaxValue 360, dMax is 1: a value of 0 shows the blank image, values just above 0
    ''' up to 32 show the first image, and 32.00001 to 64 show the next, continuing up to the band
    ''' from 320.00001 to 359. Exactly 360 shows the full image. With MaxValue 100, the first band
    ''' ends near 8.89.
    ''' </summary>
    Friend Sub LuminanceIcons(iRef As Integer, MaxValue As Integer)
        Dim dMax As Double
        dMax = MaxValue / 360.0
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-00.png", 0, 0)) ' Blank
        ' The small offset of 0.00001 times dMax puts each band's low end just above the previous
        ' band's high end, so no value falls in two bands.
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-6-25.png", (dMax * 0.00001), (dMax * 32)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-18-75.png", (dMax * 32.00001), (dMax * 64)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-25.png", (dMax * 64.00001), (dMax * 96)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-31-25.png", (dMax * 96.00001), (dMax * 128)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-43-75.png", (dMax * 128.00001), (dMax * 160)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-50.png", (dMax * 160.00001), (dMax * 192)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-56-25.png", (dMax * 192.00001), (dMax * 224)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-68-75.png", (dMax * 224.00001), (dMax * 256)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-75.png", (dMax * 256.00001), (dMax * 288)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-81-25.png", (dMax * 288.00001), (dMax * 320)))
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-93-75.png", (dMax * 320.00001), (dMax * 359)))
        ' Only MaxValue itself matches this graphic, as a single-value range.
        hs.AddStatusGraphicToFeature(iRef, New StatusGraphic(sGraphicPath & "luminance-100.png", MaxValue, MaxValue))
    End Sub

    ''' <summary>
    ''' Adds twelve ten-degree thermometer bands covering -90 to 273. It then rewrites every graphic
    ''' on the feature to show the value with one decimal place and a degree suffix.
    ''' </summary>
    Friend Sub TemperatureIcons(ref As Integer)
        '
        ' These command images are populated with the appropriate measurement.
        ' These are "standard" KNX Translator transitions. A user who is unhappy with
        ' this can over-engineer it later
        '
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-00.png", -90, 4.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-10.png", 5, 14.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-20.png", 15, 24.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-30.png", 25, 34.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-40.png", 35, 44.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-50.png", 45, 54.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-60.png", 55, 64.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-70.png", 65, 74.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-80.png", 75, 84.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-90.png", 85, 94.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-100.png", 95, 104.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "Thermometer-110.png", 105, 273))

        ' The graphics are read back so that the loop updates all of them, including any added to
        ' the feature before this call.
        Dim graphics As List(Of StatusGraphic) = hs.GetPropertyByRef(ref, EProperty.StatusGraphics)
        Dim token As Integer = 0
        Dim AdditionalData As New List(Of String)
        For Each sg As StatusGraphic In graphics
            sg.TargetRange.DecimalPlaces = 1
            ' Each graphic's suffix is an additional-data token numbered by its position. The list
            ' built here has one entry per graphic in the same order, so token n resolves to entry
            ' n: a space followed by the degree sign, character 176.
            sg.TargetRange.Suffix = HsFeature.GetAdditionalDataToken(token)
            sg.HasAdditionalData = True
            hs.AddStatusGraphicToFeature(ref, sg)
            AdditionalData.Add(" " & Chr(176))
            token += 1
        Next
        ' The list is saved after the loop, so its length matches the number of tokens handed out.
        hs.UpdatePropertyByRef(ref, EProperty.AdditionalStatusData, AdditionalData)
    End Sub


    ''' <summary>
    ''' Adds eleven ten-percent dimmer bands from 0.1 to 99.99999. Values below 0.1, and 100 itself,
    ''' get no graphic from this method.
    ''' </summary>
    Friend Sub DimmerIcons(ref As Integer)
        '
        ' These command images are populated with the appropriate measurement.
        ' The KNX Translator uses dim-100.gif for the upper range. So for
        ' Dimmers we're going to use these images instead. If users are unhappy
        ' with this they can over-engineer it later
        '
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-00.gif", 0.1, 4.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-10.gif", 5, 14.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-20.gif", 15, 24.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-30.gif", 25, 34.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-40.gif", 35, 44.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-50.gif", 45, 54.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-60.gif", 55, 64.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-70.gif", 65, 74.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-80.gif", 75, 84.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-90.gif", 85, 94.999999))
        hs.AddStatusGraphicToFeature(ref, New StatusGraphic(sGraphicPath & "dim-100.gif", 95, 99.99999))
    End Sub

    ''' <summary>
    ''' Gives each scene number two selectable values: 1 to 64 activate a scene and -1 to -64 learn
    ''' it, so the sign picks the command and the magnitude picks the scene. The pressed image
    ''' covers the positive values and the released image covers the negative ones.
    ''' </summary>
    Friend Sub SceneType(featureRef As Integer)
        '
        ' Create a Scene for each of the 1..64 Activations, plus
        ' each of the 1..64 "Learn" commands, tooo.
        '
        For s As Integer = 1 To 64
            Dim sc As New StatusControl(EControlType.TextSelectList)
            sc.IsRange = False
            sc.TargetValue = s
            sc.Label = "Activate " & s.ToString
            sc.ControlUse = EControlUse.NotSpecified
            hs.AddStatusControlToFeature(featureRef, sc)
        Next
        For s As Integer = 1 To 64
            Dim sc As New StatusControl(EControlType.TextSelectList)
            sc.IsRange = False
            sc.TargetValue = -s
            sc.Label = "Learn " & s.ToString
            sc.ControlUse = EControlUse.NotSpecified
            hs.AddStatusControlToFeature(featureRef, sc)
        Next


        '
        ' Now deal with .. our graphics
        '
        hs.AddStatusGraphicToFeature(featureRef, New StatusGraphic("/images/HomeSeer/status/Scene-Pressed - 1.png", 1, 64))
        hs.AddStatusGraphicToFeature(featureRef, New StatusGraphic("/images/HomeSeer/status/Scene-Released.png", -64, -1))
    End Sub

    ''' <summary>
    ''' Adds seven increase and seven decrease step buttons whose target values are enumActions
    ''' codes. The increase loop counts upward from Step_Increase_7 to Step_Increase_1, so
    ''' Step_Increase_7 is the lower code. Each label is Step_Increase_0 minus the code, which gives
    ''' the step size from 1 to 7.
    ''' </summary>
    Friend Sub StepType(featureRef As Integer)
        '
        ' Create a button for each of the 1..7 Step Increase and
        ' each of the 1..7 Step Decrease commands.
        '
        For s As Integer = enumActions.Step_Increase_7 To enumActions.Step_Increase_1
            Dim sc As New StatusControl(EControlType.TextSelectList)
            sc.IsRange = False
            sc.TargetValue = s
            sc.Label = "Step + " & (enumActions.Step_Increase_0 - s).ToString
            sc.ControlUse = EControlUse.Dim
            hs.AddStatusControlToFeature(featureRef, sc)
        Next
        ' This loop steps down from Step_Decrease_1 to Step_Decrease_7, listing the decreases 1 to
        ' 7 in order.
        For s As Integer = enumActions.Step_Decrease_1 To enumActions.Step_Decrease_7 Step -1
            Dim sc As New StatusControl(EControlType.TextSelectList)
            sc.IsRange = False
            ' The label uses -33000 - s, so a value of -33002 reads "Step - 2".
            sc.TargetValue = s
            sc.Label = "Step - " & (enumActions.Step_Decrease_0 - s).ToString
            sc.ControlUse = EControlUse.NotSpecified
            hs.AddStatusControlToFeature(featureRef, sc)
        Next

        '
        ' Now deal with .. our graphics
        '
        hs.AddStatusGraphicToFeature(featureRef, New StatusGraphic("/images/HomeSeer/status/Scene-Pressed - 1.png", -34007, -34001))
        hs.AddStatusGraphicToFeature(featureRef, New StatusGraphic("/images/HomeSeer/status/Scene-Released.png", -33007, -33001))
    End Sub

    ''' <summary>
    ''' Logs a rejected control request with the device reference, address and value at log level 0.
    ''' </summary>
    Friend Sub InvalidControlValue(dvRef As Integer, AdrLookup As String, ControlValue As Integer)
        WriteLog("branelorKNX ERROR", "SetIOMulti called with invalid parameters, DeviceRef: " & dvRef & " Device: " & AdrLookup & " Value: " & ControlValue, 0, False)
    End Sub

    Friend Function PullPEDData(dvRef As Integer) As List(Of KNXGroupAddresPair)
        '
        ' This function attempts to interrogate the device in highly idiomatic ways to
        ' validate whether devices are members of this interface or not. Unfortunately 
        ' HomeSeer doesn't provide an easy way of discriminating plug-in versus non-plug-in
        ' devices. So sometimes devices will "match" but not be plug-in devices. This function
        ' will quickly sense this and return Nothing.
        '
        Try
            ' Returns the group address pairs stored in the feature's plug-in extra data. It
            ' returns Nothing when the feature is gone, when its type description is empty or too
            ' short, when the description ends with id, when there is no extra data, or when any
            ' step throws.
            Dim hsFeature As HomeSeer.PluginSdk.Devices.HsFeature = hs.GetFeatureByRef(dvRef)
            If hsFeature Is Nothing Then
                WriteLog("branelorKNX ERROR", "Feature Ref " & dvRef.ToString & " appears to no longer exists as a feature so unable to get configured data from PED", 0, False)
                Return Nothing
            Else

                Dim t As TypeInfo = hs.GetPropertyByRef(hsFeature.Ref, EProperty.DeviceType_DEPRECATED)
                If Not t Is Nothing Then
                    If Not t.SubTypeDescription = "" Then
                        ' The description must be longer than IFACE_NAME plus one character, and
                        ' the text after those first IFACE_NAME.Length + 1 characters is compared
                        ' with id. For example, with an interface name of three characters and a
                        ' description of six, the last two characters are compared.
                        If t.SubTypeDescription.Length > (IFACE_NAME.Length + 1) Then
                            ' A match skips the feature, returning Nothing before the extra data
                            ' is read.
                            If Right(t.SubTypeDescription, t.SubTypeDescription.Length - IFACE_NAME.Length - 1) = id.ToString Then
                                Return Nothing
                            End If

                            Dim ped As HomeSeer.PluginSdk.Devices.PlugExtraData = hs.GetPropertyByRef(dvRef, EProperty.PlugExtraData)
                            If ped Is Nothing Then
                                Return Nothing
                            End If
                            Return PEDGet(ped, PEDName)
                        End If
                    End If
                End If

                Return Nothing
            End If
        Catch ex As Exception
            ' Any exception is logged and turned into Nothing, so callers treat a failure the same
            ' way as a feature that does not belong to the plug-in.
            WriteLog("branelorKNX ERROR", Err.Description, 0, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a new table from every device listed for IFACE_NAME, sorts it and returns it. The
    ''' local GroupAddressTable hides the module-level one, so storing the result is left to the
    ''' caller.
    ''' </summary>
    Friend Function BuildGATable() As IList(Of KNXGroupAddresPair)
        '
        ' This function builds the GroupAddressTable from the data stored with each device
        '
        Dim GroupAddressTable As New List(Of KNXGroupAddresPair)
        Dim PEDDataCount As Integer = 0
        Try
            ' GET all devices who's interface is This Plugin's and create the Data Table

            Dim dvArray As List(Of Integer) = hs.GetRefsByInterface(IFACE_NAME, False)
            For Each dvRef As Integer In dvArray

                ' An exception while reading one device stops adding that device's remaining
                ' pairs. Pairs already added stay in the table, and the loop moves on to the next
                ' device.
                Try
                    Dim PEDData As List(Of KNXGroupAddresPair) = PullPEDData(dvRef)
                    If Not PEDData Is Nothing Then
                        For Each ap As KNXGroupAddresPair In PEDData
                            If Not ap Is Nothing Then
                                ' Each stored pair is copied into a new object whose dvRef is set
                                ' from the device being read, so every entry points at the device
                                ' its data came from.
                                Dim r As New KNXGroupAddresPair
                                r.dvRef = dvRef
                                r.Action = ap.Action
                                r.GroupAddress = ap.GroupAddress
                                r.Name = ap.Name
                                r.DPT = ap.DPT
                                r.PollMe = ap.PollMe
                                GroupAddressTable.Add(r)
                                ' After the loops this equals the final table count, and it stays
                                ' 0 when no device has data.
                                PEDDataCount = GroupAddressTable.Count

                            End If
                        Next
                    End If
                Catch ex2 As Exception
                End Try


            Next

        Catch ex As Exception
            ' A failure while listing the devices returns Nothing rather than a partial table.
            Log("Exception in device enumeration: " & ex.Message, ELogType.Error)
            Return Nothing
        End Try

        ' Once all devices are read, the entries are sorted by GroupAddress using its CompareTo.
        GroupAddressTable.Sort(Function(x As KNXGroupAddresPair, y As KNXGroupAddresPair) x.GroupAddress.CompareTo(y.GroupAddress))

        WriteLog("branelorKNX Info", "Plug-in has " & PEDDataCount & " Group Addresses configured", 0, False)
        Return GroupAddressTable
    End Function

    ''' <summary>
    ''' Given the text representing a datapoint type, return the associated enumeration value.
    ''' </summary>
    ''' <param name="sDPTname"></param>
    ''' <returns></returns>
    Friend Function DPTNameToValue(sDPTname As String) As enumDataPointTypes

        ' Walks DPTnames and DPTvalues as parallel arrays. The first name equal to sDPTname
        ' returns the value at the same index, and no match returns Not_Set.
        Dim i As Integer = 0
        For Each s As Object In DPTnames
            If s = sDPTname Then
                Return DPTvalues(i)
            End If
            i += 1
        Next

        Return enumDataPointTypes.Not_Set

    End Function

    ''' <summary>
    ''' Builds display-name and value pairs for the data point type list. Underscores in the name
    ''' become spaces, and the value's last three digits are split off with a dot, so a value of
    ''' 9001 shows as (9.001) while the pair's value is the text "9001". A value under 100 would ask
    ''' Left for a negative length, which throws; the error is then logged and the whole list comes
    ''' back as Nothing.
    ''' </summary>
    Friend Function BuildDPTList() As List(Of KeyValuePair(Of String, String))

        Try
            Dim lp As New List(Of KeyValuePair(Of String, String))
            Dim i As Integer = 0
            For Each s In DPTnames
                Dim val As String = DPTvalues(i)
                Dim nval As Integer = DPTvalues(i)
                Dim sv As String = nval.ToString
                Dim tname = s.Replace("_", " ") & " (" & Left(sv, sv.Length - 3) & "." & Right(sv, 3) & ")"
                Dim ip As New KeyValuePair(Of String, String)(tname, val)
                lp.Add(ip)
                i += 1
            Next
            Return lp
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", ex.Message, 0, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Pairs each Actionnames entry, with underscores turned into spaces, with the Actionvalues
    ''' entry at the same index as text. Any exception, such as Actionvalues being shorter than
    ''' Actionnames, is logged and returns Nothing.
    ''' </summary>
    Friend Function BuildActionPairList() As List(Of KeyValuePair(Of String, String))

        Try
            Dim lp As New List(Of KeyValuePair(Of String, String))
            Dim i As Integer = 0
            For Each s In Actionnames
                Dim tname = s.Replace("_", " ")
                Dim val As String = Actionvalues(i)
                Dim ip As New KeyValuePair(Of String, String)(tname, val)
                lp.Add(ip)
                i += 1
            Next
            Return lp
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", ex.Message, 0, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the group address of the first table entry for dvRef whose Action, ignoring its
    ''' sign, equals Action, so a negative (polled) Action still matches. When nothing matches, it
    ''' logs an error, or a level 3 debug message when Polling is set, and returns an empty string.
    ''' </summary>
    Friend Function FindDeviceGroupAddress(dvRef As Integer, Action As enumKNXActions, Optional Polling As Boolean = False) As String
        Dim ap As List(Of KNXGroupAddresPair) = GroupAddressTable.FindAll(Function(m As KNXGroupAddresPair)
                                                                              Return dvRef = m.dvRef
                                                                          End Function)
        For Each r As KNXGroupAddresPair In ap
            If Math.Abs(r.Action) = Action Then
                Return r.GroupAddress
            End If
        Next
        If Not Polling Then
            WriteLog("branelorKNX ERROR", "Action: " & Action & " not found for device: " & dvRef, 0, False)
        Else
            WriteLog("branelorKNX DEBUG", "No Group Address enabled for Polling on device: " & dvRef, 3, False)
        End If
        Return ""
    End Function

End Module
