' Replacement for the HomeSeer JUI views (HomeSeer.Jui.Views, HomeSeer.Jui.Types), written from what
' the plug-in calls: a page of views, kept as JSON between the plug-in and the host.

Imports Newtonsoft.Json
Imports HomeSeer.Jui.Types

Namespace HomeSeer.Jui.Types
    Public Enum EInputType
        Text = 0
        Number = 1
    End Enum

    Public Enum ESelectListType
        DropDown = 0
        RadioList = 1
    End Enum
End Namespace

Namespace HomeSeer.Jui.Views

    Public MustInherit Class AbstractView
        Public Property Id As String
        Public Property Name As String
    End Class

    Public Class ViewGroup
        Inherits AbstractView
        Public Property Views As New List(Of AbstractView)
        Public Sub New(id As String, name As String)
            Me.Id = id
            Me.Name = name
        End Sub
        Public Sub AddView(view As AbstractView)
            Views.Add(view)
        End Sub
    End Class

    Public Class SelectListView
        Inherits AbstractView
        Public Property Options As List(Of String)
        Public Property Style As ESelectListType
        Public Property Selection As Integer
        Public Sub New(id As String, name As String, options As List(Of String), style As ESelectListType, selection As Integer)
            Me.Id = id
            Me.Name = name
            Me.Options = options
            Me.Style = style
            Me.Selection = selection
        End Sub
    End Class

    Public Class ToggleView
        Inherits AbstractView
        Public Property IsEnabled As Boolean
        Public Sub New(id As String, name As String, isEnabled As Boolean)
            Me.Id = id
            Me.Name = name
            Me.IsEnabled = isEnabled
        End Sub
    End Class

    Public Class InputView
        Inherits AbstractView
        Public Property Value As String
        Public Property InputType As EInputType
        Public Sub New(id As String, name As String, value As String, inputType As EInputType)
            Me.Id = id
            Me.Name = name
            Me.Value = value
            Me.InputType = inputType
        End Sub
        Public Function GetStringValue() As String
            Return Value
        End Function
    End Class

    Public Class Page
        Public Property Id As String
        Public Property Name As String
        Public Property Views As New List(Of AbstractView)

        Private Shared ReadOnly JsonSettings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}

        Public Sub AddViews(views As IEnumerable(Of AbstractView))
            Me.Views.AddRange(views)
        End Sub

        ''' <summary>Every view's id, those inside groups included.</summary>
        Public ReadOnly Property ViewIds As List(Of String)
            Get
                Return AllViews().Select(Function(v) v.Id).ToList()
            End Get
        End Property

        Public Function GetViewById(id As String) As AbstractView
            Return AllViews().FirstOrDefault(Function(v) v.Id = id)
        End Function

        Public Function AllViews() As List(Of AbstractView)
            Dim all As New List(Of AbstractView)
            For Each v In Views
                all.Add(v)
                If TypeOf v Is ViewGroup Then all.AddRange(DirectCast(v, ViewGroup).Views)
            Next
            Return all
        End Function

        Public Function ToJsonString() As String
            Return JsonConvert.SerializeObject(Me, JsonSettings)
        End Function

        Public Shared Function FromJsonString(json As String) As Page
            Return JsonConvert.DeserializeObject(Of Page)(json, JsonSettings)
        End Function
    End Class

    Public Class PageFactory
        Public Property Page As Page

        Public Shared Function CreateDeviceConfigPage(id As String, name As String) As PageFactory
            Return New PageFactory With {.Page = New Page With {.Id = id, .Name = name}}
        End Function
    End Class

End Namespace
