' Stand-ins for the outside library's other modules (EasyBill, EasyWhere, EasyPrint, EasyMenu,
' EasyOA) and for EasyRSGZ, which no registry serves.
Namespace EasyBill
    Public Class EasyBill
        Inherits EasyModule(Of EventHandler)
        Public StatusBarStatePanel, StatusBarHelpPanel As StatusBarPanel
    End Class

    Public Class EventHandler
        Inherits HelpEventHandler

        Public Class CancelEventArgs
            Inherits ComponentModel.CancelEventArgs
            Public TemplateID As String
        End Class

        Public Event AfterCheck1(ByVal sender As Object, ByVal e As CancelEventArgs)
    End Class
End Namespace

Namespace EasyWhere
    Public Class EasyWhere
        Inherits EasyModule(Of EventHandler)
    End Class

    Public Class EventHandler
    End Class
End Namespace

Namespace EasyPrint
    Public Class EasyPrint
        Inherits EasyModule
    End Class
End Namespace

Namespace MainMenu
    Public Class EasyMenu
        Inherits EasyModule
    End Class
End Namespace

Namespace OA
    Public Class EasyOA
        Inherits EasyModule
    End Class
End Namespace

Namespace Global.EasyRSGZ
    Public Class EasyRSGZ
        Inherits Easy.Win.EasyModule(Of EventHandler)
    End Class

    Public Class EventHandler
        Public Class OnHelpClickEventArgs
            Inherits Easy.Win.HelpEventHandler.CommandClickEventArgs
        End Class

        Public Event OnHelpClick(ByVal sender As Object, ByVal e As OnHelpClickEventArgs)

        Public Sub RaiseOnHelpClick(ByVal e As OnHelpClickEventArgs)
            RaiseEvent OnHelpClick(Me, e)
        End Sub
    End Class
End Namespace
