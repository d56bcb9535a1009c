''' <summary>The about box: the program's name and version, and OK to close it.</summary>
Public Class frmAbout
    Inherits Form

    Public Sub New()
        Dim cmdOK As New Button With {.Text = "确定", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        Controls.Add(New Label With {.Text = EasyUser.ProgramName & vbCrLf & "版本 " & EasyUser.ProgramVersion, .Dock = DockStyle.Fill})
        Controls.Add(cmdOK)
        AcceptButton = cmdOK
        Text = "关于"
    End Sub
End Class
