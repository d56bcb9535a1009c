''' <summary>The main window: a status bar with the panels that EasyBill and EasyReport write to.</summary>
Public Class frmMain
    Inherits Form
    Friend stbState As New StatusBarPanel With {.AutoSize = StatusBarPanelAutoSize.Spring}
    Friend stbHelp As New StatusBarPanel With {.AutoSize = StatusBarPanelAutoSize.Contents}

    Public Sub New()
        Dim stb As New StatusBar With {.ShowPanels = True}
        stb.Panels.AddRange({stbState, stbHelp})
        Controls.Add(stb)
    End Sub
End Class
