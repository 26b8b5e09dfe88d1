''' <summary>
''' Pairs a data point type with its name, defaulting to Not_Set and empty.
''' </summary>
Public Class DPTPairs
    Public Property Value As enumDataPointTypes = enumDataPointTypes.Not_Set
    Public Property Name As String = ""
End Class
