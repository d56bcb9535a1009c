' Stand-in for the outside library's EasyReport module and its grid, which no registry serves.
Namespace EasyReport
    Public Class EasyReport
        Inherits EasyModule(Of EventHandler)
        Public StatusBarStatePanel, StatusBarHelpPanel As StatusBarPanel
    End Class

    Public Class EventHandler
        Inherits HelpEventHandler

        Public Class GridDoubleClickEventArgs
            Inherits CommandClickEventArgs
            Public Grid As EasyGrid.EasyGrid
        End Class

        Public Event CommandClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)
        Public Event GridDoubleClick(ByVal sender As Object, ByVal e As GridDoubleClickEventArgs)

        Public Sub RaiseCommandClick(ByVal e As CommandClickEventArgs)
            RaiseEvent CommandClick(Me, e)
        End Sub

        Public Sub RaiseGridDoubleClick(ByVal e As GridDoubleClickEventArgs)
            RaiseEvent GridDoubleClick(Me, e)
        End Sub
    End Class
End Namespace

Namespace EasyGrid
    ''' <summary>The report grid: its rows and the current one.</summary>
    Public Class EasyGrid
        Public Rows As DataTable
        Public CurrentRow As Integer

        ''' <summary>The value in column ColName of row Row; Row Nothing means the current row.</summary>
        Default Public ReadOnly Property Item(ByVal Row As Object, ByVal ColName As String) As Object
            Get
                Return Rows.Rows(If(Row, CurrentRow))(ColName)
            End Get
        End Property
    End Class
End Namespace
