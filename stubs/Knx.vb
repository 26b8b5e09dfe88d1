' Stand-in for the KNX Falcon SDK and for the KNX bus with its IP interface (a device, not rebuilt).
' The bus is simulated in memory and touches no network: every Bus object of this process is
' attached to the same simulated bus, which keeps the current value of each group address.

Namespace Knx.Bus.Common

    Public Enum BusConnectionStatus
        Connected = 0
        ConnectionLost = 1
        Closed = 2
        Connecting = 3
        Disconnecting = 4
    End Enum

    Public Enum Priority
        System = 0
        Normal = 1
        Urgent = 2
        Low = 3
    End Enum

    Public Class IndividualAddress
        Public Property Address As String = "0.0.0"
        Public Overrides Function ToString() As String
            Return Address
        End Function
    End Class

    Public Class GroupValueEventArgs
        Inherits EventArgs
        Public Property Address As String
        Public Property IndividualAddress As New IndividualAddress
        Public Property IsConfirmation As Boolean
        Public Property IsRead As Boolean
        Public Property IsResponse As Boolean
        Public Property IsSecure As Boolean
        Public Property IsWrite As Boolean
        Public Property TelegramPriority As Priority = Priority.Low
        Public Property Value As GroupValues.GroupValue
    End Class

End Namespace

Namespace Knx.Bus.Common.GroupValues

    ''' <summary>The bytes of a telegram's value.</summary>
    Public Class GroupValue
        Public ReadOnly Property Value As Byte()

        Public Sub New(value As Byte())
            Me.Value = value
        End Sub
        Public Sub New(value As Byte)
            Me.New(New Byte() {value})
        End Sub
        Public Sub New(value As Boolean)
            Me.New(CByte(If(value, 1, 0)))
        End Sub
        Public Sub New(value As SmallValue)
            Me.New(value.Value)
        End Sub

        Public Overrides Function ToString() As String
            Return BitConverter.ToString(Value).Replace("-", " ")
        End Function
    End Class

    ''' <summary>A value of a few bits, sent in one byte.</summary>
    Public MustInherit Class SmallValue
        Public ReadOnly Property Value As Byte
        Protected Sub New(value As Integer, bits As Integer)
            Me.Value = CByte(value And ((1 << bits) - 1))
        End Sub
    End Class

    Public Class TwoBit
        Inherits SmallValue
        Public Sub New(value As Integer)
            MyBase.New(value, 2)
        End Sub
    End Class

    Public Class FourBit
        Inherits SmallValue
        Public Sub New(value As Integer)
            MyBase.New(value, 4)
        End Sub
        Public Shared Narrowing Operator CType(value As Integer) As FourBit
            Return New FourBit(value)
        End Operator
    End Class

    Public Class SixBit
        Inherits SmallValue
        Public Sub New(value As Integer)
            MyBase.New(value, 6)
        End Sub
    End Class

End Namespace

Namespace Knx.Bus.Common.Configuration

    Public MustInherit Class ConnectorParameters
        ''' <summary>How the connection reaches the bus, as the console shows it.</summary>
        Public Property Description As String = "routing"
    End Class

    Public Class KnxIpRoutingConnectorParameters
        Inherits ConnectorParameters
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The individual address is ignored here, though on a real routing connection it is the
        ''' interface's own KNX address.
        ''' </summary>
        Public Sub New(multicastAddress As String, individualAddress As String)
            Description = "routing " & multicastAddress
        End Sub
    End Class

    Public Class KnxIpTunnelingConnectorParameters
        Inherits ConnectorParameters
        Public Sub New(ipAddress As String, port As Integer, useNat As Boolean)
            Description = "tunnel " & ipAddress & ":" & port & If(useNat, " NAT", "")
        End Sub
    End Class

End Namespace

Namespace Knx.Falcon.Sdk

    Public Class Bus
        Private Shared ReadOnly CurrentValues As New Dictionary(Of String, Byte())
        Private Shared ReadOnly Attached As New List(Of Bus)

        Public Event StateChanged As Action(Of Knx.Bus.Common.BusConnectionStatus)
        Public Event GroupValueReceived As Action(Of Knx.Bus.Common.GroupValueEventArgs)
        Public Event GroupValueReadReceived As Action(Of Knx.Bus.Common.GroupValueEventArgs)
        Public Event LocalInterfaceAddressChanged As Action(Of Knx.Bus.Common.IndividualAddress)

        Public ReadOnly Property IsConnected As Boolean

        Private ReadOnly _parameters As Knx.Bus.Common.Configuration.ConnectorParameters

        Public Sub New(parameters As Knx.Bus.Common.Configuration.ConnectorParameters)
            _parameters = parameters
        End Sub

        ''' <summary>
        ''' Connect always succeeds at once, with no network, whereas a real connection can fail or
        ''' drop later. This stub never raises GroupValueReadReceived or
        ''' LocalInterfaceAddressChanged, which a real interface raises for read requests and
        ''' address changes on the bus.
        ''' </summary>
        Public Sub Connect()
            Console.WriteLine("KNX connect by " & _parameters.Description)
            SyncLock Attached
                Attached.Add(Me)
            End SyncLock
            _IsConnected = True
            RaiseEvent StateChanged(Knx.Bus.Common.BusConnectionStatus.Connected)
        End Sub

        Public Sub Disconnect()
            SyncLock Attached
                Attached.Remove(Me)
            End SyncLock
            _IsConnected = False
            RaiseEvent StateChanged(Knx.Bus.Common.BusConnectionStatus.Closed)
        End Sub

        ''' <summary>
        ''' Priority is ignored, and the write only stores and logs the value. No other attached Bus
        ''' gets GroupValueReceived, as every listener on a real bus would; only SendTelegram
        ''' notifies them.
        ''' </summary>
        Public Sub WriteValue(groupAddress As String, value As Knx.Bus.Common.GroupValues.GroupValue, priority As Knx.Bus.Common.Priority)
            If Not IsConnected Then Throw New InvalidOperationException("The bus is not connected")
            SyncLock Attached
                CurrentValues(groupAddress) = value.Value
            End SyncLock
            Console.WriteLine("KNX write " & groupAddress & " " & value.ToString)
        End Sub

        ''' <summary>
        ''' A real read sends a read request and waits up to timeout for a device's response. This
        ''' one answers at once from the stored value, and for an address never written or sent it
        ''' throws TimeoutException at once without waiting; priority is ignored.
        ''' </summary>
        Public Function ReadValue(groupAddress As String, priority As Knx.Bus.Common.Priority, timeout As Integer) As Knx.Bus.Common.GroupValues.GroupValue
            If Not IsConnected Then Throw New InvalidOperationException("The bus is not connected")
            Console.WriteLine("KNX read " & groupAddress)
            SyncLock Attached
                If CurrentValues.ContainsKey(groupAddress) Then Return New Knx.Bus.Common.GroupValues.GroupValue(CurrentValues(groupAddress))
            End SyncLock
            Throw New TimeoutException("No answer from " & groupAddress & " within " & timeout & " ms")
        End Function

        ''' <summary>A telegram that another device puts on the bus: it becomes the address's current
        ''' value and reaches every connected Bus.</summary>
        Public Shared Sub SendTelegram(groupAddress As String, value As Byte())
            Dim receivers As List(Of Bus)
            SyncLock Attached
                CurrentValues(groupAddress) = value
                receivers = Attached.ToList()
            End SyncLock
            For Each b As Bus In receivers
                Dim args As New Knx.Bus.Common.GroupValueEventArgs With {.Address = groupAddress, .IsWrite = True,
                    .Value = New Knx.Bus.Common.GroupValues.GroupValue(value)}
                b.Receive(args)
            Next
        End Sub

        Private Sub Receive(args As Knx.Bus.Common.GroupValueEventArgs)
            RaiseEvent GroupValueReceived(args)
        End Sub
    End Class

End Namespace
