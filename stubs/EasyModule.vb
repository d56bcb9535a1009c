' Stand-in for what the outside library's modules share, which no registry serves.
''' <summary>Every module is handed the connection and the user ID after sign-in.</summary>
Public Class EasyModule
    Public Connection As EasyDBConnection
    Public UserID As Integer
End Class

''' <summary>A module whose instances all share one EventHandler, which raises its events.</summary>
Public Class EasyModule(Of T As New)
    Inherits EasyModule
    Private Shared ReadOnly Events As New T

    Public ReadOnly Property EventHandler As T
        Get
            Return Events
        End Get
    End Property
End Class

''' <summary>The help and about commands of a module's EventHandler, whose default the program may suppress.</summary>
Public Class HelpEventHandler
    Public Class CommandClickEventArgs
        Inherits EventArgs
        Public ReportID, CommandName As String
        Public UnDoDefault As Boolean
    End Class

    Public Event OnHelpClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)
    Public Event OnAboutClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)

    Public Sub RaiseOnHelpClick(ByVal e As CommandClickEventArgs)
        RaiseEvent OnHelpClick(Me, e)
    End Sub

    Public Sub RaiseOnAboutClick(ByVal e As CommandClickEventArgs)
        RaiseEvent OnAboutClick(Me, e)
    End Sub
End Class
