Imports System.IO
Imports System.Text.RegularExpressions

Public Class SettingsPageTests

    <Fact>
    Sub PageShowsTheSettingsTheIniHolds()
        ' Fresh writes these lines below [SETTINGS] in the ini.
        Fresh("IPAddress=127.0.0.1", "Location1=Kitchen", "TimerBasedPoll=True")
        Dim output = Run("function PagePreLoad branelorKNX_Config")
        Assert.Contains("<h4>branelorKNX version ", output)
        Assert.Matches("name = ""IPAddress"" onChange=[^>]* value=""127.0.0.1""", output)
        Assert.Matches("name = ""Location1"" onChange=[^>]* value=""Kitchen""", output)
        Assert.Matches("name=""TimerBasedPoll"" id=""TimerBasedPoll"" onClick=""[^""]*"" checked>", output)
        ' Group addresses from knx.xml are listed with their name and type.
        Assert.Contains("1/9/1 Room temperature - TwoOctet Value Temp (9.001)", output)
    End Sub

    <Fact>
    Sub SavedSettingsGoToTheIniAndTheNextStartUsesThem()
        Fresh()
        ' The last post sends a non-number for the polling frequency.
        Dim output = Run("function PagePreLoad branelorKNX_Config", "post branelorKNX_Config IPAddress=127.0.0.1", "post branelorKNX_Config KNXBusTunnel=checked&PollingFrequency=30&Location1=Garage",
                         "post branelorKNX_Config PollingFrequency=often")
        ' The ini is empty at this start, so the plug-in connects by routing.
        Assert.Contains("KNX connect by routing 224.0.23.12", output)
        ' A setting read for the first time shows the default it stores.
        Assert.Matches("name = ""IPAddress"" onChange=[^>]* value=""192.168.1.94""", output)
        Assert.Matches("name = ""KNXPort"" onChange=[^>]* value=""3671""", output)
        Assert.Matches("name = ""PollingFrequency"" onChange=[^>]* value=""60""", output)
        Assert.Contains("checked='checked' id='GroupAddressStructure2'", output)
        Assert.Contains("IPAddress saved", output)
        Assert.Contains("PollingFrequency refused: ", output)
        ' The ini is read after the run has ended, so every post has been stored by then.
        Dim ini = File.ReadAllText(Path.Combine(Config, "branelorKNX.ini"))
        Assert.Contains("IPAddress=127.0.0.1", ini)
        Assert.Contains("KNXBusTunnel=True", ini)
        ' The form field PollingFrequency is stored under the key "Polling Frequency".
        Assert.Contains("Polling Frequency=30", ini)
        Assert.Contains("Location1=Garage", ini)
        ' A run with no steps just starts and quits, and the saved tunnel setting now takes
        ' effect.
        Assert.Contains("KNX connect by tunnel 127.0.0.1:3671", Run())
    End Sub

    <Fact>
    Sub CreatesDevicesWithFeaturesOrFromPickedAddresses()
        Fresh()
        ' %2F is an encoded "/", so these picks are 1/1/1 and 1/9/1.
        Dim output = Run("post branelorKNX_Config CreateDevice=2", "post branelorKNX_Config GA1%2F1%2F1=checked&GA1%2F9%2F1=checked",
                         "post branelorKNX_Config CreateAllDevices=1", "devices")
        Assert.Contains("Created device with features 4, 5", output)
        Assert.Contains("4 Feature ""New First Feature"" interface=branelorKNX", output)
        Assert.Contains("5 Feature ""New Second Feature"" interface=branelorKNX", output)
        Assert.Contains("Created devices for 1/1/1, 1/9/1", output)
        ' Captures the ref of the light's feature so that it can be controlled in a later run.
        Dim light = Regex.Match(output, "(\d+) Feature ""Kitchen light"" .* type=""branelorKNX 1001"" controls=\[-11001=On").Groups(1).Value
        Assert.Matches("Feature ""Room temperature"" .* type=""branelorKNX -9001""", output)
        Assert.Contains("KNX write 1/1/1 01", Run("control " & light & " -11001"))
    End Sub

    <Fact>
    Sub ReflectiveCallsRunPublicMembersOnly()
        Fresh()
        ' Name is read once and then set to Other.
        Dim output = Run("function UpdateStatusNow 2", "function NoSuchFunction", "property Name", "property Name Other", "property NoSuchProperty 1")
        Assert.Contains("Result: Ignore", output)
        ' Carriage returns are removed so that the check holds for either line ending; an unknown
        ' function prints an empty result.
        Assert.Contains("Result: " & vbLf, output.Replace(vbCr, ""))
        ' Both the read and the attempted set print branelorKNX, so the value stays the same.
        Assert.Equal(2, Regex.Matches(output, "Name = branelorKNX").Count)
        Assert.Contains("NoSuchProperty = " & vbLf, output.Replace(vbCr, ""))
    End Sub

End Class
