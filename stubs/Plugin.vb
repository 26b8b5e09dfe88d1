' Replacement for the HomeSeer PluginSdk's AbstractPlugin. Connect is where the real SDK reaches the
' host; here it starts the stand-in host, initialises the plug-in as the host's init call does, and
' then makes the host's calls that the console asks for, one command a line, until quit.

Imports System.Globalization
Imports System.Reflection
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Namespace HomeSeer.PluginSdk

    Public MustInherit Class AbstractPlugin

        Public MustOverride ReadOnly Property Id As String
        Public MustOverride ReadOnly Property Name As String
        Protected Overridable ReadOnly Property SettingsFileName As String = ""
        Public Overridable ReadOnly Property SupportsConfigDevice As Boolean
        Protected MustOverride Property Status As PluginStatus
        Public Property HomeSeerSystem As IHsController

        Protected MustOverride Sub Initialize()
        Protected MustOverride Sub OnShutdown()
        Public MustOverride Sub SetIOMulti(colSend As List(Of ControlEvent))
        Protected MustOverride Function OnSettingChange(pageId As String, currentView As AbstractView, changedView As AbstractView) As Boolean
        Protected MustOverride Sub OnSettingsLoad()
        Protected MustOverride Sub OnSettingPageSave(pageDelta As Page)
        Protected MustOverride Sub BeforeReturnStatus()

        Public Overridable Sub HsEvent(eventType As Constants.HSEvent, parameters As Object())
        End Sub

        Public Overridable Function UpdateStatusNow(devOrFeatRef As Integer) As EPollResponse
            Return EPollResponse.NotDefined
        End Function

        Public Overridable Function GetJuiDeviceConfigPage(deviceRef As Integer) As String
            Return ""
        End Function

        Protected Overridable Function OnDeviceConfigChange(deviceConfigPage As Page, deviceRef As Integer) As Boolean
            Return False
        End Function

        Public Overridable Function PostBackProc(page As String, data As String, user As String, userRights As Integer) As String
            Return ""
        End Function

        ''' <summary>
        ''' The console loop never calls OnSettingsLoad, OnSettingChange, OnSettingPageSave or
        ''' HsEvent, which the real host calls when settings pages are shown or saved and when
        ''' events occur. Those overrides are not exercised here.
        ''' </summary>
        Public Sub Connect(args As String())
            Dim host As New StandInHost
            HomeSeerSystem = host
            Initialize()
            Dim line = Console.ReadLine()
            While line IsNot Nothing AndAlso line.Trim() <> "quit"
                Try
                    RunCommand(host, line.Trim())
                Catch ex As TargetInvocationException
                    Console.WriteLine("Error: " & ex.InnerException.Message)
                Catch ex As Exception
                    Console.WriteLine("Error: " & ex.Message)
                End Try
                line = Console.ReadLine()
            End While
            OnShutdown()
        End Sub

        Private Function CallPublic(method As String, ParamArray parameters As Object()) As Object
            Return [GetType]().GetMethod(method).Invoke(Me, parameters)
        End Function

        Private Sub RunCommand(host As StandInHost, line As String)
            Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Return
            Dim rest = Function(n As Integer) String.Join(" ", words.Skip(n))
            Select Case words(0)
                Case "devices"
                    For Each d In host.All
                        Console.WriteLine(Describe(d))
                    Next
                Case "control"
                    Dim ref = CInt(words(1))
                    Dim value = Double.Parse(words(2), CultureInfo.InvariantCulture)
                    Dim sc = host.GetStatusControlForValue(ref, value)
                    SetIOMulti(New List(Of ControlEvent) From {New ControlEvent With {.TargetRef = ref, .ControlValue = value,
                        .ControlString = rest(3), .Label = If(sc Is Nothing, "", sc.Label)}})
                Case "poll"
                    Console.WriteLine("Poll: " & UpdateStatusNow(CInt(words(1))).ToString)
                Case "devconfig"
                    ShowPage(GetJuiDeviceConfigPage(CInt(words(1))))
                Case "devsave"
                    Dim page = HomeSeer.Jui.Views.Page.FromJsonString(GetJuiDeviceConfigPage(CInt(words(1))))
                    For Each change In words.Skip(2)
                        Dim viewId = change.Substring(0, change.IndexOf("="c))
                        Dim value = change.Substring(change.IndexOf("="c) + 1)
                        Dim view = page.GetViewById(viewId)
                        If TypeOf view Is SelectListView Then
                            Dim sl = DirectCast(view, SelectListView)
                            sl.Selection = If(IsNumeric(value), CInt(value), sl.Options.FindIndex(Function(o) o.StartsWith(value & " ")))
                        ElseIf TypeOf view Is ToggleView Then
                            DirectCast(view, ToggleView).IsEnabled = CBool(value)
                        ElseIf TypeOf view Is InputView Then
                            DirectCast(view, InputView).Value = value
                        Else
                            Throw New ArgumentException("No view " & viewId & " on the page")
                        End If
                    Next
                    Try
                        Console.WriteLine("Saved: " & OnDeviceConfigChange(page, CInt(words(1))).ToString)
                    Catch ex As Exception
                        Console.WriteLine("Refused: " & ex.Message)
                    End Try
                Case "function"
                    ' A whole number is handed on as an Integer, anything else as text.
                    Dim parameters = words.Skip(2).Select(Function(w) If(IsNumeric(w) AndAlso Not w.Contains("."), CObj(CInt(w)), w)).ToArray()
                    Console.WriteLine("Result: " & Convert.ToString(CallPublic("PluginFunction", words(1), parameters)))
                Case "property"
                    If words.Length > 2 Then CallPublic("PluginPropertySet", words(1), rest(2))
                    Console.WriteLine(words(1) & " = " & Convert.ToString(CallPublic("PluginPropertyGet", words(1), Nothing)))
                Case "post"
                    Console.WriteLine(PostBackProc(words(1), rest(2), "", 0))
                Case "status"
                    ' Status is read directly without first calling BeforeReturnStatus, which the
                    ' real SDK calls before handing the status to the host.
                    Console.WriteLine("Status: " & Status.Status)
                Case "knx"
                    Dim hex = rest(2).Replace(" ", "")
                    Knx.Falcon.Sdk.Bus.SendTelegram(words(1), Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(2 * i, 2), 16)).ToArray())
                Case Else
                    Console.WriteLine("Unknown command " & words(0))
            End Select
        End Sub

        Private Shared Function Describe(d As HsFeature) As String
            Dim kind = If(d.Relationship = ERelationship.Feature, "Feature", "Device")
            Dim controls = d.StatusControls.Select(Function(c) If(c.IsRange, c.ControlType.ToString & "(" & c.TargetRange.Min & ".." & c.TargetRange.Max & ")",
                If(c.ControlType = EControlType.TextBoxString, c.ControlType.ToString, c.TargetValue & "=" & c.Label)))
            Return d.Ref & " " & kind & " """ & d.Name & """ interface=" & d.Interface & " value=" & d.Value.ToString(CultureInfo.InvariantCulture) &
                " status=""" & d.StatusString & """ type=""" & d.DeviceType.SubTypeDescription & """ controls=[" & String.Join(", ", controls) & "]"
        End Function

        Private Shared Sub ShowPage(json As String)
            If json = "" Then
                Console.WriteLine("(no page)")
                Return
            End If
            For Each v In Page.FromJsonString(json).AllViews()
                If TypeOf v Is ViewGroup Then
                    Console.WriteLine(v.Id & " " & v.Name)
                ElseIf TypeOf v Is SelectListView Then
                    Dim sl = DirectCast(v, SelectListView)
                    Console.WriteLine("  " & v.Id & " " & v.Name & ": " & If(sl.Selection >= 0 AndAlso sl.Selection < sl.Options.Count, sl.Options(sl.Selection), "") & " [" & sl.Selection & "]")
                ElseIf TypeOf v Is ToggleView Then
                    Console.WriteLine("  " & v.Id & " " & v.Name & ": " & If(DirectCast(v, ToggleView).IsEnabled, "on", "off"))
                ElseIf TypeOf v Is InputView Then
                    Console.WriteLine("  " & v.Id & " " & v.Name & ": " & DirectCast(v, InputView).Value)
                End If
            Next
        End Sub

    End Class

End Namespace
