''' <summary>
''' One group address of a feature, kept as JSON in the feature's PlugExtraData. Action is the signed
''' DPT number that SetupHSDevice gives the pair: positive for a control, negative for a status, 0 unset.
''' </summary>
Public Class KNXGroupAddresPair
    Public Property dvRef As Integer
    Public Property Name As String = ""
    Public Property Action As Integer
    Public Property DPT As enumDataPointTypes
    Public Property GroupAddress As String = ""
    Public Property PollMe As Boolean
End Class

Namespace HSPI_izKNX
    ''' <summary>
    ''' The pair as the older izKNX plug-in stored it, with BinaryFormatter, under "izknxped".
    ''' </summary>
    <Serializable>
    Public Class KNXGroupAddresPair
        Public GroupAddress As String
        Public Name As String
        Public dvRef As Integer
        Public DPT As Integer
        Public PollMe As Boolean
    End Class
End Namespace

Namespace classes
    Public Class hsCollection
    End Class

    Public Class action
    End Class

    Public Class trigger
    End Class
End Namespace
