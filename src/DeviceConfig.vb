Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk.Devices

Partial Module branelorKNX

    ''' <summary>
    ''' One row of the device config page for one pair of a feature. Each view id starts with the three
    ''' letters OnDeviceConfigChange reads and ends with the feature ref and the row index.
    ''' </summary>
    Friend Function BuildSingleActionPair(pair As KNXGroupAddresPair, index As Integer, featureRef As Integer) As ViewGroup
        Dim sId As String = featureRef.ToString & "_" & index.ToString
        Dim vg As New ViewGroup("Row" & sId, CStr(hs.GetPropertyByRef(featureRef, EProperty.Name)) & " - " & pair.Name)

        Dim action As enumKNXActions = enumKNXActions.Default
        If pair.Action > 0 Then action = enumKNXActions.Control
        If pair.Action < 0 Then action = enumKNXActions.Status
        vg.AddView(New SelectListView("Act" & sId, "Action", ActionPairTable.Select(Function(kv) kv.Key).ToList(), ESelectListType.DropDown, action))

        ' The options follow GAXMLDictionary's key order, which OnDeviceConfigChange maps the
        ' selection back through; the first key " " is "none".
        Dim addresses As New List(Of String)
        Dim selected As Integer = 0
        For Each ga In GAXMLDictionary
            If ga.Key = pair.GroupAddress Then selected = addresses.Count
            addresses.Add(If(ga.Key = " ", "none", GroupAddressDisplay(ga.Key)))
        Next
        vg.AddView(New SelectListView("Gro" & sId, "Group Address", addresses, ESelectListType.DropDown, selected))

        vg.AddView(New ToggleView("Pol" & sId, "Poll", pair.PollMe))
        Dim scale As KNXScale = PEDGetScale(featureRef)
        vg.AddView(New InputView("Min" & sId, "Minimum", scale.Minimum, EInputType.Number))
        vg.AddView(New InputView("Max" & sId, "Maximum", scale.Maximum, EInputType.Number))
        vg.AddView(New ToggleView("Del" & sId, "Delete", False))
        Return vg
    End Function

    ''' <summary>
    ''' A group address of knx.xml as the pages show it: address, name and type.
    ''' </summary>
    Friend Function GroupAddressDisplay(ga As String) As String
        Return ga & " " & GAXMLDictionary(ga).Name & " - " & DPTtoTypeDisplay(GAXMLDictionary(ga).DPT)
    End Function

    ''' <summary>
    ''' The feature's pairs as the saved page shows them, one for each of its rows in colData; rows
    ''' marked Del or with no group address are left out. A changed minimum or maximum is stored as
    ''' the feature's KNXScale.
    ''' </summary>
    Friend Function ExtractActionPairs(featureRef As Integer, colData As Dictionary(Of String, String)) As List(Of KNXGroupAddresPair)
        Dim pairs As New List(Of KNXGroupAddresPair)
        Dim stored As KNXScale = PEDGetScale(featureRef)
        Dim scale As New KNXScale With {.Minimum = stored.Minimum, .Maximum = stored.Maximum}
        Dim index As Integer = 0
        While colData.ContainsKey("Act" & featureRef.ToString & "_" & index.ToString)
            Dim sId As String = featureRef.ToString & "_" & index.ToString
            index += 1
            If colData.ContainsKey("Min" & sId) AndAlso colData("Min" & sId) <> stored.Minimum Then scale.Minimum = colData("Min" & sId)
            If colData.ContainsKey("Max" & sId) AndAlso colData("Max" & sId) <> stored.Maximum Then scale.Maximum = colData("Max" & sId)
            If colData("Del" & sId) = True.ToString OrElse Not colData.ContainsKey("Gro" & sId) OrElse colData("Gro" & sId).Trim() = "" Then Continue While

            Dim pair As New KNXGroupAddresPair
            pair.dvRef = featureRef
            pair.GroupAddress = colData("Gro" & sId)
            Dim entry As GAXML = GAXMLDictionary(pair.GroupAddress)
            pair.Name = entry.Name
            pair.DPT = DPTtoType(entry.DPT)
            pair.PollMe = CBool(colData("Pol" & sId))
            Select Case CInt(colData("Act" & sId))
                Case enumKNXActions.Control
                    pair.Action = pair.DPT
                Case enumKNXActions.Status
                    pair.Action = -pair.DPT
                Case Else
                    pair.Action = enumActions.Undefined
            End Select
            pairs.Add(pair)
        End While
        If scale.Minimum <> stored.Minimum OrElse scale.Maximum <> stored.Maximum Then PEDAddScale(featureRef, scale)
        Return pairs
    End Function

End Module

''' <summary>
''' Pairs are equal when they have the same group address.
''' </summary>
Public Class ActionPairGAComparer
    Implements IEqualityComparer(Of KNXGroupAddresPair)

    Public Overloads Function Equals(x As KNXGroupAddresPair, y As KNXGroupAddresPair) As Boolean Implements IEqualityComparer(Of KNXGroupAddresPair).Equals
        Return x.GroupAddress = y.GroupAddress
    End Function

    Public Overloads Function GetHashCode(obj As KNXGroupAddresPair) As Integer Implements IEqualityComparer(Of KNXGroupAddresPair).GetHashCode
        Return obj.GroupAddress.GetHashCode()
    End Function
End Class
