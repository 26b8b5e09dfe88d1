' Holds the KNX plugin's shared state: the bus object, the group-address and lookup tables, two
' timers and the settings kept in the SETTINGS section of IniFileName. Each settings property
' reads its key through hs.GetINISetting. A missing key comes back as "NONE", and the property
' then writes and returns a default, so the first read seeds the file. The polling timer walks
' GroupAddressTable and polls every pair flagged PollMe. The general timer forces a garbage
' collection and then calls CheckKNXBusConnection.
Imports Knx.Falcon.Sdk
Imports Knx.Bus.Common.Configuration

Partial Module branelorKNX

#Region "Declarations"

    Friend _GroupAddressStructure As Byte
    Friend GAXMLDictionary As SortedDictionary(Of String, GAXML)
    Friend Const _DimStepValue As Integer = 1
    ' The root device's subtype number, so its SubTypeDescription reads IFACE_NAME & " 999998".
    Friend Const id As Integer = enumDataPointTypes.KNX_Root

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses in the Timers region attach the Elapsed handlers
    ''' to whatever Timer instance is later assigned here.
    ''' </summary>
    Friend WithEvents PollingTimer As Timers.Timer
    Friend WithEvents GeneralTimer As Timers.Timer

    ''' <summary>
    ''' Built when the module is first touched, using routing connector parameters from their
    ''' default constructor, so the bus exists before any settings have been read.
    ''' </summary>
    Friend KNXBus As Knx.Falcon.Sdk.Bus = New Knx.Falcon.Sdk.Bus(New Knx.Bus.Common.Configuration.KnxIpRoutingConnectorParameters())

    ' Structures to hold address and properties of devices and groups

    Friend PEDName As String = (IFACE_NAME & "PED").ToLower()
    Friend GroupAddressTable As New List(Of KNXGroupAddresPair)
    Friend DataPointTypeTable As New List(Of KeyValuePair(Of String, String))
    Friend ActionPairTable As New List(Of KeyValuePair(Of String, String))

    Friend _CurrentKNXRoot As Integer = 0
    Friend _ConnectionKeepAlive As Boolean = True
    Friend _PollingFrequency As Integer = 300
    Friend _TimerBasedPoll As Boolean = False
    Friend _UseEventCallBack As Boolean = False
    Private GeneralTimerInterval As Integer = 120

    Friend _Location1 As String = IFACE_NAME
    Friend _Location2 As String = IFACE_NAME

    Friend branelorTemperatureScale As String = ""

    Friend DPTDeviceTypeLookup As New Collections.Generic.Dictionary(Of String, String)

    ''' <summary>
    ''' Fields declared without an As clause are typed Object, so these hold the arrays untyped.
    ''' GetNames and GetValues both order by underlying value, which keeps index i of a names array
    ''' in step with index i of its values array.
    ''' </summary>
    Private DPTnames = [Enum].GetNames(GetType(enumDataPointTypes))
    Private DPTvalues = [Enum].GetValues(GetType(enumDataPointTypes))
    Private Actionnames = [Enum].GetNames(GetType(enumKNXActions))
    Private Actionvalues = [Enum].GetValues(GetType(enumKNXActions))

    Private sGraphicPath As String = "/images/HomeSeer/status/"

#End Region

#Region "INI Helpers"

    ''' <summary>
    ''' Returns the text before the first "=". For "Poll=1,2", InStr gives 5 and Left takes 4
    ''' characters, giving "Poll". With no "=", InStr is 0 and Left receives -1, which raises an
    ''' ArgumentException.
    ''' </summary>
    Private Function IniLineName(ByRef IniStr As String) As String
        Return Left(IniStr, InStr(IniStr, "=") - 1)
    End Function

    ''' <summary>
    ''' Returns the text after the first "=", split on commas. For "Poll=1,2" the length is 8 and
    ''' InStr is 5, so Right takes 3 characters, "1,2", which splits to {"1","2"}. A line without
    ''' "=" yields the whole line split on commas.
    ''' </summary>
    Private Function IniLineValsStr(ByRef IniStr As String) As String()
        Dim sVals As String = Right(IniStr, IniStr.Length - InStr(IniStr, "="))
        Return sVals.Split(","c)
    End Function

    ''' <summary>
    ''' Produces the same comma-split pieces as IniLineValsStr, copied into a new String array; no
    ''' integer conversion takes place.
    ''' </summary>
    Private Function IniLineValsInt(ByRef IniStr As String) As String()
        Dim sVals As String = Right(IniStr, IniStr.Length - InStr(IniStr, "="))
        Dim sParts() As String = sVals.Split(","c)
        Dim aResult(sParts.Length - 1) As String
        Dim i As Integer = 0
        For i = 0 To sParts.Length - 1
            aResult(i) = sParts(i)
        Next
        Return aResult
    End Function

#End Region

#Region "Settings"

    ''' <summary>
    ''' Unlike the other settings, this one uses the fixed key "Polling Frequency" (with a space)
    ''' rather than the accessor name. It is also separate from the _PollingFrequency field above.
    ''' </summary>
    Friend Property PollingFrequency As Integer
        Get
            Dim sValue As String = hs.GetINISetting("SETTINGS", "Polling Frequency", "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", "Polling Frequency", "60", IniFileName)
                Return 60
            Else
                ' Val reads only a leading number, so "45s" gives 45 and non-numeric text gives 0
                ' rather than throwing.
                Return CInt(Val(sValue))
            End If
        End Get
        Set(value As Integer)
            hs.SaveINISetting("SETTINGS", "Polling Frequency", value.ToString(), IniFileName)
        End Set
    End Property

    Friend Property TimerBasedPoll As Boolean
        Get
            ' StackFrame(0) is the running accessor, whose compiled name is "get_TimerBasedPoll"
            ' or "set_TimerBasedPoll". Dropping the first four characters leaves "TimerBasedPoll"
            ' as the INI key. The same pattern names every key below, so renaming a property
            ' silently moves its setting to a new key.
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "FALSE", IniFileName)
                Return False
            Else
                ' CBool accepts "True"/"False" in any case as well as numeric text. Any other
                ' stored text throws InvalidCastException out of the getter.
                Return CBool(sValue)
            End If
        End Get
        Set(value As Boolean)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, CStr(value), IniFileName)
        End Set
    End Property

    Friend Property Location1 As String
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, IFACE_NAME, IniFileName)
                Return IFACE_NAME
            Else
                Return sValue
            End If
        End Get
        Set(value As String)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, value, IniFileName)
        End Set
    End Property

    Friend Property Location2 As String
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, IFACE_NAME, IniFileName)
                Return IFACE_NAME
            Else
                Return sValue
            End If
        End Get
        Set(value As String)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, value, IniFileName)
        End Set
    End Property

    ''' <summary>
    ''' Reads the file version of HSPI_branelorKNX.exe, resolved against the current working
    ''' directory. If that lookup throws, it falls back to the stored LastVersion, which seeds its
    ''' own default on first read.
    ''' </summary>
    Friend ReadOnly Property CurrentVersion As String
        Get
            Try
                Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo("HSPI_branelorKNX.exe")
                CurrentVersion = fvi.FileVersion
            Catch ex As Exception
                CurrentVersion = LastVersion
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stores the version string as plain text. The default is written to the INI file the first
    ''' time the key is found missing.
    ''' </summary>
    Friend Property LastVersion As String
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "3.0.0.1", IniFileName)
                Return "3.0.0.1"
            Else
                Return sValue
            End If
        End Get
        Set(value As String)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, value.ToString(), IniFileName)
        End Set
    End Property

    Friend Property IncludeLocation1 As Boolean
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "FALSE", IniFileName)
                Return False
            Else
                Return CBool(sValue)
            End If
        End Get
        Set(value As Boolean)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, CStr(value), IniFileName)
        End Set
    End Property

    Friend Property IncludeLocation2 As Boolean
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "FALSE", IniFileName)
                Return False
            Else
                Return CBool(sValue)
            End If
        End Get
        Set(value As Boolean)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, CStr(value), IniFileName)
        End Set
    End Property

    ''' <summary>
    ''' Both the address and the port are kept as strings. Nothing here checks their format; they
    ''' are returned exactly as stored.
    ''' </summary>
    Friend Property IPAddress As String
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "192.168.1.94", IniFileName)
                Return "192.168.1.94"
            Else
                Return sValue
            End If
        End Get
        Set(value As String)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, value, IniFileName)
        End Set
    End Property

    Friend Property KNXPort As String
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "3671", IniFileName)
                Return "3671"
            Else
                Return sValue
            End If
        End Get
        Set(value As String)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, value, IniFileName)
        End Set
    End Property

    Friend Property KNXBusTunnel As Boolean
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "FALSE", IniFileName)
                Return False
            Else
                Return CBool(sValue)
            End If
        End Get
        Set(value As Boolean)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, CStr(value), IniFileName)
        End Set
    End Property

    Friend Property UseNAT As Boolean
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "FALSE", IniFileName)
                Return False
            Else
                Return CBool(sValue)
            End If
        End Get
        Set(value As Boolean)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, CStr(value), IniFileName)
        End Set
    End Property

    Friend Property ConnectionKeepAlive As Boolean
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "TRUE", IniFileName)
                Return True
            Else
                Return CBool(sValue)
            End If
        End Get
        Set(value As Boolean)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, CStr(value), IniFileName)
        End Set
    End Property

    ''' <summary>
    ''' CByte throws on text that is not numeric or lies outside 0 to 255. The default of 3 is
    ''' returned as a Byte after "3" is written to the file.
    ''' </summary>
    Friend Property GroupAddressStructure As Byte
        Get
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            Dim sValue As String = hs.GetINISetting("SETTINGS", sName, "NONE", IniFileName)
            If sValue = "NONE" Then
                hs.SaveINISetting("SETTINGS", sName, "3", IniFileName)
                Return 3
            Else
                Return CByte(sValue)
            End If
        End Get
        Set(value As Byte)
            Dim sf As New StackFrame(0)
            Dim sName As String = sf.GetMethod().Name
            sName = Right(sName, sName.Length - 4)
            hs.SaveINISetting("SETTINGS", sName, CStr(value), IniFileName)
        End Set
    End Property

#End Region

#Region "Timers"

    ''' <summary>
    ''' Each tick polls, in table order, every pair whose PollMe is set, passing True as the second
    ''' argument. An exception from any pair ends the pass at that point; the remaining pairs wait
    ''' for the next tick, and only the message is logged.
    ''' </summary>
    Private Sub PollingTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles PollingTimer.Elapsed
        Try
            For Each pair As KNXGroupAddresPair In GroupAddressTable
                If pair.PollMe Then KNXPollDevice(pair.GroupAddress, True)
            Next
            ' Logged at level 3 only after the loop completes, so a failed pass produces the error
            ' entry instead of this one.
            WriteLog("branelorKNX DEBUG", "Running Polling Timer", 3, False)
        Catch ex As Exception
            WriteLog("branelorKNX ERROR", "Error in Timer function. Error message: " & ex.Message, 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' Has no Try block, unlike the polling handler, so an exception from CheckKNXBusConnection is
    ''' not logged here.
    ''' </summary>
    Friend Sub GeneralTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles GeneralTimer.Elapsed
        WriteLog("branelorKNX DEBUG", "Running General Timer", 5, False)
        ' A full collection is forced on every tick before the bus check runs, so the check always
        ' follows the collection.
        GC.Collect()
        WriteLog("branelorKNX DEBUG", "Garbage Collection Complete", 5, False)
        CheckKNXBusConnection()
    End Sub

#End Region

End Module
