Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification

Public Class StartTests

    <Fact>
    Sub StartRegistersPagesCreatesTheRootOnceAndStops()
        Fresh()
        ' Each Run output holds the start-up log first and ends with the stop log, so one call
        ' checks both page registration and the closing of the bus.
        Dim first = Run("devices")
        Assert.Contains("Page registered: branelorKNX/KNX.html (Config)", first)
        Assert.Contains("Page registered: branelorKNX/branelorKNX.pdf (Doc)", first)
        Assert.Contains("Info branelorKNX: branelorKNX now started.", first)
        ' Matches takes a regular expression, so the brackets around the control list are escaped
        ' here, unlike the plain Contains checks elsewhere.
        Assert.Matches("2 Feature ""KNX_Root"" interface=branelorKNX value=0 status="""" type=""branelorKNX 999998"" controls=\[-99001=Connect, -99002=Disconnect\]", first)
        ' Stopping closes the bus connection.
        Assert.EndsWith("Status is: Closed", first.TrimEnd())

        ' A second run over the same devices must not add a third device, so the root from the
        ' first run is reused rather than created again.
        Dim second = Run("devices")
        Assert.DoesNotContain("3 Device", second)
    End Sub

    <Fact>
    Sub RootControlsConnectAndDisconnectTheBus()
        Fresh()
        ' Disconnect, list devices, send a telegram, reconnect, then list again: the root shows
        ' value 2 while the bus is down, and value 0 once Connect has run.
        Dim output = Run("control 2 -99002", "devices", "knx 1/1/1 01", "control 2 -99001", "devices")
        Assert.Contains("Status is: Closed", output)
        Assert.Contains("2 Feature ""KNX_Root"" interface=branelorKNX value=2 ", output)
        Assert.Contains("value=0 ", DeviceLine(output, 2))
    End Sub

    <Fact>
    Sub GeneralTimerReconnectsABrokenTunnel()
        ' These settings select a tunnel connection with keep-alive to the loopback address, the
        ' case the timer handler reconnects.
        Fresh("KNXBusTunnel=True", "ConnectionKeepAlive=True", "IPAddress=127.0.0.1")
        ' The timer handler is called directly with no sender or event arguments, between the
        ' Disconnect and the device listing.
        Dim output = Run("control 2 -99002", Sub() branelorKNX.GeneralTimer_Elapsed(Nothing, Nothing), "devices")
        ' Splitting on the phrase gives one more piece than it has occurrences, so three pieces
        ' mean two connects: one at start and one from the timer.
        Assert.Equal(2, output.Split({"Status is: Connected"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("value=0 ", DeviceLine(output, 2))
    End Sub

    <Fact>
    Sub StatusIsOk()
        Fresh()
        Assert.Contains("Status: Ok", Run("status"))
    End Sub

    <Fact>
    Sub OlderIzKnxDevicesAreUpgraded()
        Fresh()
        Dim host As New StandInHost
        ' An old root is recognised by its izKNX interface together with the "KNX Root Device"
        ' subtype set just below.
        Dim oldRoot = host.CreateDevice(DeviceFactory.CreateDevice("izKNX").WithName("KNX Root").PrepareForHs())
        host.UpdatePropertyByRef(oldRoot, EProperty.DeviceType, New TypeInfo With {.SubTypeDescription = "KNX Root Device"})
        ' An izKNX feature whose "izknxped" holds these pairs (address:DPT), or this text.
        Dim oldFeature = Function(pairs As String(), text As String)
                             Dim device = host.CreateDevice(DeviceFactory.CreateDevice("izKNX").WithName("Old light").PrepareForHs())
                             Dim ref = host.CreateFeatureForDevice(FeatureFactory.CreateFeature("izKNX").WithName("Old light").PrepareForHsDevice(device))
                             Using stream As New MemoryStream
                                 ' Each "address:DPT" pair becomes a group address pair on the new
                                 ' feature, with the DPT parsed as an integer; the serialized list
                                 ' is stored as Base64.
                                 Call New BinaryFormatter().Serialize(stream, pairs.Select(Function(p) New HSPI_izKNX.KNXGroupAddresPair With {
                                     .GroupAddress = p.Split(":"c)(0), .Name = "Old", .dvRef = ref, .DPT = CInt(p.Split(":"c)(1))}).ToList())
                                 Dim ped As New PlugExtraData
                                 ' Given text replaces the serialized list as is, which is how an
                                 ' unreadable entry is made.
                                 ped.AddNamed("izknxped", If(text, Convert.ToBase64String(stream.ToArray())))
                                 host.UpdatePropertyByRef(ref, EProperty.PlugExtraData, ped)
                             End Using
                             Return ref
                         End Function
        Dim feature = oldFeature({"1/1/1:1001", "1/9/1:9001"}, Nothing)
        ' An On button with target 1 is added, so the upgraded controls can be checked.
        host.AddStatusControlToFeature(feature, New Controls.StatusControl(Controls.EControlType.Button) With {.ControlUse = Controls.EControlUse.On, .TargetValue = 1, .Label = "On"})
        ' A pair with no address leaves an empty entry in the type list.
        Dim scene = oldFeature({":1001", "1/17/1:17001"}, Nothing)
        Dim unreadable = oldFeature({}, "not a list")

        ' In the run that upgrades, the pairs stand under this plug-in's own name: controls and telegrams reach them.
        Dim output = Run("devices", "control " & feature & " -11001", "knx 1/9/1 0C1A", "control " & scene & " 5", "devices")
        Assert.Contains("type=""branelorKNX 1001;-9001"" controls=[-11001=On", DeviceLine(output, feature))
        Assert.Contains("Feature ""KNX Root"" interface=branelorKNX value=0 status="""" type=""branelorKNX 999998""", DeviceLine(output, oldRoot))
        ' No fresh root with Connect and Disconnect controls is made, because the old root is
        ' taken over.
        Assert.DoesNotContain("type=""branelorKNX 999998"" controls=[-99001", output)
        ' The feature's two pairs and the scene's two pairs give the four addresses.
        Assert.Contains("Plug-in has 4 Group Addresses configured", output)
        Assert.Contains("KNX write 1/1/1 01", output)
        Assert.Contains("value=21 ", DeviceLine(output, feature))
        Assert.Contains("KNX write 1/17/1 04", output)
        ' A list that can't be read stays as it was, and the log says so.
        Assert.Contains("Error branelorKNX: Unable to read izknxped: ", output)
        Assert.Contains("interface=izKNX", DeviceLine(output, unreadable))
        ' Read back through a new StandInHost, the unreadable feature still holds its izknxped
        ' entry.
        Assert.True(DirectCast(New StandInHost().GetPropertyByRef(unreadable, EProperty.PlugExtraData), PlugExtraData).Named.ContainsKey("izknxped"))
    End Sub

End Class
