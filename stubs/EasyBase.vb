' Stand-in for the outside library's EasyBase module, which no registry serves. Its item editor is
' not rebuilt: a plain window with the item's row.
Namespace EasyBase
    Public Class EasyBase
        Inherits EasyModule(Of EventHandler)

        ''' <summary>Opens the editor of item ItemID of class ItemClassID, not modal.</summary>
        Public Function BasicItemEdit(ByVal ItemClassID As String, ByVal ItemID As Integer, ByVal Grid As EasyGrid.EasyGrid) As DataEditor
            BasicItemEdit = New DataEditor(Me, ItemClassID, ItemID)
            BasicItemEdit.Show()
        End Function
    End Class

    ''' <summary>The item editor: each change of a field raises BasicItemPropChanged with the editor.</summary>
    Public Class DataEditor
        Inherits Form
        Private Shared ReadOnly Tables As New Dictionary(Of String, String) From {{"01", "t_Employee"}, {"Goods", "Base_gz_Materiel"}}
        Private ReadOnly Row As DataRow

        Public Sub New(ByVal Base As EasyBase, ByVal ItemClassID As String, ByVal ItemID As Integer)
            Row = Base.Connection.GetSingleRow("Select * from " & Tables(ItemClassID) & " Where FID=@p0", ItemID)
            Text = Tables(ItemClassID) & " " & ItemID
            Controls.Add(New DataGridView With {.Dock = DockStyle.Fill, .DataSource = Row.Table})
            AddHandler Row.Table.ColumnChanged, Sub(sender, e) Base.EventHandler.RaiseBasicItemPropChanged(New EventHandler.BasicItemPropChangedEventArgs With {
                .ItemClassID = ItemClassID, .FieldName = e.Column.ColumnName, .NewValue = e.ProposedValue, .DataEditor = Me})
        End Sub

        Public Property ItemValue(ByVal FieldName As String) As Object
            Get
                Return Row(FieldName)
            End Get
            Set(ByVal Value As Object)
                Row(FieldName) = Value
            End Set
        End Property
    End Class

    Public Class EventHandler
        Inherits HelpEventHandler

        Public Class BasicDeleteEventArgs
            Inherits EventArgs
            Public ItemClassID As String
            Public ItemID As Integer
            Public LogicDelete, Cancel As Boolean
        End Class

        Public Class OnImportBasicDataItemCompleteEventArgs
            Inherits EventArgs
            Public ItemClassID As String
            Public ItemID As Integer
        End Class

        Public Class BasicItemPropChangedEventArgs
            Inherits EventArgs
            Public ItemClassID, FieldName As String
            Public NewValue As Object
            Public DataEditor As DataEditor
        End Class

        Public Event BasicAfterDelete(ByVal sender As Object, ByVal e As BasicDeleteEventArgs)
        Public Event OnImportBasicDataItemComplete(ByVal sender As Object, ByVal e As OnImportBasicDataItemCompleteEventArgs)
        Public Event BasicItemPropChanged(ByVal sender As Object, ByVal e As BasicItemPropChangedEventArgs)

        Public Sub RaiseBasicAfterDelete(ByVal e As BasicDeleteEventArgs)
            RaiseEvent BasicAfterDelete(Me, e)
        End Sub

        Public Sub RaiseOnImportBasicDataItemComplete(ByVal e As OnImportBasicDataItemCompleteEventArgs)
            RaiseEvent OnImportBasicDataItemComplete(Me, e)
        End Sub

        Public Sub RaiseBasicItemPropChanged(ByVal e As BasicItemPropChangedEventArgs)
            RaiseEvent BasicItemPropChanged(Me, e)
        End Sub
    End Class
End Namespace
