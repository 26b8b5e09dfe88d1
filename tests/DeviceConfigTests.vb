''' <summary>
''' Covers the per-device configuration page from start to finish: the page's row layout, saving
''' rows and the feature setup that follows, and what the page shows again after a restart. It also
''' covers validation that refuses a save and row deletion. Each test starts from Fresh and builds
''' its device with MakeDevice, whose refs are the device and then its features. Rows are sent as
''' devsave commands from SaveRows, and devconfig and devices listings show the result. Each Run
''' call is a separate start of the plug-in, so later runs see only what earlier saves stored.
''' </summary>
Public Class DeviceConfigTests

    <Fact>
    Sub PageShowsARowPerPairAndABlankRowPerFeature()
        Fresh()
        Dim refs = MakeDevice(2)
        ' Row ids combine the feature ref with the row index, so feature refs 2 and 3 give Row2_
        ' and Row3_.
        Dim output = Run("devconfig " & refs(0))
        Assert.Contains("Row2_0 Feature 1 - New Feature", output)
        Assert.Contains("Row2_1 Feature 1 -  New Group Address", output)
        Assert.Contains("Row3_0 Feature 2 - New Feature", output)
        Assert.Contains("  Gro3_1 Group Address: none [0]", output)
        ' A feature with no pairs has only its blank row.
        Assert.DoesNotContain("Row2_2", output)
    End Sub

    <Fact>
    Sub SavingRowsStoresThePairsAndSetsUpTheFeature()
        Fresh()
        Dim refs = MakeDevice(2)
        Dim f = refs(1)
        ' Feature f gets two saves, one row more each time; the second feature gets one. A listing
        ' is taken before and after a 21-degree telegram.
        Dim output = Run(SaveRows(refs(0), f, "1/1/1 Control", "1/9/1 Status poll"), SaveRows(refs(0), refs(2), "1/14/56 Control"), "devices", "knx 1/9/1 0C1A", "devices")
        Assert.Contains("Saved: True", output)
        ' A number box whose range holds the Poll button's value is not taken for it.
        Assert.Contains("controls=[TextBoxNumber", DeviceLine(output, refs(2)))
        Dim line = DeviceLine(output, f)
        ' A status pair's type code is listed negated next to the control pair's code.
        Assert.Contains("value=21 status="""" type=""branelorKNX 1001;-9001"" controls=[", line)
        Assert.Contains("-11001=On, -11002=Off, -11003=Toggle", line)
        ' Splitting on the label counts its occurrences; exactly one Poll button is expected.
        Assert.Equal(1, line.Split({"-99003=Poll"}, StringSplitOptions.None).Length - 1)

        ' After a restart the rows come from the stored pairs, and the bus still reaches them.
        output = Run("devconfig " & refs(0), "knx 1/9/1 8A24", "devices")
        Assert.Contains("Act2_0 Action: Control [1]", output)
        ' The label comes from the name and type in knx.xml.
        Assert.Contains("Gro2_0 Group Address: 1/1/1 Kitchen light - Switch (1.001)", output)
        Assert.Contains("Act2_1 Action: Status [2]", output)
        Assert.Contains("Pol2_1 Poll: on", output)
        ' A blank row follows the two stored pairs.
        Assert.Contains("Gro2_2 Group Address: none [0]", output)
        Assert.Contains("value=-30 ", DeviceLine(output, f))
    End Sub

    <Fact>
    Sub DuplicateAddressesAndTwoPolledRowsAreRefusedAndDeleteRemovesARow()
        Fresh()
        Dim refs = MakeDevice(1)
        ' Every save gives feature ref 2 two rows: 1/1/1 and a second address appended after this
        ' prefix.
        Dim save = "devsave " & refs(0) & " Gro2_0=1/1/1 Gro2_1="
        ' The first save repeats 1/1/1; the second sets both rows to polled.
        Dim output = Run(save & "1/1/1", save & "1/1/2 Pol2_0=true Pol2_1=true", "devices")
        Assert.Contains("Refused: Duplicate GroupAddress entries exist", output)
        Assert.Contains("Refused: Polling can only be setup on one GroupAddress entry per device", output)
        ' Both saves are refused, so the feature keeps an empty type and no controls.
        Assert.Contains("type="""" controls=[]", DeviceLine(output, 2))

        ' Deleting row 0 moves 1/1/2 up to index 0.
        output = Run(save & "1/1/2", "devsave " & refs(0) & " Del2_0=true", "devconfig " & refs(0))
        Assert.Contains("Gro2_0 Group Address: 1/1/2 Kitchen light status", output)
        Assert.Contains("Gro2_1 Group Address: none [0]", output)
        Assert.DoesNotContain("Row2_2", output)
    End Sub

End Class
