' Stand-in for the TrueView framework: the application's shared parts.
Imports Dordania.TrueView.Domain.Templates

''' <summary>
''' The entities that the workbench explores, the workbench and the template factory.
''' </summary>
Public NotInheritable Class MyApplication
    Private Shared ReadOnly s_explorableEntities As New List(Of Object)
    Private Shared ReadOnly s_templateFactory As New TemplateFactory
    Private Shared s_workbench As UI.Workbench

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property ExplorableEntities() As List(Of Object)
        Get
            Return s_explorableEntities
        End Get
    End Property

    ''' <summary>
    ''' Made on first use, showing the entities explorable then.
    ''' </summary>
    Public Shared ReadOnly Property Workbench() As Form
        Get
            If s_workbench Is Nothing Then s_workbench = New UI.Workbench(s_explorableEntities)
            Return s_workbench
        End Get
    End Property

    Public Shared ReadOnly Property TemplateFactory() As TemplateFactory
        Get
            Return s_templateFactory
        End Get
    End Property

    ''' <summary>
    ''' True once the workbench has been made.
    ''' </summary>
    Public Shared ReadOnly Property IsStarted() As Boolean
        Get
            Return s_workbench IsNot Nothing
        End Get
    End Property

End Class
