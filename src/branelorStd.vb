Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging

''' <summary>
''' The plug-in's standard parts: start-up, logging to the host and the buttons of a feature.
''' </summary>
Module branelorStd

    ''' <summary>
    ''' Returns "" when the standard start-up succeeds, else the error text.
    ''' </summary>
    Friend Function IniPlugIn() As String
        If hs Is Nothing Then Return IFACE_NAME & " has no connection to HomeSeer"
        Return ""
    End Function

    ''' <summary>
    ''' Writes to the host's log under the ELogType that the last word of sType names (ERROR,
    ''' Warning, Info, DEBUG).
    ''' </summary>
    Friend Sub WriteLog(sType As String, sMessage As String, iLevel As Integer, bFlag As Boolean)
        Dim logType As ELogType = [Enum].Parse(GetType(ELogType), sType.Split(" "c).Last(), True)
        hs.WriteLog(logType, sMessage, IFACE_NAME, "")
    End Sub

    ''' <summary>
    ''' Adds a control that sets the feature to dValue, labelled sLabel.
    ''' </summary>
    Friend Sub AddVSPairs(ref As Integer, bFlag As Boolean, dValue As Double, sLabel As String, iRow As Integer, iColumn As Integer, eControlType As EControlType, n As Integer, eControlUse As EControlUse)
        Dim sc As New StatusControl(eControlType)
        sc.TargetValue = dValue
        sc.Label = sLabel
        sc.ControlUse = eControlUse
        hs.AddStatusControlToFeature(ref, sc)
    End Sub

End Module
