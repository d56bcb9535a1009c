' Starts the personnel and payroll desktop application and wires its shared library components
' together. Main sets login options on EasyUser and logs in. It then gives the resulting
' connection and user ID to most of the component instances held here, may record a daily sign-in,
' and shows frmMain modally between the start and exit scripts. The WithEvents fields bind to each
' component's EventHandler, so the handlers below react to help, about, delete, import,
' field-edit, report-command and script-compile events. All of them read the module-level Cnn and
' EasyUser that Main fills in.
Option Strict Off
Option Explicit On
Imports EasyRSGZ.modDECLARE
Imports System.IO
Imports System.Runtime.InteropServices

Imports Easy.Win.EasyBase
Imports Easy.Win.EasyUser

Imports Easy.Win.MainMenu
Imports Easy.Win.EasyGrid
Imports System.Windows.Forms
Imports System.Diagnostics
Imports Easy.Win.FC
Imports EasyRSGZ

Module ModMain
    ''' <summary>
    ''' Stays Nothing until Main's login succeeds; every handler that runs SQL through it assumes
    ''' that login has already happened.
    ''' </summary>
    Public Cnn As Easy.Win.EasyDBConnection
    Public EasyUser As New Easy.Win.EasyUser.EasyUser
    Public EasyBase As New Easy.Win.EasyBase.EasyBase
    ''' <summary>
    ''' Module field initializers run in declaration order, so each EasyX instance must stay
    ''' declared above the WithEvents field that reads its EventHandler, or that field would start
    ''' out as Nothing and its Handles clauses would never fire.
    ''' </summary>
    Private WithEvents BasicEvent As Easy.Win.EasyBase.EventHandler = EasyBase.EventHandler

    Public EasyBill As New Easy.Win.EasyBill.EasyBill
    Private WithEvents BillEvent As Easy.Win.EasyBill.EventHandler = EasyBill.EventHandler


    Public EasyWhere As New Easy.Win.EasyWhere.EasyWhere
    Private WithEvents WhereEvent As Easy.Win.EasyWhere.EventHandler = EasyWhere.EventHandler

    Public EasyReport As New Easy.Win.EasyReport.EasyReport
    Private WithEvents ReportEvent As Easy.Win.EasyReport.EventHandler = EasyReport.EventHandler
    Private WithEvents UserEvent As Easy.Win.EasyUser.EventHandler = EasyUser.EventHandler
    Public EasyPrint As New Easy.Win.EasyPrint.EasyPrint
    Public EasyMenu As New Easy.Win.MainMenu.EasyMenu

    ''' <summary>
    ''' Copied from EasyUser.LoginUserID after login and pushed into each component, so all of them
    ''' act as the same user.
    ''' </summary>
    Public UserID As Integer
    Public EasyFc As New Easy.Win.EasyFC
    Public EasyRSGZ As New EasyRSGZ.EasyRSGZ
    Private WithEvents RSGZEvent As EasyRSGZ.EventHandler = EasyRSGZ.EventHandler
    Public EasyOA As New Easy.Win.OA.EasyOA
    ''' <summary>
    ''' Sets every EasyUser login option before calling Login, because Login reads them. The
    ''' connection is then handed to the components before the main form opens, since their menus
    ''' and reports need it.
    ''' </summary>
    Sub Main()
        EasyUser.ProgramName = "中易通用人事工资管理系统"
        EasyUser.LoginFormText = "人事工资管理系统"
        EasyUser.ProgramVersion = "1.4.6"
        EasyUser.ClientNameShow = False
        EasyUser.DBName = "EasyRsGz"
        EasyUser.TryDays = 40
        EasyUser.TryAdvancePromptDays = 10
        EasyUser.SoftKey = "人事工资"
        EasyUser.UKey = "UKEY_PLACEHOLDER"
        EasyUser.RegisterAttachKeyShow = True
        EasyUser.RegisterDateShow = True
        EasyUser.StandAloneBySN = True
        EasyUser.ScriptEnable = True


        ' When Login returns False nothing below runs, and Main ends without showing a form.
        If EasyUser.Login(True) Then
            Cnn = EasyUser.Connection
            UserID = EasyUser.LoginUserID

            EasyMenu.UserID = UserID
            EasyMenu.Connection = Cnn
            ' The form is created before the components are set up because its stbState and
            ' stbHelp panels are handed to EasyBill and EasyReport as their status bar targets.
            Dim frm As New frmMain
            EasyBase.Connection = Cnn
            EasyBase.UserID = UserID
            EasyBill.Connection = Cnn

            EasyBill.UserID = UserID
            EasyBill.StatusBarStatePanel = frm.stbState
            EasyBill.StatusBarHelpPanel = frm.stbHelp

            EasyWhere.Connection = Cnn
            EasyWhere.UserID = UserID

            EasyReport.Connection = Cnn
            EasyReport.UserID = UserID
            EasyReport.StatusBarStatePanel = frm.stbState
            EasyReport.StatusBarHelpPanel = frm.stbHelp

            EasyPrint.Connection = Cnn
            EasyPrint.UserID = UserID
            EasyOA.Connection = Cnn
            EasyOA.UserID = UserID

            ' Daily auto sign-in runs only for a login tied to an employee (ID > 0) whose local
            ' setting AutoSignIn-<ID> is "1".
            Dim employeeID As Integer
            employeeID = EasyUser.GetLoginEmployeeID
            If employeeID > 0 Then
                If EasyUser.ReadLocalValue("AutoSignIn-" & employeeID, "") = "1" Then
                    Dim oldDate As String = EasyUser.ReadLocalValue("SignIn-" & employeeID, "")
                    ' The date comes from the server rather than the local clock. Both it and the
                    ' stored value use the yyyy-MM-dd form, so a plain string inequality means a
                    ' different day, or no earlier sign-in when the stored value is empty.
                    Dim nowDate As String = Format(EasyUser.GetServerDate, "yyyy-MM-dd")
                    If oldDate <> nowDate Then
                        Dim drEmp As DataRow
                        ' IsNull turns a missing work card ID into an empty string; FParentID is
                        ' written into FDeptID of the card record.
                        drEmp = Cnn.GetSingleRow("Select IsNull(FWorkCardID,'') as FWorkCardID,FParentID from t_Employee Where FID=" & employeeID)
                        Dim sSql As String
                        sSql = "Insert Into chk_Emp_WorkCard_Data(FDate,FCardID,FEmpID,FDeptID,FDateTime)" & _
                        "values('" & nowDate & "','" & Easy.Win.EasyFC.SQLEncode(drEmp("FWorkCardID")) & "'," & employeeID & "," & _
                        drEmp("FParentID") & ",getdate())"
                        Cnn.Execute(sSql)
                        ' The date is saved locally only after the insert has run, so later starts
                        ' on the same server day skip the insert.
                        EasyUser.SaveLocalValue("SignIn-" & employeeID, nowDate)
                    End If
                End If
            End If
            EasyUser.PowerClass2Text = "人事工资操作权限"
            frm.Text = EasyUser.ProgramName
            ' The start script runs before the modal main form opens. The exit script runs only
            ' after ShowDialog returns, when that form closes.
            EasyUser.RunApplicationStartScript()
            frm.ShowDialog()
            EasyUser.RunApplicationExitScript()
        End If
    End Sub
    ''' <summary>
    ''' Prefers the help file next to the executable and opens it through the shell's file
    ''' association; when that file is absent it falls back to EasyUser.Help with the program name.
    ''' </summary>
    Public Sub OpenHelp()
        Dim sHelpFile As String
        sHelpFile = Application.StartupPath & "\通用人事工资管理系统帮助.chm"
        If File.Exists(sHelpFile) Then
            Process.Start(sHelpFile)
        Else
            EasyUser.Help(My.Forms.frmMain, EasyUser.ProgramName)
        End If
    End Sub
    ''' <summary>
    ''' For the four listed report IDs, each named command always gets UnDoDefault set. When
    ''' RegisterAttachKey is non-empty, a not-purchased warning is also shown. Commands and reports
    ''' not listed fall through untouched.
    ''' </summary>
    Private Sub ReportEvent_CommandClick(ByVal sender As Object, ByVal e As Easy.Win.EasyReport.EventHandler.CommandClickEventArgs) Handles ReportEvent.CommandClick
        Select Case e.ReportID
            Case "chk_Emp_WorkScheme_Data"
                Select Case e.CommandName
                    Case "cmdAddScheme"
                        e.UnDoDefault = True
                        If EasyUser.RegisterAttachKey <> "" Then
                            e.UnDoDefault = True
                            MsgBox("对不起，您没有购买此模块！", MsgBoxStyle.Exclamation)
                        End If
                End Select
            Case "chk_Emp_WorkCard_Data"
                Select Case e.CommandName
                    Case "cmdReadData", "cmdAddData"
                        e.UnDoDefault = True

                        If EasyUser.RegisterAttachKey <> "" Then
                            e.UnDoDefault = True
                            MsgBox("对不起，您没有购买此模块！", MsgBoxStyle.Exclamation)
                        End If
                End Select
            Case "chk_Emp_Work_Detail"
                Select Case e.CommandName
                    Case "cmdCalData", "cmdAddData"
                        e.UnDoDefault = True
                        If EasyUser.RegisterAttachKey <> "" Then
                            e.UnDoDefault = True
                            MsgBox("对不起，您没有购买此模块！", MsgBoxStyle.Exclamation)
                        End If
                End Select

            Case "chk_Emp_Work_Total"
                Select Case e.CommandName
                    Case "cmdCountData", "cmdAddData"
                        e.UnDoDefault = True
                        If EasyUser.RegisterAttachKey <> "" Then
                            e.UnDoDefault = True
                            MsgBox("对不起，您没有购买此模块！", MsgBoxStyle.Exclamation)
                        End If
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Every component's help event, here and below, follows the same pattern: set UnDoDefault,
    ''' then call OpenHelp, so all help requests share one file lookup.
    ''' </summary>
    Private Sub ReportEvent_OnHelpClick(ByVal sender As Object, ByVal e As Easy.Win.EasyReport.EventHandler.CommandClickEventArgs) Handles ReportEvent.OnHelpClick
        e.UnDoDefault = True

        OpenHelp()
    End Sub


    ''' <summary>
    ''' Runs after a basic item is deleted and removes rows that share the deleted item's FID from
    ''' related tables.
    ''' </summary>
    Private Sub BasicEvent_BasicAfterDelete(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.BasicDeleteEventArgs) Handles BasicEvent.BasicAfterDelete
        Select Case e.ItemClassID
            Case "01"
                Try

                    ' Child rows are removed only when LogicDelete is False; a logical delete
                    ' leaves the related rows in place.
                    If e.LogicDelete = False Then
                        Cnn.Execute("Delete from Emp_ManStory Where FID=" & e.ItemID)
                        Cnn.Execute("Delete from Emp_CommunityConnection Where FID=" & e.ItemID)
                        Cnn.Execute("Delete from Emp_Certificate Where FID=" & e.ItemID)

                    End If
                Catch ex As Exception
                    ' On any SQL error it rolls back the connection's transaction, sets e.Cancel
                    ' and shows the error text.
                    Cnn.RollbackTrans()
                    e.Cancel = True
                    MsgBox("删除人员档案出错，信息：" & ex.Message, MsgBoxStyle.Exclamation, "提示")
                End Try

            Case "03"
                Try
                    ' Class "03" has no logical-delete check, so its procedure rows are removed on
                    ' every delete.
                    Cnn.Execute("Delete from Prod_WorkingProcedure Where FID=" & e.ItemID)
                Catch ex As Exception

                    Cnn.RollbackTrans()
                    e.Cancel = True
                    MsgBox("删除产品信息出错，信息：" & ex.Message, MsgBoxStyle.Exclamation, "提示")
                End Try
        End Select
    End Sub


    ''' <summary>
    ''' After an import, fills blank derived employee fields from the name and ID number, building a
    ''' single comma-joined SET list and running at most one UPDATE.
    ''' </summary>
    Private Sub BasicEvent_OnImportBasicDataItemComplete(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.OnImportBasicDataItemCompleteEventArgs) Handles BasicEvent.OnImportBasicDataItemComplete
        Select Case e.ItemClassID
            Case "01"
                Dim dr As DataRow
                dr = Cnn.GetSingleRow("Select FName,IsNull(FName_Spell,'') as FName_Spell,IsNull(FSFZH,'') as FSFZH,FBirthDay,IsNull(FSex,'') as FSex from t_Employee Where FID=" & e.ItemID)
                If dr IsNot Nothing Then
                    Dim sSql As String
                    ' An unset sSql counts as equal to "" in VB string comparisons, so the IIf
                    ' comma logic below works whether or not this branch ran.
                    If dr("FName_Spell") = "" Then
                        sSql = "FName_Spell='" & Easy.Win.EasyFC.SQLEncode(Easy.Win.EasyFC.GetChineseSpell(dr("FName"))) & "'"
                    End If
                    If dr("FSFZH") <> "" Then
                        Dim sBirthDay As String
                        ' The birthday is derived only when the column is NULL; an existing value
                        ' is never overwritten.
                        If IsDBNull(dr("FBirthDay")) Then

                            ' An 18-character ID takes year, month and day from characters 7-10,
                            ' 11-12 and 13-14, so digits "19900307" there give 1990-03-07. Any
                            ' other length takes characters 7-8, 9-10 and 11-12 and prefixes "19",
                            ' so "900307" gives 1990-03-07 too.
                            sBirthDay = IIf(Len(dr("FSfzh")) = 18, Mid(dr("FSfzh"), 7, 4) & "-" & Mid(dr("FSfzh"), 11, 2) & "-" & Mid(dr("FSfzh"), 13, 2), _
                            "19" & Mid(dr("FSfzh"), 7, 2) & "-" & Mid(dr("FSfzh"), 9, 2) & "-" & Mid(dr("FSfzh"), 11, 2))
                            ' IsDate drops a malformed result, such as month 13, so no bad date
                            ' reaches the UPDATE.
                            If IsDate(sBirthDay) Then
                                sSql = sSql & IIf(sSql <> "", ",", "") & "FBirthDay='" & Easy.Win.EasyFC.SQLEncode(sBirthDay) & "'"
                            End If
                        End If
                        If dr("FSex") = "" Then
                            ' Sex comes from one digit: character 15 when the ID has 15
                            ' characters, otherwise character 17. An odd digit gives 男 and an even
                            ' one gives 女; for example, a 7 in that position gives 男.
                            sSql = sSql & IIf(sSql <> "", ",", "") & "FSex='" & IIf(Len(dr("FSfzh")) = 15, IIf(Val(Mid(dr("FSfzh"), 15, 1)) Mod 2 = 1, "男", "女"), IIf(Val(Mid(dr("FSfzh"), 17, 1)) Mod 2 = 1, "男", "女")) & "'"
                        End If
                    End If
                    If sSql <> "" Then
                        Cnn.Execute("Update t_Employee set " & sSql & " Where FID=" & e.ItemID)
                    End If
                End If
                ' Disposes the DataTable behind the fetched row once the update is done.
                dr.Table.Dispose()
                dr = Nothing
            Case "Goods"
                ' For materiel items, a blank spelling is filled from the stored name with a
                ' second query, matching what the employee branch does for FName_Spell.
                If Cnn.GetSingleValue("Select isnull(FName_Spell,'') from Base_gz_Materiel Where FID=" & e.ItemID) = "" Then
                    Cnn.Execute("Update Base_gz_Materiel set FName_Spell='" & Easy.Win.EasyFC.SQLEncode(Easy.Win.EasyFC.GetChineseSpell(Cnn.GetSingleValue("Select FName from Base_gz_Materiel Where FID=" & e.ItemID))) & "' Where FID=" & e.ItemID)
                End If
        End Select
    End Sub

    Private Sub BasicEvent_OnHelpClick(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.CommandClickEventArgs) Handles BasicEvent.OnHelpClick
        e.UnDoDefault = True

        OpenHelp()
    End Sub

    Private Sub ReportEvent_GridDoubleClick(ByVal sender As Object, ByVal e As Easy.Win.EasyReport.EventHandler.GridDoubleClickEventArgs) Handles ReportEvent.GridDoubleClick
        Select Case e.ReportID
            ' Double-clicking a row in any of the twelve alarm reports opens the class "01" item
            ' editor for the row's FID and sets UnDoDefault.
            Case "Alarm1", "Alarm2", "Alarm3", "Alarm4", "Alarm5", "Alarm6", "Alarm7", "Alarm8", "Alarm9", "Alarm10", "Alarm11", "Alarm12"
                EasyBase.BasicItemEdit("01", e.Grid(Nothing, "FID"), e.Grid)
                e.UnDoDefault = True
        End Select
    End Sub

    ''' <summary>
    ''' All about handlers, here and below, show frmAbout modally and then set UnDoDefault.
    ''' </summary>
    Private Sub ReportEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyReport.EventHandler.CommandClickEventArgs) Handles ReportEvent.OnAboutClick
        Dim frm As New frmAbout
        frm.ShowDialog()
        frm = Nothing
        e.UnDoDefault = True

    End Sub

    Private Sub BasicEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.CommandClickEventArgs) Handles BasicEvent.OnAboutClick
        Dim frm As New frmAbout
        frm.ShowDialog()
        frm = Nothing
        e.UnDoDefault = True
    End Sub

    Private Sub BillEvent_AfterCheck1(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CancelEventArgs) Handles BillEvent.AfterCheck1
        Select Case e.TemplateID
        End Select
    End Sub

    Private Sub BillEvent_OnHelpClick(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CommandClickEventArgs) Handles BillEvent.OnHelpClick
        e.UnDoDefault = True

        OpenHelp()
    End Sub

    Private Sub BillEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyBill.EventHandler.CommandClickEventArgs) Handles BillEvent.OnAboutClick
        Dim frm As New frmAbout
        frm.ShowDialog()
        frm = Nothing
        e.UnDoDefault = True
    End Sub

    Private Sub UserEvent_OnHelpClick(ByVal sender As Object, ByVal e As Easy.Win.EasyUser.EventHandler.CommandClickEventArgs) Handles UserEvent.OnHelpClick
        e.UnDoDefault = True

        OpenHelp()
    End Sub

    Private Sub UserEvent_OnAboutClick(ByVal sender As Object, ByVal e As Easy.Win.EasyUser.EventHandler.CommandClickEventArgs) Handles UserEvent.OnAboutClick
        Dim frm As New frmAbout
        frm.ShowDialog()
        frm = Nothing
        e.UnDoDefault = True

    End Sub

    ''' <summary>
    ''' Keeps FName_Spell in the open editor in step with FName while the user types, for the same
    ''' two classes the import handler fills.
    ''' </summary>
    Private Sub BasicEvent_BasicItemPropChanged(ByVal sender As Object, ByVal e As Easy.Win.EasyBase.EventHandler.BasicItemPropChangedEventArgs) Handles BasicEvent.BasicItemPropChanged
        Select Case e.ItemClassID
            Case "01", "Goods"
                Select Case e.FieldName
                    Case "FName"
                        e.DataEditor.ItemValue("FName_Spell") = Easy.Win.EasyFC.GetChineseSpell(e.NewValue)
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Exposes the module's component instances to scripts under fixed names. Renaming any of these
    ''' strings would break scripts that refer to that name.
    ''' </summary>
    Private Sub UserEvent_OnBeforeVBAEngineCompile(ByVal sender As Object, ByVal e As Easy.Win.EasyUser.EventHandler.OnBeforeVBAEngineCompileEventArgs) Handles UserEvent.OnBeforeVBAEngineCompile
        e.Engine.AppName = Application.ProductName
        e.Engine.AddGlobalObject("Cnn", EasyUser.Connection, "object")
        e.Engine.AddGlobalObject("EasyBase", EasyBase, "object")
        e.Engine.AddGlobalObject("EasyUser", EasyUser, "object")
        e.Engine.AddGlobalObject("EasyFc", EasyFc, "object")
        e.Engine.AddGlobalObject("EasyBill", EasyBill, "object")
        e.Engine.AddGlobalObject("EasyReport", EasyReport, "object")
        e.Engine.AddGlobalObject("EasyWhere", EasyWhere, "object")
        e.Engine.AddGlobalObject("EasyPrint", EasyPrint, "object")
        e.Engine.AddGlobalObject("EasyRSGZ", EasyRSGZ, "object")
    End Sub
    ''' <summary>
    ''' When the server named in the error is recognised as a database server, tries to install the
    ''' EasyRsGz database from the Data folder, and reports whether that worked through e.Handled.
    ''' </summary>
    Private Sub UserEvent_ConnectDBError(ByVal sender As Object, ByVal e As Easy.Win.EasyUser.EventHandler.ConnectDBErrorEventArgs) Handles UserEvent.ConnectDBError
        If EasyUser.IsDBServer(e.DBServerName) Then
            e.Handled = EasyUser.InstallDB("EasyRsGz", Application.StartupPath & "\Data\EasyRsGz", Application.StartupPath & "\Data\")
        End If

    End Sub

    ''' <summary>
    ''' Help from the EasyRSGZ component also goes through OpenHelp, like the library components
    ''' above.
    ''' </summary>
    Private Sub RSGZEvent_OnHelpClick(ByVal sender As Object, ByVal e As EasyRSGZ.EventHandler.OnHelpClickEventArgs) Handles RSGZEvent.OnHelpClick
        e.UnDoDefault = True
        OpenHelp()
    End Sub
End Module
