' Plugin entry class for the HomeSeer SDK: lifecycle, device and page callbacks are forwarded to
' oPlugin, while PluginFunction, PluginPropertyGet and PluginPropertySet reach this class's own
' members by name through reflection. Initialize stores the HomeSeer system in utils and picks the
' path separator before calling oPlugin.InitIO. OnShutdown calls oPlugin.ShutdownIO. The Status
' getter always reports Ok.
Imports System.Collections.Generic
Imports System.Reflection
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports HomeSeer.PluginSdk.Devices.Identification

Public Class HSPI
    Inherits HomeSeer.PluginSdk.AbstractPlugin

    ''' <summary>
    ''' Counts status requests so that only the first ten are logged.
    ''' </summary>
    Private iStatusCount As Integer = 0

    Public Overrides ReadOnly Property Id As String = "branelorKNX"
    Public Overrides ReadOnly Property Name As String = "branelorKNX"

    Protected Overrides ReadOnly Property SettingsFileName As String = "branelorKNX.ini"
    Public Overrides ReadOnly Property SupportsConfigDevice As Boolean = True

    ''' <summary>
    ''' Looks up a public method on the runtime type by name. An overloaded name makes GetMethod
    ''' throw AmbiguousMatchException, which is caught and logged, and Nothing is returned.
    ''' </summary>
    Public Function PluginFunction(ByVal proc As String, ByVal parms() As Object) As Object
        Try
            Dim MyType As Type = [GetType]()
            Dim myMethod As MethodInfo = MyType.GetMethod(proc)
            If myMethod Is Nothing Then
                utils.Log("PluginFunction Method " & proc & " does Not exist in this plugin.", ELogType.Error)
                Return Nothing
            End If
            ' PagePreLoad gets special handling. With exactly two parms and a non-empty second
            ' one, it builds a one-entry query, so {"page","x"} gives {"page":"x"}. In every case
            ' parms(0) is also passed as the page id.
            If proc = "PagePreLoad" Then
                Dim qs As Dictionary(Of String, String) = New Dictionary(Of String, String)
                If parms.Length = 2 Then
                    If parms(1) <> "" Then
                        qs.Add(parms(0), parms(1))
                    End If
                End If
                Return PagePreLoad(parms(0), qs)
            Else
                ' Invoke throws if the count or types of parms do not match the method's
                ' signature; the catch below turns that into a logged error and a Nothing return.
                Return myMethod.Invoke(Me, parms)
            End If
        Catch ex As Exception
            utils.Log("PluginFunction Error in PluginProc " & ex.Message, ELogType.Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Here parms are index arguments for the property; pass Nothing or an empty array for a
    ''' non-indexed property.
    ''' </summary>
    Public Function PluginPropertyGet(ByVal proc As String, parms() As Object) As Object
        Try

            Dim MyType As Type = [GetType]()
            Dim myPropertyInfo As PropertyInfo = MyType.GetProperty(proc)
            If myPropertyInfo Is Nothing Then
                utils.Log("Property " & proc & " does Not exist In this plugin.", ELogType.Error)
                Return Nothing
            End If
            Return myPropertyInfo.GetValue(Me, parms)

        Catch ex As Exception
            utils.Log("PluginPropertyGet Error In PluginPropertyGet " & ex.Message, ELogType.Error)
        End Try
        Return Nothing
    End Function

    Public Sub PluginPropertySet(ByVal proc As String, value As Object)
        Try
            Dim MyType As Type = [GetType]()
            Dim myPropertyInfo As PropertyInfo = MyType.GetProperty(proc)
            If myPropertyInfo Is Nothing Then
                utils.Log("Property " & proc & " does Not exist in this plugin.", ELogType.Error)
                Exit Sub
            End If

            ' Passing Nothing as the index means only non-indexed properties can be set this way.
            myPropertyInfo.SetValue(Me, value, Nothing)
        Catch ex As Exception
            utils.Log("PluginPropertySet Error in PluginPropertySet " & ex.Message, ELogType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' The getter logs at Error level only for the first ten calls, then stays silent. It always
    ''' returns Ok, and the setter discards the value.
    ''' </summary>
    Protected Overrides Property Status As PluginStatus
        Get
            If iStatusCount < 10 Then
                utils.Log("HS Request InterfaceStatus", HomeSeer.PluginSdk.Logging.ELogType.Error)
                iStatusCount += 1
            End If
            Return PluginStatus.Ok()
        End Get
        Set(ByVal value As PluginStatus)

        End Set
    End Property

    Public Function PagePreLoad(ByVal FunctionID As String, Query As Dictionary(Of String, String)) As String
        Try
            ' Renders the page with an empty user and user rights of 0; any exception yields an
            ' empty string.
            Return GetPagePlugin(FunctionID, "", 0, Query)
        Catch ex As Exception
            utils.Log("PagePreLoad " & ex.Message, HomeSeer.PluginSdk.Logging.ELogType.Error)
        End Try
        Return ""
    End Function

    Protected Overrides Sub Initialize()

        ' utils.hs and utils.slash are both assigned before oPlugin.InitIO runs, so they are
        ' already set when it is called.
        utils.hs = HomeSeerSystem
        Dim sDirectoryPath As String = My.Application.Info.DirectoryPath
        ' InStr returns 0 when the path has no backslash, so "/opt/hs" selects "/" and "C:\HS"
        ' selects "\".
        If InStr(sDirectoryPath, "\") = 0 Then utils.slash = "/" Else utils.slash = "\"

        oPlugin.InitIO()
    End Sub

    Public Overrides Sub SetIOMulti(colSend As List(Of ControlEvent))
        oPlugin.SetIOMulti(colSend)
    End Sub

    Protected Overrides Sub OnShutdown()
        oPlugin.ShutdownIO()
    End Sub

    Protected Overrides Function OnSettingChange(ByVal pageId As String, currentView As HomeSeer.Jui.Views.AbstractView, changedView As HomeSeer.Jui.Views.AbstractView) As Boolean
        ' Every settings change is accepted unconditionally.
        Return True
    End Function

    Protected Overrides Sub OnSettingsLoad()
    End Sub

    Protected Overrides Sub OnSettingPageSave(pageDelta As HomeSeer.Jui.Views.Page)
    End Sub

    Protected Overrides Sub BeforeReturnStatus()
    End Sub

    Public Overrides Sub HsEvent(EventType As HomeSeer.PluginSdk.Constants.HSEvent, parms() As Object)
        ' Val yields the leading number of the text, or 0 when there is none, so "12abc" gives 12
        ' and "abc" gives 0.
        Dim ref As Integer = Val(parms(4))
        Dim old As Double = Val(parms(3))
        Dim NewV As Double = Val(parms(2))

        ' The parms(1) match against utils.IFACE_NAME is case-insensitive because of
        ' vbTextCompare.
        If InStr(parms(1), utils.IFACE_NAME, vbTextCompare) = 0 Then
        Else

        End If
    End Sub

    Public Overrides Function UpdateStatusNow(devOrFeatRef As Integer) As EPollResponse
        Return oPlugin.UpdateStatusNow(devOrFeatRef)
    End Function

    Public Overrides Function GetJuiDeviceConfigPage(dvRef As Integer) As String
        ' The device config page is built with an empty user, zero rights and a False flag.
        Return oPlugin.ConfigFeature(dvRef, "", 0, False)
    End Function

    Protected Overrides Function OnDeviceConfigChange(deviceConfigPage As HomeSeer.Jui.Views.Page, deviceRef As Integer) As Boolean
        Return oPlugin.OnDeviceConfigChange(deviceConfigPage, deviceRef)
    End Function

    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As Dictionary(Of String, String)) As String
        Return oPlugin.GetPagePlugin(pageName, user, userRights, queryString)
    End Function

    Public Overrides Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String
        Return oPlugin.postBackProc(pageName, data, user, userRights)
    End Function

End Class
