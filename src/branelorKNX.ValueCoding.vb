' Converts between the plugin's values and the raw layouts of KNX group values, and reports the
' bus connection state into the HomeSeer status feature. Decoders take raw bytes or integers as
' read from the bus, and encoders return bytes, integers or the Falcon two-bit and four-bit group
' value types. The four-octet codecs put the most significant byte at index 0, while the two- and
' three-octet encoders put it at the highest index. Encoder and decoder pairs such as scenes,
' steps and control values mirror each other's bit layout. CheckKNXBusConnection can call
' KNXSetupConnection to rebuild a dropped tunnel, so it changes connection state as well as
' reading it.
Option Explicit On
Imports System.Text
Imports System.Timers
Imports Knx.Falcon
Imports Knx.Falcon.Sdk
Imports Knx.Bus.Common
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Devices

Partial Module branelorKNX

#Region "CheckBusConnection"
    ''' <summary>
    ''' Only the tunnel path with keep-alive tries to reconnect, and it is the only path that can
    ''' return False; every other path returns True even when the bus is down, leaving the status
    ''' feature to show the loss.
    ''' </summary>
    Friend Function CheckKNXBusConnection() As Boolean
        ' The status device's current value is read first so it is only rewritten when it changes.
        ' ConnectionLost (1) is never written over a Connecting or Disconnecting status.
        Dim AlreadyReportedConnectionStatus As BusConnectionStatus = CInt(hs.GetPropertyByRef(_CurrentKNXRoot, EProperty.Value))

        If KNXBusTunnel = True Then
            If KNXBus.IsConnected = False Then
                If _ConnectionKeepAlive = True Then
                    KNXSetupConnection()
                    ' The reconnect is judged by reading IsConnected again, because
                    ' KNXSetupConnection's own outcome is not used here.
                    If KNXBus.IsConnected = False Then
                        WriteLog("branelorKNX ERROR", "KNX Bus connection was broken and could not be re-established.", 0, False)
                        If AlreadyReportedConnectionStatus <> BusConnectionStatus.Connecting AndAlso AlreadyReportedConnectionStatus <> BusConnectionStatus.Disconnecting Then
                            hs.UpdateFeatureValueByRef(_CurrentKNXRoot, BusConnectionStatus.ConnectionLost)
                        End If
                        Return False
                    Else
                        If AlreadyReportedConnectionStatus <> BusConnectionStatus.Connected Then
                            hs.UpdateFeatureValueByRef(_CurrentKNXRoot, BusConnectionStatus.Connected)
                        End If
                        Return True
                    End If
                Else
                    If AlreadyReportedConnectionStatus <> BusConnectionStatus.Connecting AndAlso AlreadyReportedConnectionStatus <> BusConnectionStatus.Disconnecting Then
                        hs.UpdateFeatureValueByRef(_CurrentKNXRoot, BusConnectionStatus.ConnectionLost)
                    End If
                End If
            Else
                If AlreadyReportedConnectionStatus <> BusConnectionStatus.Connected Then
                    hs.UpdateFeatureValueByRef(_CurrentKNXRoot, BusConnectionStatus.Connected)
                End If
            End If
        Else
            If KNXBus.IsConnected = True Then
                If AlreadyReportedConnectionStatus <> BusConnectionStatus.Connected Then
                    hs.UpdateFeatureValueByRef(_CurrentKNXRoot, BusConnectionStatus.Connected)
                End If
            Else
                If AlreadyReportedConnectionStatus <> BusConnectionStatus.Connecting AndAlso AlreadyReportedConnectionStatus <> BusConnectionStatus.Disconnecting Then
                    hs.UpdateFeatureValueByRef(_CurrentKNXRoot, BusConnectionStatus.ConnectionLost)
                End If
            End If
        End If
        ' Reached for a tunnel without keep-alive and for every non-tunnel case, whatever
        ' IsConnected reported.
        Return True
    End Function

#End Region

#Region "EncodeDecode"


    Friend Function FindDeviceGADPT(dvRef As Integer, GroupAddress As String) As Integer
        ' The table is narrowed to the device first and then the group address string is compared
        ' exactly, so the first matching entry wins.
        Dim Results As List(Of KNXGroupAddresPair) = GroupAddressTable.FindAll(Function(c) c.dvRef = dvRef)
        For Each item In Results
            If item.GroupAddress = GroupAddress Then
                Return item.DPT
            End If
        Next
        WriteLog("branelorKNX ERROR", "Group Address: " & GroupAddress & " not found for device: " & dvRef, 0, False)
        ' Nothing as an Integer is 0, so a caller receives DPT 0 when the address is not found.
        Return Nothing
    End Function
    ''' <summary>
    ''' Raw 127 gives Int(128/255*100) = 50 and raw 0 gives 0; any result of 99, such as from raw
    ''' 252 or 253, is reported as 100, and raw 254 or 255 already give 100.
    ''' </summary>
    Friend Function DecodeScale100Value(RawValue As Integer) As Integer
        Dim DecodedValue As Integer = Int(((RawValue + 1) / 255) * 100)
        If DecodedValue = 99 Then
            DecodedValue = 100
        End If
        Return DecodedValue
    End Function

    ''' <summary>
    ''' Raw 127 gives Int(128/255*360) = 180, and raw 0 gives 1.
    ''' </summary>
    Friend Function DecodeScale360Value(RawValue As Integer) As Integer
        Dim DecodedValue As Integer = Int(((RawValue + 1) / 255) * 360)
        ' Raw 255 computes 361 and is reported as 360.
        If DecodedValue > 360 Then
            DecodedValue = 360
        End If
        Return DecodedValue
    End Function

    ''' <summary>
    ''' The raw value passes through unchanged, so 0 to 255 map one to one.
    ''' </summary>
    Friend Function DecodeScale255Value(RawValue As Integer) As Integer
        Return RawValue
    End Function
    Friend Function DecodeUnsignedValue(RawValue As Integer) As Integer
        Return RawValue
    End Function

    ''' <summary>
    ''' A byte above 127 is read as two's complement, so 200 gives -56 while 127 stays 127.
    ''' </summary>
    Friend Function DecodeSignedPercentValue(RawValueLSB As Byte) As Integer
        Dim DecodedValue As Integer = RawValueLSB
        If DecodedValue > 127 Then
            DecodedValue = DecodedValue - 256
        End If
        Return DecodedValue
    End Function

    ''' <summary>
    ''' Same two's complement reading as the percent decoder, so 255 gives -1.
    ''' </summary>
    Friend Function DecodeSignedCountValue(RawValueLSB As Byte) As Integer
        Dim DecodedValue As Integer = RawValueLSB
        If DecodedValue > 127 Then
            DecodedValue = DecodedValue - 256
        End If
        Return DecodedValue
    End Function

    Friend Function DecodeUnsignedTwoOctetValue(RawValueMSB As Byte, RawValueLSB As Byte) As Integer
        ' The MSB is widened to Integer before the shift, so 0x01, 0x2C gives 300.
        Return (CInt(RawValueMSB) << 8) + RawValueLSB
    End Function

    Friend Function DecodeSignedTwoOctetValue(RawValueMSB As Byte, RawValueLSB As Byte) As Integer
        Dim DecodedValue As Integer = (CInt(RawValueMSB) << 8) + RawValueLSB
        ' Two's complement: 0xFF, 0xFB gives -5.
        If DecodedValue > 32767 Then DecodedValue -= 65536
        Return DecodedValue
    End Function

    ''' <summary>
    ''' Index 1 holds the high byte and index 0 the low byte, the reverse of the four-octet
    ''' encoders; 300 gives (1)=1 and (0)=44.
    ''' </summary>
    Friend Function EncodeSignedTwoOctect(Value As Double) As Byte()
        Dim RawValue(1) As Byte
        ' A negative value is sent as its two's complement, so -5 gives (1)=255 and (0)=251.
        If Value < 0 Then Value += 65536
        RawValue(1) = Int(Value / (256))
        RawValue(0) = Int(Value - (RawValue(1) * 256))
        Return RawValue
    End Function

    ''' <summary>
    ''' Same byte layout without a sign, so 1000 gives (1)=3 and (0)=232.
    ''' </summary>
    Friend Function EncodeUnSignedTwoOctect(Value As Double) As Byte()
        Dim RawValue(1) As Byte
        RawValue(1) = Int(Value / (256))
        RawValue(0) = Int(Value - (RawValue(1) * 256))
        Return RawValue
    End Function

    Friend Function DecodeTempValue(RawValueMSB As Byte, RawValueLSB As Byte) As Double
        ' The two bytes are passed on in bus order, MSB first.
        Return KNXMantissaDecode(RawValueMSB, RawValueLSB)
    End Function

    ''' <summary>
    ''' 50 percent gives Int(127.5) = 127, which DecodeScale100Value turns back into 50; 100 gives
    ''' 255.
    ''' </summary>
    Friend Function EncodeScale100Value(RawValuePercent As Integer) As Integer
        Return Int((RawValuePercent / 100) * 255)
    End Function

    Friend Function EncodeScale255Value(RawValue As Integer) As Integer
        Return RawValue
    End Function

    ''' <summary>
    ''' 180 degrees gives 127, which DecodeScale360Value turns back into 180.
    ''' </summary>
    Friend Function EncodeScale360Value(RawValue As Integer) As Integer
        Return Int((RawValue / 360) * 255)
    End Function

    Friend Function DecodeAsciiValue(RawValue As Char) As Char
        Return RawValue
    End Function

    Friend Function EncodeAsciiValue(RawValue As Char) As Char
        Return RawValue
    End Function

    ''' <summary>
    ''' True only for Blinds_Open; every other action gives False.
    ''' </summary>
    Friend Function EncodeBlindsOpen(iAction As enumActions) As Boolean
        If iAction = enumActions.Blinds_Open Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Bit 1 is the control flag and bit 0 the state, so Control_On gives 3 and any other value
    ''' gives 2, which DecodeControl reads back as Control_Off.
    ''' </summary>
    Private Function EncodeControl(value As Integer) As Knx.Bus.Common.GroupValues.TwoBit
        Dim Value2Bit As Integer = 0

        If value = enumActions.Control_On Then
            Value2Bit = 3
        Else
            Value2Bit = 2
        End If
        Return New Knx.Bus.Common.GroupValues.TwoBit(Value2Bit)
    End Function

    Friend Function EncodeStep(iAction As enumActions) As Knx.Bus.Common.GroupValues.FourBit
        Dim Value4bit As Integer = 0

        ' Actions above Step_Increase_0 become their distance below Step_Decrease_0; the others
        ' are counted back from Step_Increase_0 with 8 added, which sets bit 3.
        If iAction > enumActions.Step_Increase_0 Then
            Value4bit = enumActions.Step_Decrease_0 - iAction
        Else
            Value4bit = enumActions.Step_Increase_0 - iAction + 8
        End If
        Return New Knx.Bus.Common.GroupValues.FourBit(Value4bit)
    End Function


    ''' <summary>
    ''' The mode byte is the action's offset below TStatMode_Auto, so TStatMode_Auto itself gives 0
    ''' and the bus code depends on the order of the enum members.
    ''' </summary>
    Friend Function EncodeHVACMode(iAction As enumActions) As Byte
        Return enumActions.TStatMode_Auto - iAction
    End Function

    ''' <summary>
    ''' Same offset scheme, counted back from BuildingMode_InUse.
    ''' </summary>
    Friend Function EncodeBuildingMode(iAction As enumActions) As Byte
        Return enumActions.BuildingMode_InUse - iAction
    End Function

    ''' <summary>
    ''' Same offset scheme, counted back from OccupancyMode_Occupied.
    ''' </summary>
    Friend Function EncodeOccupancyMode(iAction As enumActions) As Byte
        Return enumActions.OccupancyMode_Occupied - iAction
    End Function


    ''' <summary>
    ''' The low three bits carry DimStep and bit 3 marks brightening, so a DimStep of 1 gives 9 to
    ''' brighten, 1 to dim and 0 to stop; a DimStep of 0 is read back by DecodeDimStep as a stop.
    ''' </summary>
    Friend Function EncodeDimStep(iAction As enumActions, Optional DimStep As Integer = 1) As Knx.Bus.Common.GroupValues.FourBit
        Dim Value4bit As Integer = 0

        If iAction <> enumActions.Dimmer_Stop_Dim_Action Then
            Value4bit = DimStep
            If iAction = enumActions.Dimmer_Start_Brighten Then
                Value4bit = Value4bit + 8
            End If
        End If
        Return New Knx.Bus.Common.GroupValues.FourBit(Value4bit)
    End Function

    ''' <summary>
    ''' Same layout as EncodeDimStep, with bit 3 marking opening, so a step of 1 gives 9 to open and
    ''' 1 to close.
    ''' </summary>
    Friend Function EncodeBlindsStep(iAction As enumActions, Optional DimStep As Integer = 1) As Knx.Bus.Common.GroupValues.FourBit
        Dim Value4bit As Integer = 0

        If iAction <> enumActions.Blinds_Stop_OpenClose Then
            Value4bit = DimStep
            If iAction = enumActions.Blinds_Start_Opening Then
                Value4bit = Value4bit + 8
            End If
        End If
        Return New Knx.Bus.Common.GroupValues.FourBit(Value4bit)
    End Function

    Friend Function DecodeDimStep(RawValue As Integer) As enumActions
        ' As EncodeDimStep writes it: step code 0 (either direction) is a stop, and bit 3 set
        ' means brighten.
        If (RawValue And 7) = 0 Then
            Return enumActions.Dimmer_Stop_Dim_Action
        ElseIf RawValue > 8 Then
            Return enumActions.Dimmer_Start_Brighten
        ElseIf RawValue < 8 Then
            Return enumActions.Dimmer_Start_Dimming
        Else
            Return -1
        End If
    End Function
    Friend Function DecodeBlindsStep(RawValue As Integer) As enumActions
        ' As EncodeBlindsStep writes it: step code 0 (either direction) is a stop, and bit 3 set
        ' means opening.
        If (RawValue And 7) = 0 Then
            Return enumActions.Blinds_Stop_OpenClose
        ElseIf RawValue > 8 Then
            Return enumActions.Blinds_Start_Opening
        ElseIf RawValue < 8 Then
            Return enumActions.Blinds_Start_Closing
        Else
            Return -1
        End If
    End Function
    Friend Function DecodeControl(RawValue As Integer) As enumActions
        ' Raw 0 or 1 has the control bit clear and means no action; 2 is off and 3 or above is on.
        If RawValue < 2 Then
            Return enumActions.Control_NoAction
        ElseIf RawValue = 2 Then
            Return enumActions.Control_Off
        Else
            Return enumActions.Control_On
        End If
    End Function
    Friend Function DecodeBinary(RawValue As Integer) As enumActions
        ' Any nonzero raw value counts as on.
        If RawValue = 0 Then
            Return enumActions.Binary_Off
        Else
            Return enumActions.Binary_On
        End If

    End Function
    Friend Function DecodeSceneValue(RawValue As Byte) As Integer
        ' Scenes are numbered from 1 here and from 0 on the bus; bit 7 marks a learn, which gives
        ' the negative scene number, so 132 gives -5.
        Dim Scene As Integer = RawValue + 1
        If RawValue > 127 Then
            Scene = 128 - Scene
        End If

        Return Scene
    End Function
    Friend Function EncodeSceneValue(Scene As Integer, Activate As Boolean) As Byte
        ' The sign of Scene is dropped; learn mode comes only from Activate being False, so scene
        ' 5 gives 4 to activate and 132 to learn, the values DecodeSceneValue reads back as 5 and
        ' -5.
        If Scene < 0 Then
            Scene = 0 - Scene
        End If
        If Activate = False Then
            Scene = Scene + 128
        End If
        Scene = Scene - 1
        Return CByte(Scene)
    End Function

    Friend Function EncodeUnsignedFourOctect(Value As Double) As Byte()
        Dim RawValue(3) As Byte

        ' Index 0 is the most significant byte, as the bus sends it. 70000 (0x11170) gives
        ' (0)=0x00, (1)=0x01, (2)=0x11, (3)=0x70.
        RawValue(0) = Int(Value / (256 * 256 * 256))
        ' Each Int drops fractions, so 70000.7 encodes the same as 70000.
        Dim Remainder As Double = Int(Value - (RawValue(0) * (256 * 256 * 256)))
        RawValue(1) = Int(Remainder / (256 * 256))
        Remainder = Int(Remainder - (RawValue(1) * (256 * 256)))
        RawValue(2) = Int(Remainder / (256))
        RawValue(3) = Int(Remainder - (RawValue(2) * 256))
        Return RawValue
    End Function
    Friend Function DecodeUnsignedFourOctet(ValueSet As Byte()) As Double
        ' This expects the same order as the encoder, with index 0 the most significant byte.
        Return (CDbl(ValueSet(0)) * (256 * 256 * 256)) + (ValueSet(1) * (256 * 256)) + (ValueSet(2) * 256) + ValueSet(3)
    End Function
    Friend Function EncodeSignedFourOctect(Value As Double) As Byte()
        ' Two's complement with the most significant byte first, so -5 gives FF FF FF FB.
        Dim RawValue As Byte() = BitConverter.GetBytes(CInt(Value))
        ' BitConverter returns the host's byte order, least significant first on little-endian
        ' machines, so the reversal puts the most significant byte first.
        Array.Reverse(RawValue)
        Return RawValue
    End Function


    Friend Function DecodeSignedFourOctet(ValueSet As Byte()) As Double
        ' Two's complement with the most significant byte first, so FF FF FF FB gives -5.
        Return (CInt(ValueSet(0)) << 24) Or (CInt(ValueSet(1)) << 16) Or (CInt(ValueSet(2)) << 8) Or ValueSet(3)
    End Function
    Friend Function DecodeFloatFourOctet(ValueSet As Byte()) As Single
        'float includes a sign and 8 exponent bits, giving it a range of ±10±38, and 24 significant bits

        Dim copyBytes As Byte() = New Byte(3) {}
        Array.Copy(ValueSet, copyBytes, 4)
        Array.Reverse(copyBytes)
        ' At log level 5 both readings are logged, the bytes as given and reversed, to compare
        ' them.
        WriteLog("branelorKNX DEBUG", "DecodeFloatFourOctet " & BitConverter.ToString(ValueSet) & " original " & BitConverter.ToSingle(ValueSet, 0).ToString & ", reversed " & BitConverter.ToSingle(copyBytes, 0).ToString, 5, False)
        Return BitConverter.ToSingle(copyBytes, 0)

    End Function
    Friend Function EncodeFloatFourOctet(Value As Single) As Byte()
        ' The reverse of the decoder, so 1.0 is sent as 3F 80 00 00.
        Dim Bytes As Byte() = BitConverter.GetBytes(Value)
        Array.Reverse(Bytes)
        Return Bytes
    End Function

    Friend Function DecodeThreeOctet(ValueSet As Byte()) As Integer
        ' Index 0 is the least significant byte here, so 0x40, 0x42, 0x0F gives 1000000.
        Return ValueSet(0) + (ValueSet(1) * 256) + (ValueSet(2) * (256 * 256))
    End Function
    ''' <summary>
    ''' Mirrors DecodeThreeOctet, so 1000000 gives (2)=0x0F, (1)=0x42 and (0)=0x40.
    ''' </summary>
    Friend Function EncodeThreeOctet(Value As Integer) As Byte()
        Dim RawValue(2) As Byte
        Dim tRawValue As Integer = Value

        RawValue(2) = Int(tRawValue / (256 * 256))
        tRawValue = Int((tRawValue - (RawValue(2) * (256 * 256))))
        RawValue(1) = Int(tRawValue / (256))
        RawValue(0) = Int(tRawValue - (RawValue(1) * 256))
        ' The bytes are printed most significant first to the console, outside WriteLog and its
        ' levels.
        Console.WriteLine("EncodeThreeOctet value " & RawValue(2).ToString("X") & " " & RawValue(1).ToString("X") & " " & RawValue(0).ToString("X"))
        Return RawValue
    End Function


#End Region

End Module
