' Plain stand-in for the HomeSeer host program (not rebuilt): it keeps devices and features in memory
' and in Config/devices.json under the exe folder, INI settings in files under Config/ (file "" is
' the host's own settings.ini), and prints log lines on the console.

Imports System.IO
Imports Newtonsoft.Json
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging

Namespace HomeSeer.PluginSdk

    Public Class StandInHost
        Implements IHsController

        Public ReadOnly ConfigFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config")
        Private ReadOnly _store As String = Path.Combine(ConfigFolder, "devices.json")
        Private ReadOnly _json As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
        Private _devices As New SortedDictionary(Of Integer, HsFeature)

        Public Sub New()
            Directory.CreateDirectory(ConfigFolder)
            If File.Exists(_store) Then
                For Each d In JsonConvert.DeserializeObject(Of List(Of HsFeature))(File.ReadAllText(_store), _json)
                    _devices(d.Ref) = d
                Next
            End If
        End Sub

        Private Sub Save()
            SyncLock _devices
                File.WriteAllText(_store, JsonConvert.SerializeObject(_devices.Values.ToList(), Formatting.Indented, _json))
            End SyncLock
        End Sub

        Private Function Clone(Of T)(value As T) As T
            Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(value, _json), _json)
        End Function

        Private Function Find(ref As Integer) As HsFeature
            Dim d As HsFeature = Nothing
            _devices.TryGetValue(ref, d)
            Return d
        End Function

        Private Function [Get](ref As Integer) As HsFeature
            Dim d = Find(ref)
            If d Is Nothing Then Throw New KeyNotFoundException("No device or feature with ref " & ref)
            Return d
        End Function

        Public ReadOnly Property All As IEnumerable(Of HsFeature)
            Get
                Return _devices.Values
            End Get
        End Property

        ''' <summary>
        ''' The color argument is ignored and the line goes only to the console, unlike HomeSeer,
        ''' which writes the entry to its own log.
        ''' </summary>
        Public Sub WriteLog(logType As ELogType, message As String, pluginName As String, color As String) Implements IHsController.WriteLog
            Console.WriteLine(logType.ToString & " " & pluginName & ": " & message)
        End Sub

        ''' <summary>
        ''' This only prints a line, unlike HomeSeer, which adds the page to its web interface.
        ''' </summary>
        Public Sub RegisterFeaturePage(pluginId As String, pageFilename As String, linkText As String) Implements IHsController.RegisterFeaturePage
            Console.WriteLine("Page registered: " & pluginId & "/" & pageFilename & " (" & linkText & ")")
        End Sub

        Private Function IniPath(fileName As String) As String
            Return Path.Combine(ConfigFolder, If(fileName = "", "settings.ini", fileName))
        End Function

        Public Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String Implements IHsController.GetINISetting
            Dim p = IniPath(fileName)
            If Not File.Exists(p) Then Return defaultValue
            Dim inSection = False
            For Each line In File.ReadAllLines(p)
                Dim t = line.Trim()
                If t.StartsWith("[") Then
                    inSection = String.Equals(t, "[" & section & "]", StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso t.Contains("=") AndAlso String.Equals(t.Substring(0, t.IndexOf("=")).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    Return t.Substring(t.IndexOf("=") + 1).Trim()
                End If
            Next
            Return defaultValue
        End Function

        Public Sub SaveINISetting(section As String, key As String, value As String, fileName As String) Implements IHsController.SaveINISetting
            Dim p = IniPath(fileName)
            Dim lines As New List(Of String)
            If File.Exists(p) Then lines.AddRange(File.ReadAllLines(p))
            Dim start = lines.FindIndex(Function(l) String.Equals(l.Trim(), "[" & section & "]", StringComparison.OrdinalIgnoreCase))
            If start < 0 Then
                lines.Add("[" & section & "]")
                start = lines.Count - 1
            End If
            Dim i = start + 1
            While i < lines.Count AndAlso Not lines(i).Trim().StartsWith("[")
                Dim t = lines(i).Trim()
                If t.Contains("=") AndAlso String.Equals(t.Substring(0, t.IndexOf("=")).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = key & "=" & value
                    File.WriteAllLines(p, lines)
                    Return
                End If
                i += 1
            End While
            lines.Insert(i, key & "=" & value)
            File.WriteAllLines(p, lines)
        End Sub

        Public Function CreateDevice(data As NewDeviceData) As Integer Implements IHsController.CreateDevice
            Return Add(data.Device)
        End Function

        Public Function CreateFeatureForDevice(data As NewFeatureData) As Integer Implements IHsController.CreateFeatureForDevice
            Dim ref = Add(data.Feature)
            data.Feature.AssociatedDevices.Add(data.DeviceRef)
            [Get](data.DeviceRef).AssociatedDevices.Add(ref)
            Save()
            Return ref
        End Function

        Private Function Add(d As HsFeature) As Integer
            SyncLock _devices
                d.Ref = If(_devices.Count = 0, 1, _devices.Keys.Max() + 1)
                _devices(d.Ref) = d
            End SyncLock
            Save()
            Return d.Ref
        End Function

        Public Function GetDeviceByRef(ref As Integer) As HsDevice Implements IHsController.GetDeviceByRef
            Return TryCast(Find(ref), HsDevice)
        End Function

        ''' <summary>
        ''' This returns the same object as GetDeviceByRef and gathers no features, unlike HomeSeer,
        ''' which returns the device with its features filled in.
        ''' </summary>
        Public Function GetDeviceWithFeaturesByRef(ref As Integer) As HsDevice Implements IHsController.GetDeviceWithFeaturesByRef
            Return GetDeviceByRef(ref)
        End Function

        ''' <summary>The host's copy: a change to it reaches the host only through UpdatePropertyByRef.</summary>
        Public Function GetFeatureByRef(ref As Integer) As HsFeature Implements IHsController.GetFeatureByRef
            Return Clone(Find(ref))
        End Function

        Public Function IsRefDevice(ref As Integer) As Boolean Implements IHsController.IsRefDevice
            Return [Get](ref).Relationship <> ERelationship.Feature
        End Function

        Public Function GetRefsByInterface(interfaceName As String, deviceOnly As Boolean) As List(Of Integer) Implements IHsController.GetRefsByInterface
            Return _devices.Values.Where(Function(d) d.Interface = interfaceName AndAlso (Not deviceOnly OrElse d.Relationship <> ERelationship.Feature)).Select(Function(d) d.Ref).ToList()
        End Function

        Public Function GetPropertyByRef(ref As Integer, prop As EProperty) As Object Implements IHsController.GetPropertyByRef
            Dim d = [Get](ref)
            Select Case prop
                Case EProperty.Name : Return d.Name
                Case EProperty.Interface : Return d.Interface
                Case EProperty.Location : Return d.Location
                Case EProperty.Location2 : Return d.Location2
                Case EProperty.Value : Return d.Value
                Case EProperty.PlugExtraData : Return Clone(d.PlugExtraData)
                Case EProperty.AssociatedDevices : Return New HashSet(Of Integer)(d.AssociatedDevices)
                Case EProperty.Relationship : Return d.Relationship
                Case EProperty.LastChange : Return d.LastChange
                Case EProperty.DeviceType, EProperty.DeviceType_DEPRECATED : Return Clone(d.DeviceType)
                Case EProperty.ImageLargePath : Return d.ImageLargePath
                Case EProperty.MiscFlag : Return New List(Of String)(d.MiscFlags)
                Case EProperty.StatusGraphics : Return Clone(d.StatusGraphics)
                Case EProperty.AdditionalStatusData : Return New List(Of String)(d.AdditionalStatusData)
            End Select
            Return Nothing
        End Function

        ''' <summary>A ref that names nothing changes nothing.</summary>
        Public Sub UpdatePropertyByRef(ref As Integer, prop As EProperty, value As Object) Implements IHsController.UpdatePropertyByRef
            Dim d = Find(ref)
            If d Is Nothing Then Return
            Select Case prop
                Case EProperty.Name : d.Name = value
                Case EProperty.Interface : d.Interface = value
                Case EProperty.Location : d.Location = value
                Case EProperty.Location2 : d.Location2 = value
                Case EProperty.Value : d.Value = value
                Case EProperty.PlugExtraData : d.PlugExtraData = Clone(DirectCast(value, PlugExtraData))
                Case EProperty.AssociatedDevices : d.AssociatedDevices = New HashSet(Of Integer)(DirectCast(value, IEnumerable(Of Integer)))
                Case EProperty.Relationship : d.Relationship = value
                Case EProperty.LastChange : d.LastChange = value
                Case EProperty.DeviceType, EProperty.DeviceType_DEPRECATED : d.DeviceType = Clone(DirectCast(value, Identification.TypeInfo))
                Case EProperty.ImageLargePath : d.ImageLargePath = value
                Case EProperty.MiscFlag : If Not d.MiscFlags.Contains(value.ToString()) Then d.MiscFlags.Add(value.ToString())
                Case EProperty.AdditionalStatusData : d.AdditionalStatusData = New List(Of String)(DirectCast(value, IEnumerable(Of String)))
            End Select
            Save()
        End Sub

        Public Function UpdateFeatureValueByRef(ref As Integer, value As Double) As Boolean Implements IHsController.UpdateFeatureValueByRef
            Dim d = Find(ref)
            If d Is Nothing Then Return False
            d.Value = value
            Save()
            Return True
        End Function

        Public Function UpdateFeatureValueStringByRef(ref As Integer, value As String) As Boolean Implements IHsController.UpdateFeatureValueStringByRef
            Dim d = Find(ref)
            If d Is Nothing Then Return False
            d.StatusString = value
            Save()
            Return True
        End Function

        Public Sub AddStatusControlToFeature(ref As Integer, control As StatusControl) Implements IHsController.AddStatusControlToFeature
            [Get](ref).StatusControls.Add(Clone(control))
            Save()
        End Sub

        ''' <summary>A graphic for the same value or range replaces the one there.</summary>
        Public Sub AddStatusGraphicToFeature(ref As Integer, graphic As StatusGraphic) Implements IHsController.AddStatusGraphicToFeature
            Dim graphics = [Get](ref).StatusGraphics
            graphics.RemoveAll(Function(g) g.IsRange = graphic.IsRange AndAlso g.TargetRange.Min = graphic.TargetRange.Min AndAlso g.TargetRange.Max = graphic.TargetRange.Max)
            graphics.Add(Clone(graphic))
            Save()
        End Sub

        Public Sub ClearStatusControlsByRef(ref As Integer) Implements IHsController.ClearStatusControlsByRef
            [Get](ref).StatusControls.Clear()
            Save()
        End Sub

        Public Sub ClearStatusGraphicsByRef(ref As Integer) Implements IHsController.ClearStatusGraphicsByRef
            [Get](ref).StatusGraphics.Clear()
            Save()
        End Sub

        Public Function GetStatusControlCountByRef(ref As Integer) As Integer Implements IHsController.GetStatusControlCountByRef
            Return [Get](ref).StatusControls.Count
        End Function

        Public Function GetStatusControlsByRef(ref As Integer) As List(Of StatusControl) Implements IHsController.GetStatusControlsByRef
            Return Clone([Get](ref).StatusControls)
        End Function

        Public Function GetStatusControlForValue(ref As Integer, value As Double) As StatusControl Implements IHsController.GetStatusControlForValue
            Return [Get](ref).StatusControls.FirstOrDefault(Function(c) c.IsValueInRange(value))
        End Function

    End Class

End Namespace
