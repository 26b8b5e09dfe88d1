' Decodes KNX group telegrams arriving from the bus and writes the results into HomeSeer features.
' The bus event handlers log each telegram and pass its value and group address string to
' UpdateHSDevice. UpdateHSDevice finds the mapping in GroupAddressTable and checks the feature's
' device type string. It then decodes the raw bytes according to the mapped data point type and
' stores a numeric value, a text value, or both. Colour components go through StoreColor, which
' keeps per-feature tables via PEDGetColor and PEDAddColor and merges three components with
' HSBtoRGB. Connection status changes are written to the _CurrentKNXRoot feature as an integer.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports Knx.Bus.Common.Configuration
Imports Knx.Bus.Common
Imports Knx.Bus.Common.GroupValues
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification

Partial Module branelorKNX

    'Table holding group address and DPT types

    ''' <summary>
    ''' Decodes a received KNX value and updates the HS feature linked to the group address
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="KNXGroupAddress"></param>
    ''' <param name="DecodedValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function UpdateHSDevice(Data As GroupValue, KNXGroupAddress As String, Optional ByRef DecodedValue As Double = 0) As Boolean

        ' Starts at -1 so that the error log in the Catch shows -1 when the failure happened
        ' before a mapped feature reference was found.
        Dim iRef As Integer = -1

        Try
            ' Exact string match on the address text, taking the first entry found. The handlers
            ' pass Data.Address.ToString, so table entries must be stored in that same text form
            ' or no feature is updated.
            Dim oGA As KNXGroupAddresPair = GroupAddressTable.Find(Function(x) x.GroupAddress = KNXGroupAddress)

            ' An unknown group address is ignored, yet the function still reaches the final Return
            ' True.
            If oGA IsNot Nothing Then
                iRef = oGA.dvRef
                Dim oFeature As HsFeature = hs.GetFeatureByRef(iRef)

                If oFeature IsNot Nothing Then
                    Dim oTypeInfo As TypeInfo = hs.GetPropertyByRef(oFeature.Ref, EProperty.DeviceType)

                    ' This is the only path that returns False. The description must be present
                    ' and longer than IFACE_NAME, because the interface name plus one separator
                    ' character is cut off next.
                    If Not (oTypeInfo IsNot Nothing AndAlso oTypeInfo.SubTypeDescription <> "") OrElse oTypeInfo.SubTypeDescription.Length < IFACE_NAME.Length + 1 Then Return False

                    ' Keeps everything after the first IFACE_NAME.Length + 1 characters. For
                    ' example, a 9-character interface name and a 15-character description leave
                    ' the last 5 characters.
                    Dim sDeviceType As String = Right(oTypeInfo.SubTypeDescription, oTypeInfo.SubTypeDescription.Length - IFACE_NAME.Length - 1)

                    ' A type string equal to id stops here with True, and no value is decoded or
                    ' stored.
                    If sDeviceType = id.ToString Then Return True

                    Dim arrDeviceType As String() = Split(sDeviceType, ";")

                    ' A single-part type string skips this filter and is always decoded. With
                    ' several parts, the DPT must be listed as one of the negative parts.
                    If arrDeviceType.Length > 1 Then
                        Dim bFound As Boolean = False
                        For Each sType As String In arrDeviceType
                            If sType.Substring(0, 1) = "-" Then
                                ' A part such as "-5001" converts to -5001, and negating it gives
                                ' 5001, so it matches a mapping whose DPT is 5001. Parts without a
                                ' leading minus are never compared.
                                If CInt(oGA.DPT) = -CInt(sType) Then
                                    bFound = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' None of the negative parts names this DPT, so the telegram is dropped
                        ' for this feature and True is returned.
                        If Not bFound Then Return True
                    End If

                    ' VB takes the first Case that matches. A DPT that no Case lists leaves
                    ' DecodedValue at whatever the caller passed (0 by default), and that value is
                    ' still written below.
                    Select Case oGA.DPT
                        Case enumDataPointTypes.Switch, enumDataPointTypes.Boolean, enumDataPointTypes.Enable, enumDataPointTypes.Ramp,
                             enumDataPointTypes.Alarm, enumDataPointTypes.Binary, enumDataPointTypes.Step, enumDataPointTypes.UpDown,
                             enumDataPointTypes.OpenClose, enumDataPointTypes.Start, enumDataPointTypes.State, enumDataPointTypes.Invert,
                             enumDataPointTypes.DimSendStyle, enumDataPointTypes.InputSource, enumDataPointTypes.Reset, enumDataPointTypes.Ack,
                             enumDataPointTypes.Trigger, enumDataPointTypes.Occupancy, enumDataPointTypes.WindowDoor, enumDataPointTypes.LogicalFunction,
                             enumDataPointTypes.SceneAB, enumDataPointTypes.ShutterBlinds, enumDataPointTypes.HeatCool
                            ' All single-bit types decode the same way from the first byte only.
                            DecodedValue = CInt(DecodeBinary(Data.Value(0)))

                        Case enumDataPointTypes.Switch_Control, enumDataPointTypes.Boolean_Control, enumDataPointTypes.Enable_Control,
                             enumDataPointTypes.Ramp_Control, enumDataPointTypes.Alarm_Control, enumDataPointTypes.Binary_Control,
                             enumDataPointTypes.Step_Control, enumDataPointTypes.Direction1_Control, enumDataPointTypes.Direction2_Control,
                             enumDataPointTypes.Start_Control, enumDataPointTypes.State_Control, enumDataPointTypes.Invert_Control
                            ' Control types also carry their value in the first byte, but are
                            ' decoded by DecodeControl rather than DecodeBinary.
                            DecodedValue = CInt(DecodeControl(Data.Value(0)))

                        Case enumDataPointTypes.Dimming_Step, enumDataPointTypes.Blinds_Step
                            DecodedValue = CInt(DecodeDimStep(Data.Value(0)))

                        Case enumDataPointTypes.OneOctet_Ascii, enumDataPointTypes.OneOctet_Ascii_8859
                            ' The character code is returned to the caller through DecodedValue.
                            ' The Return below skips the numeric update, so the feature only gets
                            ' the character as its text value.
                            DecodedValue = Data.Value(0)
                            hs.UpdateFeatureValueStringByRef(oGA.dvRef, CStr(Convert.ToChar(Data.Value(0))))
                            Return True

                        Case enumDataPointTypes.OneOctet_Scale100
                            ' Scaled values may be one colour component. StoreColor either returns
                            ' this value unchanged or returns a combined RGB value built from the
                            ' stored components.
                            DecodedValue = CDbl(StoreColor(iRef, DecodeScale100Value(Data.Value(0)), arrDeviceType, KNXGroupAddress))

                        Case enumDataPointTypes.OneOctet_Scale360
                            DecodedValue = CDbl(StoreColor(iRef, DecodeScale360Value(Data.Value(0)), arrDeviceType, KNXGroupAddress))

                        Case enumDataPointTypes.OneOctet_Scale255
                            DecodedValue = DecodeScale255Value(Data.Value(0))

                        ' The literal codes 5005 and 5006 share the plain unsigned one-byte
                        ' decoding.
                        Case enumDataPointTypes.OneOctet_Unscaled, 5005, 5006
                            DecodedValue = DecodeUnsignedValue(Data.Value(0))

                        Case enumDataPointTypes.OneOctet_Signed_Percent
                            DecodedValue = DecodeSignedPercentValue(Data.Value(0))

                        Case enumDataPointTypes.OneOctet_Signed_Count
                            DecodedValue = DecodeSignedCountValue(Data.Value(0))

                        Case enumDataPointTypes.TwoOctet_Unsigned, enumDataPointTypes.TwoOctet_PropData, enumDataPointTypes.TwoOctet_LengthMm,
                             enumDataPointTypes.Invert, enumDataPointTypes.TwoOctet_Brightness
                            ' The first byte is passed as the first argument, so the decoders
                            ' receive the bytes in telegram order.
                            DecodedValue = DecodeUnsignedTwoOctetValue(Data.Value(0), Data.Value(1))

                        Case enumDataPointTypes.TwoOctet_Signed, enumDataPointTypes.TwoOctet_Percent, enumDataPointTypes.TwoOctet_Angle
                            DecodedValue = DecodeSignedTwoOctetValue(Data.Value(0), Data.Value(1))

                        Case enumDataPointTypes.TwoOctet_Value_Temp, enumDataPointTypes.TwoOctet_Value_TempD, enumDataPointTypes.TwoOctet_Value_TempA,
                             enumDataPointTypes.TwoOctet_Value_Lux, enumDataPointTypes.TwoOctet_Value_WindSpeed, enumDataPointTypes.TwoOctet_Value_Pressure,
                             enumDataPointTypes.TwoOctet_Value_Humidity, enumDataPointTypes.TwoOctet_Value_AirQuality, enumDataPointTypes.TwoOctet_Value_Volt,
                             enumDataPointTypes.TwoOctet_Value_Current, enumDataPointTypes.TwoOctet_Value_PowerDensity, enumDataPointTypes.TwoOctet_Value_KelvinPercent,
                             enumDataPointTypes.TwoOctet_Value_Power, enumDataPointTypes.TwoOctet_Value_VolumeFlow, enumDataPointTypes.TwoOctet_Value_Rain,
                             enumDataPointTypes.TwoOctet_Value_TempF, enumDataPointTypes.TwoOctet_Value_WindSpeedKMH
                            ' Every two-octet measured type shares one decoder, whatever its unit.
                            DecodedValue = DecodeTempValue(Data.Value(0), Data.Value(1))

                        Case enumDataPointTypes.ThreeOctet_Time_Of_Day
                            ' Byte 0 holds the weekday in its top three bits and the hour in its
                            ' low five. For bytes 110, 30 and 5, day = 110 >> 5 = 3 and hours =
                            ' 110 And 31 = 14. The result is 14*3600 + 30*60 + 5 = 52205 seconds.
                            Dim iDay As Integer = (Data.Value(0) >> 5) And 7
                            Dim iHours As Integer = Data.Value(0) And 31
                            Dim iMinutes As Integer = Data.Value(1) And 63
                            Dim iSeconds As Integer = Data.Value(2) And 63

                            ' The seconds count is built from the raw fields before the range
                            ' checks below, so clamping a field to 0 changes only the text shown,
                            ' not this number.
                            DecodedValue = iHours * 60.0 * 60.0 + iMinutes * 60.0 + iSeconds

                            ' Fields are masked to six bits, so values from 60 to 63 can still
                            ' arrive here. They are logged and shown as 0.
                            If iSeconds > 59 Then
                                WriteLog("branelorKNX ERROR", "Invalid Seconds range " & iSeconds.ToString & " when updating HS Device " & oGA.dvRef.ToString & ", Second 0 used", 0, False)
                                iSeconds = 0
                            End If

                            If iMinutes > 59 Then
                                WriteLog("branelorKNX ERROR", "Invalid Minutes range " & iMinutes.ToString & " when updating HS Device " & oGA.dvRef.ToString & ", Minute 0 used", 0, False)
                                iMinutes = 0
                            End If

                            If iHours > 23 Then
                                WriteLog("branelorKNX ERROR", "Invalid Hours range " & iHours.ToString & " when updating HS Device " & oGA.dvRef.ToString & ", Hour 0 used", 0, False)
                                iHours = 0
                            End If

                            Dim sbTime As StringBuilder = New StringBuilder
                            ' Day 0 means no weekday, so the text is just hh:mm:ss.
                            If iDay <> 0 Then
                                ' The base date is a Sunday, so adding 1 to 7 days gives Monday
                                ' through Sunday. "ddd" produces the abbreviated day name of the
                                ' current culture.
                                sbTime.Append(DateAdd(DateInterval.Day, iDay, New DateTime(2021, 1, 3, 0, 0, 0)).ToString("ddd"))
                                sbTime.Append(" ")
                            End If
                            ' Prepending "00" and keeping the last two characters zero-pads the
                            ' value. For example, 5 becomes "005" and then "05".
                            sbTime.Append(Right("00" & iHours.ToString, 2))
                            sbTime.Append(":")
                            sbTime.Append(Right("00" & iMinutes.ToString, 2))
                            sbTime.Append(":")
                            sbTime.Append(Right("00" & iSeconds.ToString, 2))
                            hs.UpdateFeatureValueStringByRef(oGA.dvRef, sbTime.ToString)
                            sbTime = Nothing

                        Case enumDataPointTypes.ThreeOctet_Date
                            Dim iYear As Integer = Data.Value(2)
                            Dim iMonth As Integer
                            Dim iDayOfMonth As Integer

                            ' The one-byte year is split at 90: 0 to 89 are placed in the 2000s,
                            ' and 90 and above in the 1900s.
                            If iYear < 90 Then
                                iYear = iYear + 2000
                            Else
                                iYear = iYear + 1900
                            End If

                            ' An out-of-range day falls back to 1. A day that is in range but
                            ' missing from the month, such as 31 with month 4, still makes the
                            ' DateTime constructor throw. The outer Catch then logs it and nothing
                            ' is stored.
                            If Data.Value(0) < 1 Or Data.Value(0) > 31 Then
                                WriteLog("branelorKNX ERROR", "Invalid Day range " & Data.Value(0).ToString & " when updating HS Device " & oGA.dvRef.ToString & ", Day 1 used", 0, False)
                                iDayOfMonth = 1
                            Else
                                iDayOfMonth = Data.Value(0)
                            End If

                            If Data.Value(1) < 1 Or Data.Value(1) > 12 Then
                                WriteLog("branelorKNX ERROR", "Invalid Month range " & Data.Value(1).ToString & " when updating HS Device " & oGA.dvRef.ToString & ", Month 1 used", 0, False)
                                iMonth = 1
                            Else
                                iMonth = Data.Value(1)
                            End If

                            Dim dtDate As DateTime = New DateTime(iYear, iMonth, iDayOfMonth)
                            ' The number of days since 1 January of year 1, as EncodeAndSend takes it.
                            DecodedValue = DateDiff(DateInterval.Day, New DateTime(1, 1, 1), dtDate)
                            ' The text value is the short date pattern of the current culture.
                            hs.UpdateFeatureValueStringByRef(oGA.dvRef, dtDate.ToString("d"))

                        Case enumDataPointTypes.FourOctet_Unsigned
                            ' The first four bytes of the telegram are copied into a fresh array
                            ' for the decoder. A shorter value throws and ends up in the Catch.
                            Dim bData(3) As Byte
                            bData(0) = Data.Value(0)
                            bData(1) = Data.Value(1)
                            bData(2) = Data.Value(2)
                            bData(3) = Data.Value(3)
                            DecodedValue = DecodeUnsignedFourOctet(bData)

                        Case enumDataPointTypes.FourOctet_Signed, enumDataPointTypes.FourOctet_ActiveEnergy, enumDataPointTypes.FourOctet_ApperantEnergy,
                             enumDataPointTypes.FourOctet_ReactiveEnergy, enumDataPointTypes.FourOctet_ActiveEnergyKWH, enumDataPointTypes.FourOctet_ApparantEnergyKVAH,
                             enumDataPointTypes.FourOctet_ReactiveEnergyKVARH
                            Dim bData(3) As Byte
                            bData(0) = Data.Value(0)
                            bData(1) = Data.Value(1)
                            bData(2) = Data.Value(2)
                            bData(3) = Data.Value(3)
                            DecodedValue = DecodeSignedFourOctet(bData)

                        ' Any DPT code from 14000 through 14079 is read as a four-byte floating
                        ' point value.
                        Case 14000 To 14079
                            Dim bData(3) As Byte
                            bData(0) = Data.Value(0)
                            bData(1) = Data.Value(1)
                            bData(2) = Data.Value(2)
                            bData(3) = Data.Value(3)
                            DecodedValue = DecodeFloatFourOctet(bData)

                        Case enumDataPointTypes.FourOctet_AccessData
                            Dim bData(3) As Byte
                            bData(0) = Data.Value(0)
                            bData(1) = Data.Value(1)
                            bData(2) = Data.Value(2)
                            bData(3) = Data.Value(3)
                            ' Access data is stored as the plain unsigned 32-bit number.
                            DecodedValue = DecodeUnsignedFourOctet(bData)

                        Case enumDataPointTypes.Ascii_String, enumDataPointTypes.Ascii_8859_String
                            Dim sbText As StringBuilder = New StringBuilder
                            ' Reads at most 14 characters. It stops at the first zero byte or at
                            ' the end of the data, and each byte is mapped to the character with
                            ' that code.
                            For i As Integer = 0 To 13
                                If Not Data.Value.Length <= i Then
                                    If Data.Value(i) = 0 Then
                                        Exit For
                                    End If
                                    sbText.Append(Convert.ToChar(Data.Value(i)))
                                End If
                            Next
                            hs.UpdateFeatureValueStringByRef(oGA.dvRef, sbText.ToString)
                            ' String types store only the text and never call the numeric update.
                            Return True

                        Case enumDataPointTypes.OneOctet_Scene_Number
                            DecodedValue = DecodeSceneValue(Data.Value(0))

                        Case enumDataPointTypes.OneOctet_Scene_Control
                            DecodedValue = DecodeSceneValue(Data.Value(0))
                            ' A negative decoded scene value is not stored, although the call
                            ' still reports True.
                            If DecodedValue < 0 Then Return True

                        Case enumDataPointTypes.FourOctet_DateTime
                            Dim bData(3) As Byte
                            bData(0) = Data.Value(0)
                            bData(1) = Data.Value(1)
                            bData(2) = Data.Value(2)
                            bData(3) = Data.Value(3)
                            DecodedValue = DecodeUnsignedFourOctet(bData)

                        ' The mode is stored as the action value that EncodeBuildingMode,
                        ' EncodeOccupancyMode and EncodeHVACMode turn into this byte.
                        Case enumDataPointTypes.OneOctet_Building_Mode
                            ' A received 0 stores the base action value itself, and a received 2
                            ' stores that base minus 2.
                            DecodedValue = enumActions.BuildingMode_InUse - Data.Value(0)
                        Case enumDataPointTypes.OneOctet_Occupancy_Mode
                            DecodedValue = enumActions.OccupancyMode_Occupied - Data.Value(0)
                        Case enumDataPointTypes.OneOctet_HVAC_Mode
                            DecodedValue = enumActions.TStatMode_Auto - Data.Value(0)

                    End Select

                    ' The common numeric update for every Case that did not return early. The same
                    ' number is also handed back through the ByRef DecodedValue.
                    hs.UpdateFeatureValueByRef(oGA.dvRef, DecodedValue)
                End If
            End If

        Catch ex As Exception
            ' Any exception is logged with the feature reference reached so far. The function then
            ' falls through to Return True, so callers cannot tell a failure from a success by the
            ' result.
            WriteLog("branelorKNX ERROR", "Problem updating HS device " & iRef.ToString & ". Error message: " & ex.Message, 0, False)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Stores a colour component for the feature and returns the combined RGB value
    ''' </summary>
    ''' <param name="featureRef"></param>
    ''' <param name="DecodedValue"></param>
    ''' <param name="arrDeviceType"></param>
    ''' <param name="KNXGroupAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function StoreColor(featureRef As Integer, DecodedValue As Double, arrDeviceType As String(), KNXGroupAddress As String) As Object

        ' Without the colour tables, the incoming component is returned unchanged as the feature
        ' value.
        Dim dResult As Double = DecodedValue

        ' Colour merging applies only when the device type string has exactly six parts and the
        ' per-feature storage returns six matching tables.
        If arrDeviceType.Length = 6 Then
            Dim colorTables As Hashtable() = PEDGetColor(featureRef)

            If colorTables IsNot Nothing AndAlso colorTables.Length = 6 Then
                Dim hsbValues(2) As Double
                Dim iIndex As Integer = 0

                ' Each table position lines up with the part at the same index. Only positions
                ' whose part is negative take part, and they fill hsbValues in the order they
                ' appear.
                For i As Integer = 0 To 5
                    Dim iType As Integer = CInt(arrDeviceType(i))
                    If iType < 0 Then
                        ' The table is reset to hold only this address and its new value, but only
                        ' if it already contains this address. Tables keyed by other addresses
                        ' keep their stored value.
                        If colorTables(i).ContainsKey(KNXGroupAddress) Then
                            colorTables(i).Clear()
                            colorTables(i).Add(KNXGroupAddress, DecodedValue)
                        End If

                        ' Only the first entry the Hashtable enumerates is used. After the reset
                        ' above, that entry is the new value. A table with no entries leaves its
                        ' slot at 0.
                        For Each entry As DictionaryEntry In colorTables(i)
                            hsbValues(iIndex) = CDbl(entry.Value)
                            Exit For
                        Next

                        ' The slot index advances once per negative part, whether or not a value
                        ' was found.
                        iIndex += 1
                    End If
                Next

                ' Updated tables are written back before combining, so the next component received
                ' sees this value.
                PEDAddColor(featureRef, colorTables)
                ' The stored components, in the order of the negative parts, are merged into the
                ' single value that UpdateHSDevice writes to the feature.
                dResult = HSBtoRGB(hsbValues)
            End If
        End If

        Return dResult

    End Function

#Region "KNX Bus Events"

    ''' <summary>
    ''' Handling for Group Value Received Event
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Public Sub GroupValueReceivedEvent(Data As GroupValueEventArgs)

        ' Every field of the telegram is logged, then the value is handed to the decoder.
        WriteLog("branelorKNX DEBUG", "=====START: GroupValueReceivedEvent====== at " & Now, 5, False)
        WriteLog("branelorKNX DEBUG", "GroupValueReceivedEvent", 5, False)
        WriteLog("branelorKNX DEBUG", "Adress           : " & Data.Address.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "IndividualAddress: " & Data.IndividualAddress.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "IsConfirmation   : " & Data.IsConfirmation.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "IsRead           : " & Data.IsRead.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "IsResponse       : " & Data.IsResponse.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "IsSecure         : " & Data.IsSecure.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "IsWrite          : " & Data.IsWrite.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "TelegramPriority : " & Data.TelegramPriority.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "Value            : " & Data.Value.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "Actual Value     : " & Data.Value.Value.ToString, 5, False)
        WriteLog("branelorKNX DEBUG", "==============FINISH=================", 5, False)

        ' The Boolean result of UpdateHSDevice is ignored here.
        UpdateHSDevice(Data.Value, Data.Address.ToString)

    End Sub

    ''' <summary>
    ''' Handling for Group Value Read Received Event
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Public Sub GroupValueReadReceivedEvent(Data As GroupValueEventArgs)

        WriteLog("branelorKNX DEBUG", "===START: GroupValueReadReceivedEvent==== at " & Now, 3, False)
        WriteLog("branelorKNX DEBUG", "GroupValueReceivedEvent", 3, False)
        WriteLog("branelorKNX DEBUG", "Adress           : " & Data.Address.ToString, 3, False)
        WriteLog("branelorKNX DEBUG", "IndividualAddress: " & Data.IndividualAddress.ToString, 3, False)
        WriteLog("branelorKNX DEBUG", "IsConfirmation   : " & Data.IsConfirmation.ToString, 3, False)
        WriteLog("branelorKNX DEBUG", "IsRead           : " & Data.IsRead.ToString, 3, False)
        WriteLog("branelorKNX DEBUG", "IsResponse       : " & Data.IsResponse.ToString, 3, False)
        WriteLog("branelorKNX DEBUG", "IsSecure         : " & Data.IsSecure.ToString, 3, False)
        WriteLog("branelorKNX DEBUG", "IsWrite          : " & Data.IsWrite.ToString, 3, False)
        WriteLog("branelorKNX DEBUG", "TelegramPriority : " & Data.TelegramPriority.ToString, 3, False)

        ' Unlike the write handler, this one checks Value for Nothing, since a read telegram may
        ' carry no value.
        If Not Data.Value Is Nothing Then
            WriteLog("branelorKNX DEBUG", "Value            : " & Data.Value.ToString, 3, False)
        End If

        If Not Data.Value Is Nothing Then
            WriteLog("branelorKNX DEBUG", "Actual Value     : " & Data.Value.Value.ToString, 3, False)
        End If

        WriteLog("branelorKNX DEBUG", "==============FINISH=================", 3, False)

        ' A response carries the value that was asked for, so it is stored the same way as a
        ' write. A read request itself is only logged.
        If Data.IsResponse Then
            'ONly update the devices on response, not for reads!
            UpdateHSDevice(Data.Value, Data.Address.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Handling for KNX Change State Event
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Public Sub KNXStateChangeEvent(Data As BusConnectionStatus)

        WriteLog("branelorKNX Warning", "Underlying KNX connector changed. Status is: " & Data.ToString, 0, False)

        ' The connection status is stored as the integer of its enumeration member in the root
        ' feature, so the feature value follows the bus state.
        hs.UpdateFeatureValueByRef(_CurrentKNXRoot, CInt(Data))

    End Sub

    ''' <summary>
    ''' Handling for LocalInterfaceAddressChangedEvent
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <remarks></remarks>
    Public Sub LocalInterfaceAddressChangedEvent(Data As IndividualAddress)
        ' An interface address change is only logged, and no feature is updated.
        WriteLog("branelorKNX Warning", "We got LocalInterfaceChange. Message: " & Data.ToString, 0, False)
    End Sub

#End Region

End Module
