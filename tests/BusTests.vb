Imports System.IO
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification

Public Class BusTests
    Private f As Integer()

    ''' <summary>
    ''' Sets up one feature per row, each on its own device, then runs the commands and lists the
    ''' devices; {0}, {1}... in a command stand for the features, {root} for the root feature.
    ''' </summary>
    Private Function Receive(rows As String(), ParamArray commands As String()) As String
        ' Starting from a clean Config folder gives predictable refs, which the root calculation
        ' below relies on.
        Fresh()
        Dim refs = rows.Select(Function(r) MakeDevice(1)).ToArray()
        f = refs.Select(Function(r) r(1)).ToArray()
        ' Each row makes two refs, a device and its feature, so the root feature is taken to be
        ' the second ref after them; with four rows, that is 2 * 4 + 2 = 10.
        Dim root = 2 * rows.Length + 2
        Dim steps As New List(Of Object)
        For i = 0 To rows.Length - 1
            steps.Add(SaveRows(refs(i)(0), f(i), rows(i)))
        Next
        ' {root} has to be replaced before String.Format runs, because Format throws on a format
        ' item that is not a number.
        steps.AddRange(commands.Select(Function(c) String.Format(c.Replace("{root}", root.ToString), f.Cast(Of Object).ToArray())))
        ' The final listing gives Value the state after every command.
        steps.Add("devices")
        Return Run(steps.ToArray())
    End Function

    ''' <summary>The value and status text of a feature in the last listing.</summary>
    Private Function Value(output As String, ref As Integer) As String
        Dim line = DeviceLine(output, ref)
        ' The slice runs from just after " value=" (7 characters) up to " type=", so a line with
        ' value=21 status="" gives 21 status="".
        Return line.Substring(line.IndexOf(" value=") + 7, line.IndexOf(" type=") - line.IndexOf(" value=") - 7)
    End Function

    <Fact>
    Sub SwitchControlAndStepTelegrams()
        ' Each row is its own feature, so f(i) is the feature for address i; 1/3/1 00 is a step
        ' with code 0.
        Dim r = Receive({"1/1/1", "1/1/2", "1/2/1", "1/3/1"}, "knx 1/1/1 01", "knx 1/1/2 00", "knx 1/2/1 03", "knx 1/3/1 00")
        ' A switch reading 01 takes the On button's value and 00 takes Off's. On the control
        ' address 1/2/1, 03 reads as the first button.
        Assert.Equal({"-11001 status=""""", "-11002 status=""""", "-21001 status=""""", "-31003 status="""""}, f.Select(Function(x) Value(r, x)))
        ' Bit 3 is the direction (set: brighten), and step code 0 is a stop either way.
        Assert.Equal({"-31002", "-31003", "-31001"}, {"01", "08", "0C"}.Select(Function(b) Value(Run("knx 1/3/1 " & b, "devices"), f(3)).Split(" "c)(0)))
    End Sub

    <Fact>
    Sub NumberTelegrams()
        Dim r = Receive({"1/5/1", "1/5/3", "1/5/4", "1/5/10", "1/6/1", "1/7/1", "1/8/1", "1/12/1", "1/13/1", "1/14/56"},
                        "knx 1/5/1 80", "knx 1/5/3 B7", "knx 1/5/4 C8", "knx 1/5/10 07", "knx 1/6/1 FB", "knx 1/7/1 03E8",
                        "knx 1/8/1 FFFB", "knx 1/12/1 80011170", "knx 1/13/1 FFFFFFFB", "knx 1/14/56 44BB8000")
        ' Signed types read FB, FFFB and FFFFFFFB as -5, and 03E8 reads as 1000. The unsigned
        ' four-byte 80011170 is 2147483648 + 70000 = 2147553648.
        Assert.Equal({"50", "259", "200", "7", "-5", "1000", "-5", "2147553648", "-5", "1500"}, f.Select(Function(x) Value(r, x).Split(" "c)(0)))
        ' On the angle address, a full byte FF reads as 360.
        Assert.StartsWith("360 ", Value(Run("knx 1/5/3 FF", "devices"), f(1)))
    End Sub

    <Fact>
    Sub TwoByteFloatTelegrams()
        Dim r = Receive({"1/9/1", "1/9/2"}, "knx 1/9/1 0C1A", "knx 1/9/2 8A24")
        ' 0C1A has exponent 1 and mantissa 0x41A = 1050, so 0.01 * 1050 * 2 = 21.
        Assert.StartsWith("21 ", Value(r, f(0)))
        ' 8A24 has its sign bit set, exponent 1, and a mantissa of 548 - 2048 = -1500, so 0.01 *
        ' -1500 * 2 = -30.
        Assert.StartsWith("-30 ", Value(r, f(1)))
    End Sub

    <Fact>
    Sub TimeDateAndTextTelegrams()
        Dim r = Receive({"1/10/1", "1/11/1", "1/16/0", "1/4/1"}, "knx 1/10/1 2E1E05", "knx 1/11/1 0F0C1A", "knx 1/16/0 48656C6C6F00", "knx 1/4/1 41")
        ' 2E holds day 1 (Monday) in its top three bits and hour 14 in the rest; 1E is 30 minutes
        ' and 05 is 5 seconds, so 14 * 3600 + 30 * 60 + 5 = 52205.
        Assert.Equal("52205 status=""Mon 14:30:05""", Value(r, f(0)))
        ' 0F 0C 1A is day 15, month 12, year 26. The value is a count of days since 1 January of
        ' year 1, and the status is the date in the current culture's short format.
        Assert.Equal((New Date(2026, 12, 15) - New Date(1, 1, 1)).Days & " status=""" & New Date(2026, 12, 15).ToString("d") & """", Value(r, f(1)))
        ' The text telegram stops at its zero byte.
        Assert.EndsWith("status=""Hello""", Value(r, f(2)))
        Assert.EndsWith("status=""A""", Value(r, f(3)))
    End Sub

    <Fact>
    Sub SceneAndModeTelegrams()
        Dim r = Receive({"1/17/1", "1/18/1", "1/20/102", "1/20/2", "1/20/3"}, "knx 1/17/1 3F", "knx 1/18/1 84", "knx 1/20/102 01", "knx 1/20/2 02", "knx 1/20/3 01")
        ' The scene byte 3F (63) reads as scene 64.
        Assert.StartsWith("64 ", Value(r, f(0)))
        Assert.StartsWith("-9999 ", Value(r, f(1)))
        ' Modes read as the action values of their buttons: Comfort, Protection, Standby.
        Assert.Equal({"-43004", "-44003", "-45002"}, f.Skip(2).Select(Function(x) Value(r, x).Split(" "c)(0)))
        ' With bit 7 set, 84 reads as a negative scene number.
        Assert.StartsWith("-5 ", Value(Run("knx 1/17/1 84", "devices"), f(0)))
    End Sub

    <Fact>
    Sub ColourComponentsCombineIntoRgb()
        ' The single string is split on "|", so one feature holds all six pairs.
        Dim r = Receive({"2/1/1 Control|2/1/2 Status|2/1/3 Control|2/1/4 Status|2/1/5 Control|2/1/6 Status"}, "knx 2/1/2 15", "knx 2/1/4 FF", "knx 2/1/6 FF")
        ' The three status bytes arrive as separate telegrams, and together they set one combined
        ' RGB value.
        Assert.StartsWith("16745472 ", Value(r, f(0)))
    End Sub

    <Fact>
    Sub UnknownAddressesAndTheRootAreNotUpdated()
        ' The root is built by hand so that its feature carries a pair for 1/1/1, as any other
        ' feature would.
        Fresh()
        Dim host As New StandInHost
        Dim root = host.CreateDevice(DeviceFactory.CreateDevice("branelorKNX").WithName("KNX_Root").PrepareForHs())
        Dim feature = host.CreateFeatureForDevice(FeatureFactory.CreateFeature("branelorKNX").WithName("KNX_Root").PrepareForHsDevice(root))
        ' This subtype description is what marks the feature as the root.
        host.UpdatePropertyByRef(feature, EProperty.DeviceType, New TypeInfo With {.SubTypeDescription = "branelorKNX 999998"})
        Dim ped As New PlugExtraData
        ped.AddNamed(branelorKNX.PEDName, "[{""dvRef"":" & feature & ",""GroupAddress"":""1/1/1"",""DPT"":1001,""Action"":1001}]")
        host.UpdatePropertyByRef(feature, EProperty.PlugExtraData, ped)

        Dim before = Run("devices")
        ' 1/1/1 is paired only with the root; 3/3/3 is paired with nothing.
        Dim after = Run("knx 1/1/1 01", "knx 3/3/3 01", "devices")
        ' Comparing whole lines shows that neither value nor status changed.
        Assert.Equal(DeviceLine(before, feature), DeviceLine(after, feature))
        ' An unknown address must not create a device at the next ref.
        Assert.DoesNotContain("3 Device", after)
    End Sub

    <Fact>
    Sub PollReadsThePolledPair()
        ' Only row {0} is marked for polling. Sending -99002 to the root makes the last poll of
        ' {0} fail, while -99001 comes before the first poll. The three polls have to produce Ok,
        ' Ignore and ErrorContacting between them.
        Dim r = Receive({"1/9/1 Status poll", "1/9/2 Status"}, "knx 1/9/1 0C1A", "control {root} -99002", "knx 1/9/1 8A24", "control {root} -99001",
                        "poll {0}", "devices", "poll {1}", "control {root} -99002", "poll {0}")
        Assert.Contains("Poll: Ok", r)
        Assert.Contains("Poll: Ignore", r)
        Assert.Contains("Poll: ErrorContacting", r)
        Assert.Contains("Error branelorKNX: Error reading Group Address: 1/9/1", r)
        ' The listing in the middle was taken after 8A24 arrived, and Value reads the last
        ' listing.
        Assert.StartsWith("-30 ", Value(r, f(0)))
    End Sub

    <Fact>
    Sub StartUpReadsEveryPairAndTheTimerPollsThePolledOnes()
        ' One feature holds a polled status pair and a control pair.
        Dim r = Receive({"1/9/1 Status poll|1/1/1 Control"})
        ' With no commands, the script sleeps 2.5 s and then returns "quit".
        Dim output = Run(TimeSpan.FromSeconds(2.5))
        ' The number of pieces after a split, minus one, is how many times the text occurs.
        Assert.Equal(1, output.Split({"KNX read 1/1/1"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(2, output.Split({"KNX read 1/9/1"}, StringSplitOptions.None).Length - 1)

        ' The ini is written between runs, so only the second start reads it.
        File.WriteAllLines(Path.Combine(Config, "branelorKNX.ini"), {"[SETTINGS]", "TimerBasedPoll=True", "Polling Frequency=1"})
        output = Run(TimeSpan.FromSeconds(2.5))
        Assert.Equal(1, output.Split({"KNX read 1/1/1"}, StringSplitOptions.None).Length - 1)
        ' With a one-second timer, 1/9/1 is read at start-up and about once a second after that;
        ' the range allows for timer jitter.
        Assert.InRange(output.Split({"KNX read 1/9/1"}, StringSplitOptions.None).Length - 1, 4, 5)
    End Sub

End Class
