' Connects the plugin to a KNX bus through the Falcon SDK and turns HomeSeer-side integer, text
' and colour values into KNX telegrams. Every send, read and close goes through the module-level
' KNXBus that KNXSetupConnection creates, so setup must run first and KNXCloseConnection last.
' EncodeAndSend picks a wire format from a numeric DPT code, which DPTtoType builds from text such
' as "9-1" as main times 1000 plus sub, and then passes the bytes to one of the KNXSend helpers.
' KNXPollDevice reads a group address back and hands the reply to UpdateHSDevice. Incoming bus
' traffic arrives through the event handlers wired up at setup.
Imports System.Runtime.Serialization.Formatters
Imports Newtonsoft.Json
Imports Knx.Falcon.Sdk
Imports Knx.Bus.Common
Imports Knx.Bus.Common.GroupValues
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports System.Reflection
Partial Module branelorKNX

    Friend Structure GAXML
        Friend Name As String
        Friend DPT As String
    End Structure

    Friend Structure ReturnStatus
        Friend dv As HsFeature
        Friend message As String
    End Structure

    Friend Structure ReturnStatusList
        Friend dvList As List(Of HsFeature)
        Friend message As String
        Friend root As Integer
    End Structure

    ''' <summary>
    ''' Builds a tunneling connection to the configured IP address and port when KNXBusTunnel is
    ''' set, and otherwise a routing connection on the KNXnet/IP multicast address 224.0.23.12. A
    ''' failure is only logged, so callers get no exception, and KNXBus is not replaced when the
    ''' constructor throws.
    ''' </summary>
    Friend Sub KNXSetupConnection()
        Try
            If KNXBusTunnel Then
                ' Val turns the port text into a number and yields 0 for text that does not start
                ' with digits.
                KNXBus = New Bus(New Knx.Bus.Common.Configuration.KnxIpTunnelingConnectorParameters(IPAddress, Val(KNXPort), UseNAT))
            Else
                KNXBus = New Bus(New Knx.Bus.Common.Configuration.KnxIpRoutingConnectorParameters("224.0.23.12", "0.0.1"))
            End If
            ' The handlers are attached before Connect, so state changes and telegrams raised
            ' while connecting reach them. If Connect throws, the handlers stay attached to the
            ' new bus.
            AddHandler KNXBus.StateChanged, AddressOf KNXStateChangeEvent
            AddHandler KNXBus.GroupValueReceived, AddressOf GroupValueReceivedEvent
            AddHandler KNXBus.GroupValueReadReceived, AddressOf GroupValueReadReceivedEvent
            AddHandler KNXBus.LocalInterfaceAddressChanged, AddressOf LocalInterfaceAddressChangedEvent
            KNXBus.Connect()

        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Problem open KNX Tunnel. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects first and then detaches the four handlers that KNXSetupConnection attached. When
    ''' Disconnect throws, the catch is reached before any RemoveHandler runs, so the handlers
    ''' remain on the bus object.
    ''' </summary>
    Friend Sub KNXCloseConnection()
        Try
            KNXBus.Disconnect()
            RemoveHandler KNXBus.StateChanged, AddressOf KNXStateChangeEvent
            RemoveHandler KNXBus.GroupValueReceived, AddressOf GroupValueReceivedEvent
            RemoveHandler KNXBus.GroupValueReadReceived, AddressOf GroupValueReadReceivedEvent
            RemoveHandler KNXBus.LocalInterfaceAddressChanged, AddressOf LocalInterfaceAddressChangedEvent

        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Problem closing KNX Tunnel. Error message: " & ex.Message, 0, False)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the given byte array unchanged as the group value, whatever its length. EncodeAndSend
    ''' uses it for both two-byte and four-byte values. Like every KNXSend helper here, it logs bus
    ''' errors at level 0 and swallows them, so callers cannot tell whether the write reached the
    ''' bus.
    ''' </summary>
    Friend Sub KNXSendDoubleByte(ByVal GroupAddress As String, ByVal Value() As Byte, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(Value), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    Friend Sub KNXSendSixBits(ByVal GroupAddress As String, ByVal Value As SixBit, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(Value), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    Friend Sub KNXSendByte(ByVal GroupAddress As String, ByVal Value As Byte, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(Value), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    Friend Sub KNXSend2Bits(ByVal GroupAddress As String, ByVal Value As TwoBit, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(Value), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    Friend Sub KNXSend4Bits(ByVal GroupAddress As String, ByVal Value As FourBit, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(Value), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    Friend Sub KNXSendBoolean(ByVal GroupAddress As String, ByVal Value As Boolean, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(Value), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' EncodeThreeOctet packs the integer into three bytes before the write. EncodeAndSend builds
    ''' that integer for time and date values.
    ''' </summary>
    Friend Sub KNXSendThreeOctet(ByVal GroupAddress As String, ByVal Value As Integer, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(EncodeThreeOctet(Value)), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' Used for DPT 16 text, where EncodeAndSendText supplies a fixed 14-byte array.
    ''' </summary>
    Friend Sub KNXSendSixteenOctet(ByVal GroupAddress As String, ByVal Value() As Byte, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(Value), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub
    Friend Sub KNXSendFourOctectUnsigned(ByVal GroupAddress As String, ByVal Value As Integer, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(EncodeUnsignedFourOctect(Value)), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub
    ''' <summary>
    ''' The Double is narrowed to Single before EncodeFloatFourOctet, so any precision beyond Single
    ''' is lost.
    ''' </summary>
    Friend Sub KNXSendFourOctectFloat(ByVal GroupAddress As String, ByVal Value As Double, Optional ByVal Priority As Priority = Priority.Low)
        Try
            KNXBus.WriteValue(GroupAddress, New GroupValue(EncodeFloatFourOctet(CSng(Value))), Priority)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error sending message to KNX bus. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one group address and reports the outcome: NotDefined for an empty address,
    ''' ErrorContacting when the read or the device update throws, and Ok otherwise. WarnOnError
    ''' only chooses the log level of those failures, 0 or 5. The returned value is the same either
    ''' way.
    ''' </summary>
    Public Function KNXPollDevice(ByVal KNXGroupAddress As String, Optional ByVal WarnOnError As Boolean = True) As EPollResponse
        Dim DecodedValue As Double = 0

        'GAPoll is currently only called during initialization.  Set logging to simple category so it only shows when debugging code.
        WriteLog("branelorKNX DEBUG", "Starting Poll of Group Address " & KNXGroupAddress, 5, False)

        'If GroupAddress specified, get value and update device on bus
        If KNXGroupAddress <> "" Then

            Try
                WriteLog("branelorKNX DEBUG", "GroupAddress for Read exists, sending Read on KNX bus", 3, False)
                ' ReadValue waits for the reply with a timeout of 500. UpdateHSDevice then decodes
                ' the reply and applies it.
                Dim GroupValue As GroupValue = KNXBus.ReadValue(KNXGroupAddress, Priority.Low, 500)
                UpdateHSDevice(GroupValue, KNXGroupAddress, DecodedValue)
                WriteLog("branelorKNX DEBUG", "Bus returned: " & DecodedValue.ToString, 3, False)
            Catch e As Exception
                If WarnOnError Then
                    WriteLog("branelorKNX ERROR", "Error reading Group Address: " & KNXGroupAddress & " Error Message: " & e.Message, 0, False)
                Else
                    WriteLog("branelorKNX ERROR", "Error reading Group Address: " & KNXGroupAddress & " Error Message: " & e.Message, 5, False)
                End If
                Return EPollResponse.ErrorContacting
            End Try

        Else
            If WarnOnError Then
                WriteLog("branelorKNX Warning", "Read Group Address not defined for device", 0, False)
            Else
                WriteLog("branelorKNX Warning", "Read Group Address not defined for device", 5, False)
            End If
            Return EPollResponse.NotDefined
        End If
        Return EPollResponse.Ok
    End Function

    ''' <summary>
    ''' Sends text for the two character-based DPT families. Any other DPT code is logged and
    ''' nothing is sent.
    ''' </summary>
    Friend Sub EncodeAndSendText(ByVal GroupAddress As String, ByVal Value As String, ByVal DPT As Integer)
        Select Case DPT
            Case 4001, 4002 'single character (key code)
                ' Asc reads only the first character. An empty text sends 0, as DPT 16 pads with
                ' zero bytes.
                KNXSendByte(GroupAddress, IntegerToByte(If(Value = "", 0, Asc(Value))), Priority.Low)
            Case 16000, 16001 'max 14 characters
                ' The array has the 14 elements of a DPT 16 telegram. Longer text is cut to 14
                ' characters and shorter text is padded with zero bytes.
                Dim ByteTextArray(13) As Byte
                For ix = 0 To ByteTextArray.Length - 1
                    If Value.Length > ix Then
                        ' Asc gives the character code and IntegerToByte keeps its low 8 bits, so
                        ' each character takes one byte.
                        ByteTextArray(ix) = IntegerToByte(Asc(Value.Chars(ix)))
                    Else
                        ByteTextArray(ix) = 0
                    End If
                Next
                KNXSendSixteenOctet(GroupAddress, ByteTextArray, Priority.Low)
            Case Else
                WriteLog("branelorKNX ERROR", "Encode Text function not defined for DPT " & DPT, 0, False)
        End Select
    End Sub

    ''' <summary>
    ''' Maps Value onto the KNX encoding of the given DPT code. Cases are checked from top to
    ''' bottom, so a code that matches an earlier case never reaches a later range. Codes that are
    ''' not listed are logged at level 0 and nothing goes on the bus.
    ''' </summary>
    Friend Sub EncodeAndSend(ByVal GroupAddress As String, ByVal Value As Integer, ByVal DPT As Integer)
        Select Case DPT
            Case enumDataPointTypes.Switch, enumDataPointTypes.Boolean, _
                enumDataPointTypes.Enable, enumDataPointTypes.Ramp, _
                1005, 1006, 1007, _
                enumDataPointTypes.UpDown, enumDataPointTypes.OpenClose, _
                enumDataPointTypes.Trigger, enumDataPointTypes.Occupancy, _
                enumDataPointTypes.WindowDoor, enumDataPointTypes.SceneAB, enumDataPointTypes.ShutterBlinds, _
                1100
                ' Sends true only when Value equals enumActions.Binary_On. Every other value,
                ' including an unknown action, sends false.
                KNXSendBoolean(GroupAddress, Value = enumActions.Binary_On, Priority.Low)

            Case enumDataPointTypes.Switch_Control, enumDataPointTypes.Boolean_Control, _
                 enumDataPointTypes.Enable_Control, enumDataPointTypes.Ramp_Control, _
                 enumDataPointTypes.Alarm_Control, enumDataPointTypes.Binary_Control, _
                 enumDataPointTypes.Step_Control
                KNXSend2Bits(GroupAddress, EncodeControl(Value), Priority.Low)

            Case enumDataPointTypes.Dimming_Step, 3008
                KNXSend4Bits(GroupAddress, EncodeStep(Value), Priority.Low)

            Case enumDataPointTypes.OneOctet_Scale100
                ' Turns a 0 to 100 percentage into 0 to 255. For 50 the result is 127.5, which the
                ' Integer parameter rounds to 128 by banker's rounding. For 100 the result is 255.
                KNXSendByte(GroupAddress, IntegerToByte(Value / 100 * 255), Priority.Low)

            Case enumDataPointTypes.OneOctet_Scale255 'scaling 0 to 100%
                ' Value goes through unscaled, so the caller must already supply 0 to 255.
                ' IntegerToByte keeps only the low 8 bits, so 300 would send 44.
                KNXSendByte(GroupAddress, IntegerToByte(Value), Priority.Low)

            Case enumDataPointTypes.OneOctet_Scale360 'scaling 0 to 360
                ' Maps 0 to 360 degrees onto 0 to 255. For 180 the result is 127.5, rounded to
                ' 128, and 360 gives 255.
                KNXSendByte(GroupAddress, IntegerToByte(Value / 360 * 255), Priority.Low)

            Case enumDataPointTypes.OneOctet_Unscaled, enumDataPointTypes.OneOctet_Tariff
                KNXSendByte(GroupAddress, IntegerToByte(Value), Priority.Low)

            ' Signed one-byte values. A negative number goes as its two's complement low byte, so
            ' -1 sends 255.
            Case 6001, 6010, 6020
                KNXSendByte(GroupAddress, IntegerToByte(Value), Priority.Low)

            ' Two-byte unsigned values use the same high-byte-first split as the signed 8xxx range
            ' below. Anything above 65535 loses its high bits, so 70000 sends {17, 112}.
            Case 7001 To 7013
                KNXSendDoubleByte(GroupAddress, IntegerToTwoBytes(Value), Priority.Low)

            Case 8001 To 8011
                KNXSendDoubleByte(GroupAddress, IntegerToTwoBytes(Value), Priority.Low)

            Case enumDataPointTypes.TwoOctet_Value_Temp, enumDataPointTypes.TwoOctet_Value_TempD, enumDataPointTypes.TwoOctet_Value_TempA, enumDataPointTypes.TwoOctet_Value_Lux, enumDataPointTypes.TwoOctet_Value_WindSpeed, _
                enumDataPointTypes.TwoOctet_Value_Pressure, enumDataPointTypes.TwoOctet_Value_Humidity, enumDataPointTypes.TwoOctet_Value_AirQuality, enumDataPointTypes.TwoOctet_Value_Volt, _
                enumDataPointTypes.TwoOctet_Value_Current, enumDataPointTypes.TwoOctet_Value_PowerDensity, enumDataPointTypes.TwoOctet_Value_KelvinPercent, enumDataPointTypes.TwoOctet_Value_Power, enumDataPointTypes.TwoOctet_Value_VolumeFlow, _
                enumDataPointTypes.TwoOctet_Value_Rain, enumDataPointTypes.TwoOctet_Value_TempF, enumDataPointTypes.TwoOctet_Value_WindSpeedKMH 'not an enumerated type, but all represented as bytes
                ' KNXMantissaEncode builds the two-byte KNX float. Value is a whole number here,
                ' so no fraction reaches it.
                KNXSendDoubleByte(GroupAddress, EncodeDecode.KNXMantissaEncode(Value), Priority.Low)

            Case enumDataPointTypes.FourOctet_Unsigned
                KNXSendFourOctectUnsigned(GroupAddress, Value, Priority.Low)

            Case enumDataPointTypes.FourOctet_Signed, enumDataPointTypes.FourOctet_ActiveEnergy To enumDataPointTypes.FourOctet_ReactiveEnergyKVARH
                ' KNXSendDoubleByte writes whatever bytes it is given, here all four.
                KNXSendDoubleByte(GroupAddress, EncodeSignedFourOctect(Value), Priority.Low)

            Case enumDataPointTypes.ThreeOctet_Time_Of_Day
                ' Value is a count of seconds since midnight. For 45296, Hours is 12, Minutes is
                ' Fix(2096 / 60) = 34 and Seconds is 45296 Mod 60 = 56.
                Dim Hours As Integer = Fix(Value / 3600)
                Dim Minutes As Integer = Fix((Value - Hours * 60 * 60) / 60)
                Dim Seconds As Integer = Value Mod 60
                ' The day always comes from the current clock, not from Value. .NET counts Sunday
                ' as 0, so it is moved to 7, giving Monday 1 through Sunday 7.
                Dim DayOfWeek As Integer = Now.DayOfWeek
                If DayOfWeek = 0 Then DayOfWeek = 7
                ' Seconds go in the top byte and minutes in the middle byte. In the low byte, the
                ' day of week takes the upper three bits and the hour the lower five.
                Dim KNXtime As Integer = (Seconds << 16) + (Minutes << 8) + (DayOfWeek << 5) + Hours
                KNXSendThreeOctet(GroupAddress, KNXtime, Priority.Low)

            Case enumDataPointTypes.ThreeOctet_Date
                ' Value is a count of days from the first day of year 1, turned here into a
                ' calendar date.
                Dim MyDate As Date = DateAdd(DateInterval.Day, Value, New Date(1, 1, 1))
                Dim KNXmonth As Integer = MyDate.Month
                Dim KNXyear As Integer = MyDate.Year
                Dim KNXday As Integer = MyDate.Day
                ' Only a two-digit year is sent. A year in the 1900s keeps its last two digits, so
                ' 1995 gives 95. A year from 2000 on is counted from 2000, so 2007 gives 7.
                If KNXyear < 2000 Then 'date is pre 2000, so back up rest of century
                    KNXyear -= 1900
                Else
                    KNXyear -= 2000
                End If
                ' Year goes in the top byte, month in the middle byte and day in the low byte,
                ' ready for the three-byte encoder.
                Dim KNXdate As Integer = (KNXyear << 16) + (KNXmonth << 8) + KNXday
                KNXSendThreeOctet(GroupAddress, KNXdate, Priority.Low)

            Case enumDataPointTypes.FourOctet_Float_Value_Acceleration To enumDataPointTypes.FourOctet_Float_Value_Work
                ' Value is an Integer, so the float sent never has a fractional part.
                KNXSendFourOctectFloat(GroupAddress, CSng(Value), Priority.Low)

            Case enumDataPointTypes.OneOctet_Building_Mode
                KNXSendByte(GroupAddress, EncodeBuildingMode(Value), Priority.Low)

            Case enumDataPointTypes.OneOctet_Occupancy_Mode
                KNXSendByte(GroupAddress, EncodeOccupancyMode(Value), Priority.Low)

            Case enumDataPointTypes.OneOctet_HVAC_Mode
                KNXSendByte(GroupAddress, EncodeHVACMode(Value), Priority.Low)

            Case Else
                WriteLog("branelorKNX ERROR", "Encode function not defined for DPT " & DPT, 0, False)

        End Select
    End Sub

    ''' <summary>
    ''' Builds a readable label in two steps. First, the enum name from DPTtoType is looked up in
    ''' DPTnames, and its underscores become spaces. Then the number at the same index of DPTvalues
    ''' is split before its last three digits, so 9001 shows as 9.001 and 14056 as 14.056. A name
    ''' that appears nowhere in DPTnames gives "Unknown".
    ''' </summary>
    Friend Function DPTtoTypeDisplay(ByVal sDPT As String) As String
        Dim sKNXType As String = DPTtoType(sDPT).ToString
        Dim index As Integer = 0
        For Each DPTname In DPTnames
            If DPTname = sKNXType Then
                Dim iDPTVal As Integer = DPTvalues(index)
                Dim sDPTVal As String = iDPTVal.ToString
                Return DPTname.Replace("_", " ") & " (" & Left(sDPTVal, sDPTVal.Length - 3) & "." & Right(sDPTVal, 3) & ")"
            End If
            index += 1
        Next
        Return "Unknown"
    End Function

    ''' <summary>
    ''' Turns DPT text of the form "main-sub" into main * 1000 + sub, so "9-1" becomes 9001. Text
    ''' without a dash is treated as sub-type 1, so "5" becomes 5001. If either part is not numeric,
    ''' Not_Set is returned.
    ''' </summary>
    Friend Function DPTtoType(ByVal sDPT As String) As enumDataPointTypes
        Dim DPTelements() As String = sDPT.Split("-")
        'determine if DPT is defined or uses the simplified main type
        If DPTelements.Length = 1 Then
            ReDim Preserve DPTelements(1)
            DPTelements(1) = "1"
        End If

        'if DPT not defined, ignore
        If IsNumeric(DPTelements(0)) AndAlso IsNumeric(DPTelements(1)) Then
            Return 1000 * CInt(DPTelements(0)) + CInt(DPTelements(1))
        Else
            Return enumDataPointTypes.Not_Set
        End If
    End Function

    ''' <summary>
    ''' Keeps only the low 8 bits, so out-of-range input wraps instead of raising an overflow: 256
    ''' gives 0 and -1 gives 255.
    ''' </summary>
    Private Function IntegerToByte(ByVal value As Integer) As Byte
        Return CType(value And 255, Byte)
    End Function

    ''' <summary>
    ''' Keeps only the low 4 bits, so 18 gives 2.
    ''' </summary>
    Private Function IntegerToFourBits(ByVal value As Integer) As FourBit
        Return CType(value And 15, FourBit)
    End Function

    Private Function IntegerToTwoBytes(ByVal value As Integer) As Byte()
        Dim TwoByteArray(1) As Byte
        ' The high byte comes first, so 1000 becomes {3, 232}. A negative value goes as its two's
        ' complement, so -5 becomes {255, 251}.
        TwoByteArray(0) = CType((value >> 8) And 255, Byte)
        TwoByteArray(1) = CType(value And 255, Byte)
        Return TwoByteArray
    End Function


    ''' <summary>
    ''' Converts a hue in degrees, with saturation and brightness in percent, to an RGB colour
    ''' packed as red * 65536 + green * 256 + blue. For example, {0, 100, 100} gives h 0, sector 0
    ''' and p 0, so the channels are 255, 0, 0 and the result is 16711680.
    ''' </summary>
    Public Function HSBtoRGB(ByVal arrHSB As Double()) As Double
        Dim r, g, b, h, s, v As Double
        Dim tr, tg, tb As Integer
        tr = 0
        tg = 0
        tb = 0
        h = arrHSB(0) / 360
        s = arrHSB(1) * 0.01
        v = arrHSB(2) * 0.01

        If s = 0 Then
            ' achromatic (grey)
            r = v
            g = v
            b = v
        Else
            ' The hue is wrapped by a single turn only, so inputs from -360 up to but not
            ' including 720 degrees land in the 0 to 1 range.
            If h < 0 Then
                h += 1.0
            ElseIf h >= 1 Then
                h -= 1.0
            End If
            h *= 6
            ' The whole part, 0 to 5, picks the sector of the colour wheel, and f is the position
            ' within that sector. p, q and t are the three intermediate channel levels that the
            ' sectors below combine.
            Dim hi As Double = Math.Truncate(h)
            Dim f As Double = h - hi
            Dim p As Double = v * (1D - s)
            Dim q As Double = v * (1D - s * f)
            Dim t As Double = v * (1D - s * (1D - f))

            Select Case CInt(hi)
                Case 0
                    r = v
                    g = t
                    b = p
                Case 1
                    r = q
                    g = v
                    b = p
                Case 2
                    r = p
                    g = v
                    b = t
                Case 3
                    r = p
                    g = q
                    b = v
                Case 4
                    r = t
                    g = p
                    b = v
                Case Else
                    r = v
                    g = p
                    b = q
            End Select
        End If

        ' Finds the strongest channel. On a tie the earlier of red, green and blue wins, because
        ' the comparisons are strict.
        Dim max As Double = r
        Dim maxi As Integer = 0

        If g > max Then
            max = g
            maxi = 1
        End If
        If b > max Then
            max = b
            maxi = 2
        End If
        ' For any colour that is not black, the strongest channel is raised to at least 0.0118.
        ' That becomes 3 after scaling to 255, so a very dim colour never collapses to all zeros.
        If max > 0 Then
            If maxi = 0 Then
                If r < 0.0118 Then
                    r = 0.0118
                End If
            ElseIf maxi = 1 Then
                If g < 0.0118 Then
                    g = 0.0118
                End If
            ElseIf maxi = 2 Then
                If b < 0.0118 Then
                    b = 0.0118
                End If
            End If
        End If

        ' Each channel is scaled to 0 to 255, and any value at or above 1 is capped at 255.
        If r < 1 Then
            r *= 255
        Else
            r = 255
        End If
        If g < 1 Then
            g *= 255
        Else
            g = 255
        End If
        If b < 1 Then
            b *= 255
        Else
            b = 255
        End If
        ' CInt rounds to the nearest whole number, with halves going to the even neighbour.
        tr = CInt(r)
        tg = CInt(g)
        tb = CInt(b)

        Return (tr << 16) + (tg << 8) + tb
    End Function

End Module
