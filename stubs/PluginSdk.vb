' Replacement for the HomeSeer PluginSdk's types, written from what the plug-in calls: devices and
' features, their controls, graphics and extra data, and the factories that make them.

Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Namespace HomeSeer.PluginSdk

    Public Class PluginStatus
        ''' <summary>
        ''' This stub keeps the status as the text "Ok". The SDK's PluginStatus holds an
        ''' EPluginStatus value in Status and keeps any message text separately.
        ''' </summary>
        Public ReadOnly Property Status As String
        Private Sub New(status As String)
            Me.Status = status
        End Sub
        Public Shared Function Ok() As PluginStatus
            Return New PluginStatus("Ok")
        End Function
    End Class

    ''' <summary>The host's calls that the plug-in makes.</summary>
    Public Interface IHsController
        Sub WriteLog(logType As Logging.ELogType, message As String, pluginName As String, color As String)
        Sub RegisterFeaturePage(pluginId As String, pageFilename As String, linkText As String)
        Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String
        Sub SaveINISetting(section As String, key As String, value As String, fileName As String)
        Function CreateDevice(data As NewDeviceData) As Integer
        Function CreateFeatureForDevice(data As NewFeatureData) As Integer
        Function GetDeviceByRef(ref As Integer) As HsDevice
        Function GetDeviceWithFeaturesByRef(ref As Integer) As HsDevice
        Function GetFeatureByRef(ref As Integer) As HsFeature
        Function IsRefDevice(ref As Integer) As Boolean
        Function GetRefsByInterface(interfaceName As String, deviceOnly As Boolean) As List(Of Integer)
        Function GetPropertyByRef(ref As Integer, prop As EProperty) As Object
        Sub UpdatePropertyByRef(ref As Integer, prop As EProperty, value As Object)
        Function UpdateFeatureValueByRef(ref As Integer, value As Double) As Boolean
        Function UpdateFeatureValueStringByRef(ref As Integer, value As String) As Boolean
        Sub AddStatusControlToFeature(ref As Integer, control As StatusControl)
        Sub AddStatusGraphicToFeature(ref As Integer, graphic As StatusGraphic)
        Sub ClearStatusControlsByRef(ref As Integer)
        Sub ClearStatusGraphicsByRef(ref As Integer)
        Function GetStatusControlCountByRef(ref As Integer) As Integer
        Function GetStatusControlsByRef(ref As Integer) As List(Of StatusControl)
        Function GetStatusControlForValue(ref As Integer, value As Double) As StatusControl
    End Interface

End Namespace

Namespace HomeSeer.PluginSdk.Constants
    Public Enum HSEvent
        ValueChange = 1024
    End Enum
End Namespace

Namespace HomeSeer.PluginSdk.Logging
    Public Enum ELogType
        Debug = 0
        Info = 1
        Warning = 2
        [Error] = 3
    End Enum
End Namespace

Namespace HomeSeer.PluginSdk.Devices.Identification
    Public Enum EApiType
        NotSpecified = 0
        Device = 512
        Feature = 513
    End Enum

    Public Class TypeInfo
        Public Property ApiType As EApiType
        Public Property Type As Integer
        Public Property SubType As Integer
        Public Property SubTypeDescription As String = ""
    End Class
End Namespace

Namespace HomeSeer.PluginSdk.Devices

    Public Enum EPollResponse
        Ok = 0
        Ignore = 1
        ErrorContacting = 2
        NotDefined = 3
    End Enum

    Public Enum EProperty
        Name = 1
        [Interface] = 2
        Location = 3
        Location2 = 4
        Value = 5
        PlugExtraData = 6
        AssociatedDevices = 7
        Relationship = 8
        LastChange = 9
        DeviceType = 10
        DeviceType_DEPRECATED = 11
        ImageLargePath = 12
        MiscFlag = 13
        StatusGraphics = 14
        AdditionalStatusData = 15
    End Enum

    Public Enum EMiscFlag
        ShowValues = 16
    End Enum

    Public Enum ERelationship
        NotSet = 0
        Device = 2
        Feature = 4
    End Enum

    ''' <summary>Named text entries a plug-in keeps with a device or feature.</summary>
    Public Class PlugExtraData
        Public Property Named As New Dictionary(Of String, String)

        Public ReadOnly Property NamedCount As Integer
            Get
                Return Named.Count
            End Get
        End Property

        Public Function AddNamed(key As String, value As String) As Boolean
            If Named.ContainsKey(key) Then Return False
            Named.Add(key, value)
            Return True
        End Function

        Public Function RemoveNamed(key As String) As Boolean
            Return Named.Remove(key)
        End Function

        Public ReadOnly Property Item(key As String) As String
            Get
                Return Named(key)
            End Get
        End Property
    End Class

    Public Class ValueRange
        Public Property Min As Double
        Public Property Max As Double
        Public Property Prefix As String = ""
        Public Property Suffix As String = ""
        Public Property DecimalPlaces As Integer
        Public Sub New(min As Double, max As Double)
            Me.Min = min
            Me.Max = max
        End Sub
    End Class

    Public Class StatusGraphic
        Public Property Graphic As String
        Public Property Label As String = ""
        Public Property IsRange As Boolean
        Public Property Value As Double
        Public Property TargetRange As ValueRange
        Public Property HasAdditionalData As Boolean

        Public Sub New()
        End Sub
        Public Sub New(imagePath As String, value As Double, label As String)
            Graphic = imagePath
            Me.Value = value
            Me.Label = label
            TargetRange = New ValueRange(value, value)
        End Sub
        Public Sub New(imagePath As String, min As Double, max As Double)
            Graphic = imagePath
            IsRange = True
            Value = min
            TargetRange = New ValueRange(min, max)
        End Sub
    End Class

    ''' <summary>A feature; a device is a feature that owns others.</summary>
    Public Class HsFeature
        Public Property Ref As Integer
        Public Property Name As String = ""
        Public Property [Interface] As String = ""
        Public Property Location As String = ""
        Public Property Location2 As String = ""
        Public Property Value As Double
        Public Property StatusString As String = ""
        Public Property DeviceType As New Identification.TypeInfo
        Public Property PlugExtraData As New PlugExtraData
        Public Property AssociatedDevices As New HashSet(Of Integer)
        Public Property Relationship As ERelationship = ERelationship.Feature
        Public Property LastChange As Date
        Public Property ImageLargePath As String = ""
        Public Property MiscFlags As New List(Of String)
        Public Property StatusControls As New List(Of StatusControl)
        Public Property StatusGraphics As New List(Of StatusGraphic)
        Public Property AdditionalStatusData As New List(Of String)

        Public Sub AddMiscFlag(flag As EMiscFlag)
            If Not MiscFlags.Contains(flag.ToString) Then MiscFlags.Add(flag.ToString)
        End Sub

        ''' <summary>The placeholder that a graphic's text carries for additional status data n.</summary>
        Public Shared Function GetAdditionalDataToken(n As Integer) As String
            Return "@%" & n & "@"
        End Function
    End Class

    Public Class HsDevice
        Inherits HsFeature
        Public Sub New()
            Relationship = ERelationship.Device
        End Sub
    End Class

    Public Class NewDeviceData
        Public Property Device As HsDevice
    End Class

    Public Class NewFeatureData
        Public Property Feature As HsFeature
        Public Property DeviceRef As Integer
    End Class

    Public Class DeviceFactory
        Private ReadOnly _device As New HsDevice

        Public Shared Function CreateDevice(pluginId As String) As DeviceFactory
            Dim f As New DeviceFactory
            f._device.Interface = pluginId
            Return f
        End Function
        Public Function WithName(name As String) As DeviceFactory
            _device.Name = name
            Return Me
        End Function
        Public Function WithLocation(location As String) As DeviceFactory
            _device.Location = location
            Return Me
        End Function
        Public Function WithLocation2(location As String) As DeviceFactory
            _device.Location2 = location
            Return Me
        End Function
        Public Function PrepareForHs() As NewDeviceData
            Return New NewDeviceData With {.Device = _device}
        End Function
    End Class

    Public Class FeatureFactory
        Private ReadOnly _feature As New HsFeature

        Public Shared Function CreateFeature(pluginId As String) As FeatureFactory
            Dim f As New FeatureFactory
            f._feature.Interface = pluginId
            Return f
        End Function
        Public Function WithName(name As String) As FeatureFactory
            _feature.Name = name
            Return Me
        End Function
        Public Function WithLocation(location As String) As FeatureFactory
            _feature.Location = location
            Return Me
        End Function
        Public Function WithLocation2(location As String) As FeatureFactory
            _feature.Location2 = location
            Return Me
        End Function
        Public Function PrepareForHsDevice(deviceRef As Integer) As NewFeatureData
            Return New NewFeatureData With {.Feature = _feature, .DeviceRef = deviceRef}
        End Function
    End Class

End Namespace

Namespace HomeSeer.PluginSdk.Devices.Controls

    Public Enum EControlType
        NotSpecified = 0
        Button = 1
        TextSelectList = 2
        ValueRangeSlider = 3
        TextBoxNumber = 4
        TextBoxString = 5
        ColorPicker = 6
    End Enum

    Public Enum EControlUse
        NotSpecified = 0
        [On] = 1
        Off = 2
        [Dim] = 3
        ColorControl = 4
    End Enum

    Public Class StatusControl
        Public Property ControlType As EControlType
        Public Property ControlUse As EControlUse
        Public Property Label As String = ""
        Public Property TargetValue As Double
        Public Property IsRange As Boolean
        Public Property TargetRange As ValueRange

        Public Sub New()
        End Sub
        Public Sub New(controlType As EControlType)
            Me.ControlType = controlType
        End Sub

        Public Function IsValueInRange(value As Double) As Boolean
            If IsRange Then Return TargetRange IsNot Nothing AndAlso value >= TargetRange.Min AndAlso value <= TargetRange.Max
            Return value = TargetValue
        End Function
    End Class

    ''' <summary>One use of a control: what the host hands to SetIOMulti.</summary>
    Public Class ControlEvent
        Public Property TargetRef As Integer
        Public Property ControlValue As Double
        Public Property ControlString As String = ""
        Public Property Label As String = ""
    End Class

End Namespace
