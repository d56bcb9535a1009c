''' <summary>
''' Exercises the program's handlers for record events of the base and report modules against the
''' real database through Cnn. Each test first makes Start run the program and writes its own rows
''' with Put, under FIDs of its own. It then raises an event as the host would and reads the tables
''' or the window titles back. Delete plays the host's side of a delete. PutEmployee and Rows set up
''' and count an employee's rows across its four tables, and Imported raises the import event and
''' reads the derived fields.
''' </summary>
Public Class RecordTests
    ''' <summary>The host's part of a delete: the item's row goes in a transaction that the handlers may cancel.</summary>
    Private Sub Delete(ByVal ItemClassID As String, ByVal Table As String, ByVal FID As Integer, ByVal LogicDelete As Boolean)
        ' The host's delete runs inside a transaction that is committed only after the handlers
        ' have seen the event.
        Cnn.BeginTrans()
        ' A logical delete leaves the row in place; a physical one removes only the row of Table
        ' here, and any linked rows are left to the handlers.
        If Not LogicDelete Then Cnn.Execute("Delete from " & Table & " Where FID=@p0", FID)
        Dim e As New Easy.Win.EasyBase.EventHandler.BasicDeleteEventArgs With {.ItemClassID = ItemClassID, .ItemID = FID, .LogicDelete = LogicDelete}
        EasyBase.EventHandler.RaiseBasicAfterDelete(e)
        ' When a handler sets Cancel, nothing is committed here; the failed-delete test then
        ' expects every row of the item to be back.
        If Not e.Cancel Then Cnn.CommitTrans()
    End Sub

    ''' <summary>
    ''' Puts the employee row and a row with the same FID in each of its three linked tables, so
    ''' Rows gives 4 for a freshly put employee.
    ''' </summary>
    Private Sub PutEmployee(ByVal FID As Integer)
        Put("t_Employee", "FID,FName", FID, "张三")
        For Each Table As String In {"Emp_ManStory", "Emp_CommunityConnection", "Emp_Certificate"}
            Put(Table, "FID,FText", FID, Table)
        Next
    End Sub

    ''' <summary>
    ''' Union All keeps duplicate FIDs, so each table holding a row for FID adds one: 4 when the
    ''' employee and all its linked rows exist, 0 when all are gone.
    ''' </summary>
    Private Function Rows(ByVal FID As Integer) As Long
        Return Cnn.GetSingleValue("Select Count(*) from (Select FID from t_Employee Union All Select FID from Emp_ManStory Union All " &
            "Select FID from Emp_CommunityConnection Union All Select FID from Emp_Certificate) r Where FID=@p0", FID)
    End Function

    <Fact>
    Sub A_physical_delete_removes_the_rows_of_an_employee_or_a_product_and_a_logical_one_keeps_them()
        Start()
        PutEmployee(301)
        PutEmployee(303)
        Put("Prod_WorkingProcedure", "FID,FText", 302, "车")
        ' The host removes only the t_Employee row of 301, so Rows(301) reaching 0 needs the
        ' handler to delete the three linked rows; 303 is deleted logically and must keep all 4.
        Delete("01", "t_Employee", 301, False)
        Delete("01", "t_Employee", 303, True)
        ' For class 03 the host's own statement removes the Prod_WorkingProcedure row.
        Delete("03", "Prod_WorkingProcedure", 302, False)
        Assert.Equal(0L, Rows(301))
        Assert.Equal(4L, Rows(303))
        Assert.Equal(0L, Cnn.GetSingleValue("Select Count(*) from Prod_WorkingProcedure Where FID=302"))
    End Sub

    <Fact>
    Sub A_failed_delete_is_rolled_back_and_cancelled_with_a_message()
        Start()
        PutEmployee(304)
        ' Renaming the table makes the handler's delete of the certificate row fail, after the
        ' host has already removed the employee row in the same transaction.
        Cnn.Execute("Rename Table Emp_Certificate To Emp_Certificate_Away")
        Try
            ' The failure must show exactly one window, titled 提示.
            Assert.Equal({"提示"}, Closing(Sub() Delete("01", "t_Employee", 304, False)))
        Finally
            ' Restored in Finally, so that later tests find the table even when the assertion
            ' fails.
            Cnn.Execute("Rename Table Emp_Certificate_Away To Emp_Certificate")
        End Try
        ' All 4 rows must be there again, the employee row that the host deleted included.
        Assert.Equal(4L, Rows(304))
    End Sub

    Private Function Imported(ByVal ItemClassID As String, ByVal Table As String, ByVal FID As Integer) As String
        EasyBase.EventHandler.RaiseOnImportBasicDataItemComplete(New Easy.Win.EasyBase.EventHandler.OnImportBasicDataItemCompleteEventArgs With {.ItemClassID = ItemClassID, .ItemID = FID})
        ' Concat_WS joins the spelling with birthday and sex for employees, or with an empty
        ' string for other tables, which leaves a trailing bar: 钢材 reads back as GC| .
        Return Cnn.GetSingleValue("Select Concat_WS('|',FName_Spell," & If(Table = "t_Employee", "FBirthDay,FSex", "''") & ") from " & Table & " Where FID=@p0", FID)
    End Function

    <Fact>
    Sub An_imported_record_gets_its_spelling_and_from_an_18_or_15_character_ID_its_birthday_and_sex_where_empty()
        Start()
        ' For 311 the 18-character ID holds the birthday 19900307 in characters 7 to 14 and an odd
        ' 17th digit, 3, giving 男. For 313 the 15-character ID holds 900307, read as 1990-03-07,
        ' and an even last digit, 4, giving 女.
        Put("t_Employee", "FID,FName,FSFZH", 311, "张三", "110101199003070035")
        Put("t_Employee", "FID,FName,FSFZH", 313, "李四", "110101900307004")
        ' Row 314 already has a spelling, a birthday and a sex, so the import must keep X,
        ' 2000-01-01 and 女, although its name and ID would give other values.
        Put("t_Employee", "FID,FName,FName_Spell,FSFZH,FBirthDay,FSex", 314, "李四", "X", "110101199003070035", "2000-01-01", "女")
        Put("Base_gz_Materiel", "FID,FName", 312, "钢材")
        Assert.Equal("ZS|1990-03-07|男", Imported("01", "t_Employee", 311))
        Assert.Equal("LS|1990-03-07|女", Imported("01", "t_Employee", 313))
        Assert.Equal("X|2000-01-01|女", Imported("01", "t_Employee", 314))
        Assert.Equal("GC|", Imported("Goods", "Base_gz_Materiel", 312))
    End Sub

    <Fact>
    Sub Editing_a_name_sets_its_spelling()
        Start()
        Put("t_Employee", "FID,FName", 321, "张三")
        ' The editor opens non-modal on the row of 321, with no grid given. Setting FName through
        ' ItemValue changes that row, and the column change raises BasicItemPropChanged with this
        ' editor.
        Dim Editor As Easy.Win.EasyBase.DataEditor = EasyBase.BasicItemEdit("01", 321, Nothing)
        Editor.ItemValue("FName") = "李四"
        ' The handler must write the new name's spelling back through the same editor, so
        ' FName_Spell reads LS at once.
        Assert.Equal("LS", Editor.ItemValue("FName_Spell"))
        ' Closed here, since the editor was not opened inside Closing.
        Editor.Close()
    End Sub

    <Fact>
    Sub A_double_click_in_an_alarm_report_opens_the_employee_and_in_another_report_does_not()
        Start()
        Put("t_Employee", "FID,FName", 332, "张三")
        ' GetSingleRow returns the first row, but its Table holds both rows. CurrentRow 1 picks
        ' the second, FID 332, the one employee put here.
        Dim Grid As New Easy.Win.EasyGrid.EasyGrid With {.Rows = Cnn.GetSingleRow("Select 331 as FID Union All Select 332").Table, .CurrentRow = 1}
        For Each ReportID As String In {"Alarm12", "Employees"}
            Dim e As New Easy.Win.EasyReport.EventHandler.GridDoubleClickEventArgs With {.ReportID = ReportID, .Grid = Grid}
            Dim Titles As List(Of String) = Closing(Sub() EasyReport.EventHandler.RaiseGridDoubleClick(e))
            Assert.Equal(ReportID = "Alarm12", e.UnDoDefault)
            ' The employee editor titles itself with its table and FID, so only the alarm report
            ' may open a window, titled t_Employee 332.
            Assert.Equal(If(e.UnDoDefault, {"t_Employee 332"}, {}), Titles)
        Next
    End Sub

    <Fact>
    Sub Attendance_commands_are_suppressed_with_the_message_when_a_key_is_registered()
        Start()
        For Each Key As String In {"", "KEY"}
            EasyUser.RegisterAttachKey = Key
            ' Each entry is a report ID and a command name, split on the space.
            For Each Command As String In {"chk_Emp_WorkScheme_Data cmdAddScheme", "chk_Emp_WorkCard_Data cmdReadData", "chk_Emp_Work_Detail cmdCalData",
                    "chk_Emp_Work_Total cmdCountData", "chk_Emp_Work_Total cmdAddData", "chk_Emp_Work_Total cmdPrint"}
                Dim e As New Easy.Win.EasyReport.EventHandler.CommandClickEventArgs With {.ReportID = Split(Command)(0), .CommandName = Split(Command)(1)}
                Dim Titles As List(Of String) = Closing(Sub() EasyReport.EventHandler.RaiseCommandClick(e))
                ' With or without a key, every command but cmdPrint must be suppressed; only with
                ' a non-empty RegisterAttachKey must a suppressed command also show one window.
                Assert.Equal(e.CommandName <> "cmdPrint", e.UnDoDefault)
                Assert.Equal(If(e.UnDoDefault And Key <> "", 1, 0), Titles.Count)
            Next
        Next
        ' Cleared so that later tests run with no key registered.
        EasyUser.RegisterAttachKey = ""
    End Sub
End Class
