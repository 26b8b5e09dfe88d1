Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification

Public Class StartTests

    <Fact>
    Sub StartRegistersPagesCreatesTheRootOnceAndStops()
        Fresh()
        Dim first = Run("devices")
        Assert.Contains("Page registered: branelorKNX/KNX.html (Config)", first)
        Assert.Contains("Page registered: branelorKNX/branelorKNX.pdf (Doc)", first)
        Assert.Contains("Info branelorKNX: branelorKNX now started.", first)
        Assert.Matches("2 Feature ""KNX_Root"" interface=branelorKNX value=0 status="""" type=""branelorKNX 999998"" controls=\[-99001=Connect, -99002=Disconnect\]", first)
        ' Stopping closes the bus connection.
        Assert.EndsWith("Status is: Closed", first.TrimEnd())

        Dim second = Run("devices")
        Assert.DoesNotContain("3 Device", second)
    End Sub

    <Fact>
    Sub RootControlsConnectAndDisconnectTheBus()
        Fresh()
        Dim output = Run("control 2 -99002", "devices", "knx 1/1/1 01", "control 2 -99001", "devices")
        Assert.Contains("Status is: Closed", output)
        Assert.Contains("2 Feature ""KNX_Root"" interface=branelorKNX value=2 ", output)
        Assert.Contains("value=0 ", DeviceLine(output, 2))
    End Sub

    <Fact>
    Sub GeneralTimerReconnectsABrokenTunnel()
        Fresh("KNXBusTunnel=True", "ConnectionKeepAlive=True")
        Dim output = Run("control 2 -99002", Sub() branelorKNX.GeneralTimer_Elapsed(Nothing, Nothing), "devices")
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
        Dim oldRoot = host.CreateDevice(DeviceFactory.CreateDevice("izKNX").WithName("KNX Root").PrepareForHs())
        host.UpdatePropertyByRef(oldRoot, EProperty.DeviceType, New TypeInfo With {.SubTypeDescription = "KNX Root Device"})
        Dim device = host.CreateDevice(DeviceFactory.CreateDevice("izKNX").WithName("Old light").PrepareForHs())
        Dim feature = host.CreateFeatureForDevice(FeatureFactory.CreateFeature("izKNX").WithName("Old light").PrepareForHsDevice(device))
        Dim oldPairs As New List(Of HSPI_izKNX.KNXGroupAddresPair) From {
            New HSPI_izKNX.KNXGroupAddresPair With {.GroupAddress = "1/1/1", .Name = "Kitchen light", .dvRef = feature, .DPT = 1001}}
        Using stream As New MemoryStream
            Call New BinaryFormatter().Serialize(stream, oldPairs)
            Dim ped As New PlugExtraData
            ped.AddNamed("izknxped", Convert.ToBase64String(stream.ToArray()))
            host.UpdatePropertyByRef(feature, EProperty.PlugExtraData, ped)
        End Using

        Dim output = Run("devices")
        Assert.Contains("interface=branelorKNX value=-9999 status="""" type=""branelorKNX 1001""", DeviceLine(output, feature))
        Assert.Contains("Feature ""KNX Root"" interface=branelorKNX value=0 status="""" type=""branelorKNX 999998""", DeviceLine(output, oldRoot))
        Assert.DoesNotContain("type=""branelorKNX 999998"" controls=[-99001", output)
        ' The pair now stands under this plug-in's own name, and the bus reaches it.
        Assert.Contains("value=-11001 ", DeviceLine(Run("knx 1/1/1 01", "devices"), feature))
    End Sub

End Class
