Imports System.IO
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the plug-in as its exe does, with the stand-in host reading the given console commands;
''' an Action among them runs at that point of the session, a TimeSpan waits.
''' </summary>
Module Harness
    Public ReadOnly Config As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config")

    ''' <summary>A clean Config folder with the test knx.xml and these branelorKNX.ini lines.</summary>
    Sub Fresh(ParamArray iniLines As String())
        If Directory.Exists(Config) Then Directory.Delete(Config, True)
        Directory.CreateDirectory(Config)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "knx.xml"), Path.Combine(Config, "knx.xml"))
        If iniLines.Length > 0 Then File.WriteAllLines(Path.Combine(Config, "branelorKNX.ini"), {"[SETTINGS]"}.Concat(iniLines))
    End Sub

    Function Run(ParamArray steps As Object()) As String
        Dim out As New StringWriter
        Dim oldOut = Console.Out, oldIn = Console.In
        Console.SetOut(TextWriter.Synchronized(out))
        Console.SetIn(New Script(steps))
        Try
            HSPI_branelorKNX.Main.Main(New String() {})
        Finally
            If branelorKNX.PollingTimer IsNot Nothing Then branelorKNX.PollingTimer.Stop()
            If branelorKNX.GeneralTimer IsNot Nothing Then branelorKNX.GeneralTimer.Stop()
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Return out.ToString()
    End Function

    ''' <summary>A device of this plug-in with n features, made in the host as a user would; returns the refs.</summary>
    Function MakeDevice(n As Integer) As Integer()
        Dim host As New StandInHost
        Dim device = host.CreateDevice(DeviceFactory.CreateDevice("branelorKNX").WithName("Test device").PrepareForHs())
        Return {device}.Concat(Enumerable.Range(1, n).Select(Function(i) host.CreateFeatureForDevice(FeatureFactory.CreateFeature("branelorKNX").WithName("Feature " & i).PrepareForHsDevice(device)))).ToArray()
    End Function

    ''' <summary>
    ''' The devsave commands that give a feature these rows ("address", "address Control",
    ''' "address Status poll"; or one string of them joined by "|"), one row more a save, as a user
    ''' adds them on the page.
    ''' </summary>
    Function SaveRows(device As Integer, feature As Integer, ParamArray rows As String()) As String()
        If rows.Length = 1 Then rows = rows(0).Split("|"c)
        Dim commands As New List(Of String)
        For last As Integer = Math.Min(1, rows.Length - 1) To rows.Length - 1
            Dim cmd = "devsave " & device
            For i As Integer = 0 To last
                Dim words = rows(i).Split(" "c)
                Dim id = feature & "_" & i
                cmd &= " Gro" & id & "=" & words(0) & " Act" & id & "=" & If(rows(i).Contains("Control"), 1, If(rows(i).Contains("Status"), 2, 0)) & " Pol" & id & "=" & rows(i).Contains("poll")
            Next
            commands.Add(cmd)
        Next
        Return commands.ToArray()
    End Function

    ''' <summary>The `devices` line of a ref, from the last listing in the output.</summary>
    Function DeviceLine(output As String, ref As Integer) As String
        Return output.Split({vbCrLf, vbLf}, StringSplitOptions.None).Last(Function(l) l.StartsWith(ref & " "))
    End Function

    ''' <summary>The telegrams written to the bus, "address bytes" each, joined by " | ".</summary>
    Function Writes(output As String) As String
        Return String.Join(" | ", output.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("KNX write ")).Select(Function(l) l.Substring(10)))
    End Function

    Private Class Script
        Inherits TextReader
        Private ReadOnly _steps As Queue(Of Object)
        Public Sub New(steps As Object())
            _steps = New Queue(Of Object)(steps.SelectMany(Function(s) If(TypeOf s Is String(), DirectCast(s, String()).Cast(Of Object)(), {s})))
        End Sub
        Public Overrides Function ReadLine() As String
            While _steps.Count > 0
                Dim s = _steps.Dequeue()
                If TypeOf s Is String Then Return s
                If TypeOf s Is TimeSpan Then Thread.Sleep(DirectCast(s, TimeSpan)) Else DirectCast(s, [Delegate]).DynamicInvoke()
            End While
            Return "quit"
        End Function
    End Class
End Module
