' Stores and reads KNX settings per HomeSeer device as JSON strings under named keys in
' PlugExtraData, and lists the refs of a device's associated features. Each add helper serializes
' its value and tries AddNamed; when that returns False it removes the key and adds again, so
' later calls overwrite earlier values. The color and scale helpers fetch the device's
' PlugExtraData through the module-level hs controller, change it and write it back, so hs must be
' assigned first. PEDAdd and PEDGet work only on a caller-held object, which the caller must save
' itself. Errors are caught, and the read helpers return Nothing or a default KNXScale instead of
' throwing.
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Public Class ConfigDeviceException
    Inherits ApplicationException
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class

Partial Module utils
    ''' <summary>
    ''' Copies the refs from AssociatedDevices into a new list, so an unknown ref or a device with
    ''' no associations gives an empty list rather than Nothing.
    ''' </summary>
    Function GetFeatureList(ByVal dvRef As Integer) As List(Of Integer)
        Dim lst As List(Of Integer) = New List(Of Integer)
        Dim sourcedevice As Devices.HsDevice = utils.hs.GetDeviceByRef(dvRef)
        If (sourcedevice IsNot Nothing) Then
            If (sourcedevice.AssociatedDevices.Count > 0) Then
                For Each r In sourcedevice.AssociatedDevices
                    lst.Add(r)
                Next
            End If
        End If
        Return lst
    End Function

    Public Sub PEDAdd(ByRef PED As PlugExtraData, PEDName As String, PEDValue As List(Of KNXGroupAddresPair))
        ' ByRef lets a Nothing argument be replaced by a new PlugExtraData that the caller then
        ' holds; nothing is saved to a device here.
        If PED Is Nothing Then PED = New PlugExtraData
        Try
            ' A False result is taken to mean the name already exists, so the old entry is removed
            ' and the new JSON is added in its place.
            If PED.AddNamed(PEDName, Newtonsoft.Json.JsonConvert.SerializeObject(PEDValue)) = False Then
                PED.RemoveNamed(PEDName)
                PED.AddNamed(PEDName, Newtonsoft.Json.JsonConvert.SerializeObject(PEDValue))
            End If
        Catch ex As Exception
            Console.WriteLine("PEDAdd " & ex.Message)
        End Try
    End Sub
    Public Sub PEDAddColor(dvRef As Integer, PEDValue As Hashtable())
        Try
            Dim PEDName = "knxpedcolor"
            Dim PED As PlugExtraData = hs.GetPropertyByRef(dvRef, EProperty.PlugExtraData)

            If PED Is Nothing Then PED = New PlugExtraData
            ' Add the new property
            If PED.AddNamed(PEDName, Newtonsoft.Json.JsonConvert.SerializeObject(PEDValue)) = False Then
                PED.RemoveNamed(PEDName)
                PED.AddNamed(PEDName, Newtonsoft.Json.JsonConvert.SerializeObject(PEDValue)) ' string is the safest baseline, as per the SDK
            End If
            ' The whole modified PlugExtraData is written back to the device; without this call
            ' the change would stay only in the local object.
            hs.UpdatePropertyByRef(dvRef, EProperty.PlugExtraData, PED)
        Catch ex As Exception
            Console.WriteLine("PEDAddColor " & ex.Message)
        End Try
    End Sub
    Public Function PEDGetColor(dvRef As Integer) As Hashtable()

        Try
            Dim PEDName = "knxpedcolor"
            Dim PED As PlugExtraData = hs.GetPropertyByRef(dvRef, EProperty.PlugExtraData)
            ' Nothing, rather than an empty array, means that no color data is stored, including
            ' when the device has no named entries at all.
            If PED Is Nothing Then Return Nothing
            If PED.NamedCount = 0 Then Return Nothing
            ' Any exception from this lookup or from the JSON parse ends in the Catch below, which
            ' also returns Nothing.
            Dim value As String = PED.Item(PEDName)
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Hashtable())(value)
        Catch ex As Exception
            Console.WriteLine("PEDGetColor " & ex.Message)
            Return Nothing
        End Try

    End Function

    Public Sub PEDAddScale(dvRef As Integer, PEDValue As KNXScale)
        Try
            Dim PEDName = "knxpedscale"
            Dim PED As PlugExtraData = hs.GetPropertyByRef(dvRef, EProperty.PlugExtraData)

            If PED Is Nothing Then PED = New PlugExtraData
            ' Add the new property
            If PED.AddNamed(PEDName, Newtonsoft.Json.JsonConvert.SerializeObject(PEDValue)) = False Then
                PED.RemoveNamed(PEDName)
                PED.AddNamed(PEDName, Newtonsoft.Json.JsonConvert.SerializeObject(PEDValue)) ' string is the safest baseline, as per the SDK
            End If
            hs.UpdatePropertyByRef(dvRef, EProperty.PlugExtraData, PED)
        Catch ex As Exception
            Console.WriteLine("PEDAddScale " & ex.Message)
        End Try
    End Sub
    Public Function PEDGetScale(dvRef As Integer) As KNXScale

        Try
            Dim PEDName = "knxpedscale"
            Dim PED As PlugExtraData = hs.GetPropertyByRef(dvRef, EProperty.PlugExtraData)
            ' A missing PlugExtraData or an empty one gives a newly constructed KNXScale, and so
            ' does the Catch, which does not write anything to the console.
            If PED Is Nothing Then Return New KNXScale
            If PED.NamedCount = 0 Then Return New KNXScale
            Dim value As String = PED.Item(PEDName)
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of KNXScale)(value)
        Catch ex As Exception
            Return New KNXScale
        End Try

    End Function

    ''' <summary>
    ''' Reverses PEDAdd by parsing the JSON stored under PEDName into group-address pairs, and
    ''' returns Nothing when there is no named data or parsing fails.
    ''' </summary>
    Public Function PEDGet(ByRef PED As PlugExtraData, PEDName As String) As List(Of KNXGroupAddresPair)
        Try
            If PED Is Nothing Then Return Nothing
            If PED.NamedCount = 0 Then Return Nothing
            Dim value As String = PED.Item(PEDName)
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of KNXGroupAddresPair))(value)
        Catch ex As Exception
            Console.WriteLine("PEDGet " & ex.Message)
            Return Nothing
        End Try

    End Function
End Module
