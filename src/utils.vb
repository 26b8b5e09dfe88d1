' Holds module-wide state that the plugin shares: the HomeSeer controller, the path separator, the
' plugin instance and name, KNX entries keyed by string, and a shutdown flag. It also defines
' small data types and a logger.
Imports HomeSeer.PluginSdk
Imports Newtonsoft.Json
Imports HomeSeer.Jui.Views
Partial Module utils
    Public hs As IHsController
    Public slash As String
    Public InterfaceVersion As Integer
    Public CurrentPage
    Public plugin As New HSPI
    Public IFACE_NAME As String = "branelorKNX"
    Public knxXMLlist As New Dictionary(Of String, knxXML)
    Public Instance As String = ""
    Public bShutDown As Boolean = False

    Public gEXEPath As String = IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' Module fields are initialized in textual order, so IFACE_NAME is already set here and the
    ''' result is "branelorKNX.ini".
    ''' </summary>
    Public IniFileName As String = IFACE_NAME & ".ini"

    Public Structure knxXML
        Public GroupName As String
        Public GroupAddress As String
        Public DPT As String
    End Structure

    Public Enum MessageType
        Normal = 0
        Warning
        Error_
    End Enum



    Public Enum DEVICE_COMMAND
        All_Lights_Off = 0
        All_Lights_On = 1
        UOn = 2
        UOff = 3
    End Enum
    Public Enum LogLevel
        Normal = 1
        Debug = 2

    End Enum

    Public Structure pair
        Dim name As String
        Dim value As String
    End Structure
    <JsonObject>
    Public Class PedWraper
        <JsonProperty("ActionPairs")>
        Public Property ActionPairs As List(Of KNXGroupAddresPair)
    End Class

    ''' <summary>
    ''' Only Debug messages go to the HomeSeer log and only Info messages go to a file, so the
    ''' default Warning level and any other level are not written anywhere.
    ''' </summary>
    Public Sub Log(Message As String, Optional Log_Level As HomeSeer.PluginSdk.Logging.ELogType = Logging.ELogType.Warning)

        If Log_Level = Logging.ELogType.Debug Then
            hs.WriteLog(Log_Level, Message, IFACE_NAME, "")

        End If

        If Log_Level = Logging.ELogType.Info Then
            ' The log folder is chosen in this order: "Debug Logs", then "Logs", then the
            ' executable folder. Each entry is a timestamp, " ~ ", and the message. slash must be
            ' set beforehand, or the path parts are joined with no separator.
            If IO.Directory.Exists(gEXEPath & slash & "Debug Logs") Then

                IO.File.AppendAllText((gEXEPath & slash & "Debug Logs" & slash & IFACE_NAME) + ".log", Now.ToString & " ~ " & Message & vbCrLf)
            ElseIf IO.Directory.Exists(gEXEPath & slash & "Logs") Then

                IO.File.AppendAllText((gEXEPath & slash & "Logs" & slash & IFACE_NAME) + ".log", Now.ToString & " ~ " & Message & vbCrLf)
            Else

                IO.File.AppendAllText((gEXEPath & slash & IFACE_NAME) + ".log", Now.ToString & " ~ " & Message & vbCrLf)
            End If
        End If

    End Sub

End Module
