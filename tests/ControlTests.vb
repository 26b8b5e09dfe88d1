Imports System.Text.RegularExpressions

Public Class ControlTests
    Private f As Integer

    ''' <summary>A feature with these rows saved, then the commands, with {f} standing for its ref.</summary>
    Private Function Press(rows As String(), ParamArray commands As String()) As String
        Fresh()
        Dim refs = MakeDevice(1)
        f = refs(1)
        ' Script flattens the String() arrays in order. The "devices" listing gives PressLabels
        ' the button values.
        Return Run(SaveRows(refs(0), f, rows), "devices", commands.Select(Function(c) c.Replace("{f}", f.ToString)).ToArray())
    End Function

    ''' <summary>Presses the buttons with these labels on the feature that Press set up.</summary>
    Private Function PressLabels(setup As String, ParamArray labels As String()) As String
        ' Reads the listing from the output passed in, so it must contain the "devices" step.
        Dim line = DeviceLine(setup, f)
        ' Each label is a regex fragment matched as value=label followed by "," or "]" in the
        ' controls list, which is why "Step \+ 3" escapes the plus sign.
        Return Run(labels.Select(Function(l) "control " & f & " " & Regex.Match(line, "(-?\d+)=" & l & "[,\]]").Groups(1).Value).ToArray())
    End Function

    <Fact>
    Sub SwitchSendsOnOffAndToggles()
        ' Toggle sends the opposite of the last value received: 01 after 00 arrives, and 00 after
        ' 01.
        Dim output = Press({"1/1/1 Control"}, "control {f} -11001", "control {f} -11002", "knx 1/1/1 00", "control {f} -11003", "knx 1/1/1 01", "control {f} -11003")
        Assert.Contains("1/1/1 01 | 1/1/1 00 | 1/1/1 01 | 1/1/1 00", Writes(output))
    End Sub

    <Fact>
    Sub SwitchControlButtonsSendWhatTheirLabelsSay()
        Dim output = PressLabels(Press({"1/2/1 Control"}), "Control_On", "Control_Off")
        Assert.Contains("1/2/1 03 | 1/2/1 02", Writes(output))
        ' On the control address, toggle flips between 02 and 03 according to the last byte
        ' received.
        output = Run("knx 1/2/1 02", "control " & f & " -21003", "knx 1/2/1 03", "control " & f & " -21003")
        Assert.Contains("1/2/1 03 | 1/2/1 02", Writes(output))
    End Sub

    <Fact>
    Sub StepButtonsSendTheirStepCodes()
        Dim output = PressLabels(Press({"1/3/1 Control"}), "Step \+ 3", "Step - 2")
        ' Step + 3 sets bit 3 with step code 3, giving 0B; Step - 2 is just 02.
        Assert.Contains("1/3/1 0B | 1/3/1 02", Writes(output))
        ' A blind's Stop is step code 0, as the dimmer's is.
        Assert.Contains("KNX write 1/3/2 08", PressLabels(Press({"1/3/2 Control"}), "Stop"))
    End Sub

    <Fact>
    Sub OneByteTwoByteAndFourByteNumbers()
        ' 50 * 255 / 100 = 127.5, which is sent as 80.
        Assert.Contains("KNX write 1/5/1 80", Press({"1/5/1 Control"}, "control {f} 50"))
        ' An angle of 180 scales by 255 / 360 to 127.5, which is also sent as 80.
        Assert.Contains("KNX write 1/5/3 80", Press({"1/5/3 Control"}, "control {f} 180"))
        Assert.Contains("KNX write 1/5/4 C8", Press({"1/5/4 Control"}, "control {f} 200"))
        Assert.Contains("KNX write 1/5/10 07", Press({"1/5/10 Control"}, "control {f} 7"))
        Assert.Contains("KNX write 1/6/1 FB", Press({"1/6/1 Control"}, "control {f} -5"))
        Assert.Contains("KNX write 1/7/1 03 E8", Press({"1/7/1 Control"}, "control {f} 1000"))
        Assert.Contains("KNX write 1/8/1 FF FB", Press({"1/8/1 Control"}, "control {f} -5"))
        ' 70000 is 0x00011170, sent most significant byte first.
        Assert.Contains("KNX write 1/12/1 00 01 11 70", Press({"1/12/1 Control"}, "control {f} 70000"))
        Assert.Contains("KNX write 1/13/1 FF FF FF FB", Press({"1/13/1 Control"}, "control {f} -5"))
    End Sub

    <Fact>
    Sub TwoByteFloat()
        Assert.Contains("KNX write 1/9/1 0C 1A", Press({"1/9/1 Control"}, "control {f} 21"))
    End Sub

    <Fact>
    Sub TimeDateAndFourByteFloat()
        Dim day = CInt(Now.DayOfWeek)
        ' DayOfWeek counts Sunday as 0, but the telegram's day field runs from Monday = 1 to
        ' Sunday = 7.
        If day = 0 Then day = 7
        ' The expected first byte puts the day in bits 7 to 5 and hour 14 below it, so this check
        ' follows the machine's clock.
        Assert.Contains("KNX write 1/10/1 " & ((day << 5) Or 14).ToString("X2") & " 1E 05", Press({"1/10/1 Control"}, "control {f} 52205"))
        Dim days = (New Date(2026, 12, 15) - New Date(1, 1, 1)).Days
        ' The day count is the reverse of the one in the bus test and encodes as 15, 12 and 26.
        Assert.Contains("KNX write 1/11/1 0F 0C 1A", Press({"1/11/1 Control"}, "control {f} " & days))
        ' 1500 as an IEEE single is 44BB8000.
        Assert.Contains("KNX write 1/14/56 44 BB 80 00", Press({"1/14/56 Control"}, "control {f} 1500"))
    End Sub

    <Fact>
    Sub ModeButtonsSendTheModeByte()
        Assert.Contains("KNX write 1/20/2 02", PressLabels(Press({"1/20/2 Control"}), "Protection"))
        Assert.Contains("KNX write 1/20/3 01", PressLabels(Press({"1/20/3 Control"}), "Standby"))
        Dim output = PressLabels(Press({"1/20/102 Control"}), "Comfort", "Building Protection")
        ' Comfort sends 01 and Building Protection sends 04.
        Assert.Contains("1/20/102 01 | 1/20/102 04", Writes(output))
        ' Next and Previous step from the mode that came in last (Comfort).
        output = Run("knx 1/20/102 01", "control " & f & " -43001", "control " & f & " -43002")
        Assert.Contains("1/20/102 02 | 1/20/102 00", Writes(output))
    End Sub

    <Fact>
    Sub TypedTextGoesOnTheBus()
        ' "Hello" fills five bytes, and nine zero bytes pad the telegram to fourteen.
        Assert.Matches("KNX write 1/16/0 48 65 6C 6C 6F( 00){9}\r?\n", Press({"1/16/0 Control"}, "control {f} 0 Hello"))
        Assert.Contains("KNX write 1/4/1 41", Press({"1/4/1 Control"}, "control {f} 0 A"))
    End Sub

    <Fact>
    Sub SceneActivateAndLearn()
        ' Scene 5 goes on the bus as 04, and -5 sets bit 7 for learning, giving 84.
        Dim output = Press({"1/17/1 Control"}, "control {f} 5", "control {f} -5")
        Assert.Contains("1/17/1 04 | 1/17/1 84", Writes(output))
        ' On this type, 64 is sent as 3F, which is the reverse of the reading in the bus test.
        Assert.Contains("KNX write 1/18/1 3F", Press({"1/18/1 Control"}, "control {f} 64"))
    End Sub

    <Fact>
    Sub ColourPickerSendsHueSaturationAndBrightness()
        ' 804020 is R = 128, G = 64, B = 32. Its hue is (64 - 32) / (128 - 32) * 60 = 20 degrees,
        ' which gives 0E; its saturation is 96 / 128 = 0.75, which gives BF; and its brightness
        ' 128 stays 80.
        Dim output = Press({"2/1/1 Control", "2/1/2 Status", "2/1/3 Control", "2/1/4 Status", "2/1/5 Control", "2/1/6 Status"}, "control {f} 0 804020",
                           "knx 2/1/2 A9", "knx 2/1/4 FF", "knx 2/1/6 FF", "devices")
        ' Six pairs still produce exactly one colour picker.
        Assert.Single(Regex.Matches(DeviceLine(output, f), "ColorPicker\(0..16777215\)"))
        Assert.Contains("2/1/1 0E | 2/1/3 BF | 2/1/5 80", Writes(output))
        ' Blue at full saturation and brightness (240 degrees) reads 0000FF.
        Assert.Contains("value=255 ", DeviceLine(output, f))
    End Sub

    <Fact>
    Sub PollButtonReadsTheFirstAddress()
        ' The poll flag is on the second row, but the button reads the first row's address.
        Dim output = Press({"1/1/1 Control", "1/9/1 Status poll"}, "knx 1/1/1 01", "control {f} -99003")
        Assert.Contains("KNX read 1/1/1", output)
    End Sub

    <Fact>
    Sub ControlWithoutAnAddressIsLoggedAndSendsNothing()
        ' A status-only row has no address to write to, so the value finds no command.
        Dim output = Press({"1/9/1 Status"}, "control {f} 21")
        Assert.Contains("Error branelorKNX: Unable to Find Command 21 for device " & f, output)
        Assert.DoesNotContain("KNX write", output)
    End Sub

End Class
