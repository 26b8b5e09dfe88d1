Imports System.Text

''' <summary>
''' The plug-in's own settings page (KNX.html): the settings kept in branelorKNX.ini, and the creation of
''' devices. Every change the user makes posts back as form data (name=value pairs joined with &amp;).
''' </summary>
Public Class web_config
    Private ReadOnly sPageName As String
    ''' <summary>Group addresses picked for CreateAllDevices.</summary>
    Private ReadOnly colPicked As New List(Of String)

    Public Sub New(ByVal pageName As String)
        sPageName = pageName
    End Sub

    ''' <summary>
    ''' Builds the page as one HTML string from the current settings, the group address dictionary
    ''' and colPicked; pageName, user, userRights and queryString are not read. Each control is
    ''' named after a case in SaveSetting, and that name is how a posted change finds its setting.
    ''' </summary>
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As Dictionary(Of String, String)) As String
        Dim sb As New StringBuilder
        ' The name given to the constructor becomes the id of the outer div.
        sb.Append("<div id=""" & sPageName & """><h4>" & IFACE_NAME & " version " & CurrentVersion & "</h4>")
        sb.Append(JuiTextBox("IPAddress", "20", IPAddress, "IP address of the KNX IP interface"))
        sb.Append(JuiTextBox("KNXPort", "6", KNXPort, "Port of the KNX IP interface"))
        sb.Append(JuiCheckbox("KNXBusTunnel", "Tunnel (else routing)", KNXBusTunnel, "Connect to the interface by tunnelling"))
        sb.Append(JuiCheckbox("UseNAT", "Use NAT", UseNAT, "Tunnel through NAT"))
        sb.Append(JuiCheckbox("ConnectionKeepAlive", "Keep the connection alive", ConnectionKeepAlive, "Reconnect a broken tunnel"))
        sb.Append(JuiCheckbox("TimerBasedPoll", "Poll on a timer", TimerBasedPoll, "Read the polled group addresses every Polling Frequency seconds"))
        sb.Append(JuiTextBox("PollingFrequency", "6", PollingFrequency.ToString, "Polling Frequency in seconds"))
        sb.Append(JuiTextBox("Location1", "20", Location1, "Location of new devices"))
        sb.Append(JuiCheckbox("IncludeLocation1", "Include Location 1", IncludeLocation1, ""))
        sb.Append(JuiTextBox("Location2", "20", Location2, "Second location of new devices"))
        sb.Append(JuiCheckbox("IncludeLocation2", "Include Location 2", IncludeLocation2, ""))
        ' GroupAddressStructure is stored as 1 to 3, while the radio index starts at 0. That is
        ' why one is subtracted here and added back in SaveSetting: "3 levels" is index 2 and is
        ' stored as 3.
        sb.Append(JuiRadio("GroupAddressStructure", New List(Of String) From {"1 level", "2 levels", "3 levels"}, GroupAddressStructure - 1, "Group address structure"))

        ' Entry 0 is a placeholder that SaveSetting ignores. Entries 1 to 4 pass their number as
        ' the feature count to CreateDeviceAndFeatures.
        Dim colFeatures As New List(Of KeyValuePair(Of String, Integer)) From {New KeyValuePair(Of String, Integer)("Create a new device...", 0)}
        For i As Integer = 1 To 4
            colFeatures.Add(New KeyValuePair(Of String, Integer)("New device with " & i & " feature" & If(i > 1, "s", ""), i))
        Next
        sb.Append(JuiDropdown("CreateDevice", colFeatures, 0, "Its group addresses are set on the device's config page"))

        ' A key that is a single space is left out. Each checkbox is named "GA" plus its key,
        ' which SaveSetting strips off to find the key again. A box is drawn ticked while its
        ' address is in colPicked, so picks survive a redraw of the page.
        For Each ga In GAXMLDictionary.Keys.Where(Function(k) k <> " ")
            sb.Append(JuiCheckbox("GA" & ga, GroupAddressDisplay(ga), colPicked.Contains(ga), ""))
        Next
        sb.Append(JuiButton("CreateAllDevices", "Create a device for each group address picked", ""))
        sb.Append("</div>")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Each name=value pair is decoded and saved in turn, and a pair without "=" is skipped. A
    ''' setting that throws, such as a PollingFrequency that is not a number, adds a refusal line
    ''' and does not stop the remaining pairs. The reply has one line per pair:
    ''' "KNXPort=3671&amp;UseNAT=on" gives "KNXPort saved" and "UseNAT saved".
    ''' </summary>
    Public Function postBackProc(ByVal page As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Dim colResults As New List(Of String)
        For Each sPair As String In data.Split("&"c)
            If Not sPair.Contains("=") Then Continue For
            ' Plus is turned into a space before unescaping, so a literal plus must arrive as %2B.
            ' For example, "Location1=Living+room" saves "Living room".
            Dim sName As String = Uri.UnescapeDataString(sPair.Substring(0, sPair.IndexOf("=")).Replace("+", " "))
            Dim sValue As String = Uri.UnescapeDataString(sPair.Substring(sPair.IndexOf("=") + 1).Replace("+", " "))
            Try
                colResults.Add(SaveSetting(sName, sValue))
            Catch ex As Exception
                colResults.Add(sName & " refused: " & ex.Message)
            End Try
        Next
        Return String.Join(vbCrLf, colResults)
    End Function

    Private Function SaveSetting(sName As String, sValue As String) As String
        Select Case sName
            Case "IPAddress" : IPAddress = sValue
            Case "KNXPort" : KNXPort = sValue
            Case "KNXBusTunnel" : KNXBusTunnel = IsChecked(sValue)
            Case "UseNAT" : UseNAT = IsChecked(sValue)
            Case "ConnectionKeepAlive" : ConnectionKeepAlive = IsChecked(sValue)
            Case "TimerBasedPoll" : TimerBasedPoll = IsChecked(sValue)
            Case "PollingFrequency" : PollingFrequency = CInt(sValue)
            Case "Location1" : Location1 = sValue
            Case "Location2" : Location2 = sValue
            Case "IncludeLocation1" : IncludeLocation1 = IsChecked(sValue)
            Case "IncludeLocation2" : IncludeLocation2 = IsChecked(sValue)
            Case "GroupAddressStructure" : GroupAddressStructure = CByte(sValue) + 1
            Case "CreateDevice"
                If sValue = "0" Then Return ""
                Return "Created device with features " & String.Join(", ", CreateDeviceAndFeatures(CInt(sValue)))
            Case "CreateAllDevices"
                ' colPicked is cleared only after the reply text is built, so the reply still
                ' names the addresses just used.
                CreateAllDevices(colPicked)
                Dim sCreated As String = "Created devices for " & String.Join(", ", colPicked)
                colPicked.Clear()
                Return sCreated
            Case Else
                ' A name made of "GA" plus a known key toggles that pick. Removing the address
                ' first keeps it in colPicked only once when it is ticked again.
                If sName.StartsWith("GA") AndAlso GAXMLDictionary.ContainsKey(sName.Substring(2)) Then
                    colPicked.Remove(sName.Substring(2))
                    If IsChecked(sValue) Then colPicked.Add(sName.Substring(2))
                    Return "Picked " & String.Join(", ", colPicked)
                End If
                Return sName & " is not a setting"
        End Select
        Return sName & " saved"
    End Function

    ''' <summary>
    ''' "checked", "on", "unchecked" and "off" are matched in any case. Anything else falls through
    ''' to CBool, so "True", "false" or a numeric string are read, while other text throws, and
    ''' postBackProc then reports the setting as refused.
    ''' </summary>
    Private Function IsChecked(sValue As String) As Boolean
        Select Case sValue.ToLower
            Case "checked", "on"
                Return True
            Case "unchecked", "off"
                Return False
        End Select
        Return CBool(sValue)
    End Function
End Class
