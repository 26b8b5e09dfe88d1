''' <summary>
''' Holds a KNX scale's minimum and maximum as strings; the constructor sets both to empty, and the
''' Serializable attribute lets instances be serialized.
''' </summary>
<Serializable>
Public Class KNXScale

    Private sMinimum As String
    Private sMaximum As String
    Public Property Maximum() As String
        Get
            Return sMaximum
        End Get
        Set(ByVal value As String)
            sMaximum = value
        End Set
    End Property

    Public Property Minimum() As String
        Get
            Return sMinimum
        End Get
        Set(ByVal value As String)
            sMinimum = value
        End Set
    End Property

    Public Sub New()
        Minimum = ""
        Maximum = ""
    End Sub

End Class
