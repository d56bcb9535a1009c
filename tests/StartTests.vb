''' <summary>
''' Checks the program's start: the sign-in and wiring in Main, the path taken when sign-in fails,
''' and the install of a missing database. It also checks the answer to a connection error and the
''' daily automatic sign-in. Most tests make Start run the program first, then either run Main again
''' under Closing or start part.exe itself through RunProgram. They read the results from the
''' modules' fields or from the database.
''' </summary>
Public Class StartTests
    <Fact>
    Sub Main_signs_in_wires_the_modules_and_shows_the_main_window()
        Start()
        ' Main must open just one window, titled with the program name, and leave the modules
        ' sharing EasyUser's connection and login user.
        Assert.Equal({EasyUser.ProgramName}, Closing(AddressOf ModMain.Main))
        Assert.Same(EasyUser.Connection, EasyReport.Connection)
        Assert.Equal(EasyUser.LoginUserID, EasyOA.UserID)
        Assert.NotNull(EasyBill.StatusBarHelpPanel)
    End Sub

    <Fact>
    Sub Main_ends_without_the_main_window_when_login_fails()
        Start()
        ' The sign-in reads EASY_LOGIN_USER on each call, so a name with no t_User row makes it
        ' fail; setting the variable to Nothing in Finally removes it, and the sign-in falls back
        ' to admin.
        Environment.SetEnvironmentVariable("EASY_LOGIN_USER", "nobody")
        Try
            ' Only a window titled with LoginFormText may open, so the main window must not.
            Assert.Equal({EasyUser.LoginFormText}, Closing(AddressOf ModMain.Main))
        Finally
            Environment.SetEnvironmentVariable("EASY_LOGIN_USER", Nothing)
        End Try
    End Sub

    <Fact>
    Sub A_missing_database_is_installed_from_the_bundled_script()
        Start()
        ' Without the database, the started part.exe must install it from its bundled script;
        ' RunProgram returns once a connection to EasyRsGz has idled for at least two seconds.
        Cnn.Execute("Drop Database EasyRsGz")
        RunProgram("admin")
        Cnn.Execute("Use EasyRsGz")
        ' The bundled data must hold the user admin with FID 1.
        Assert.Equal("admin", Cnn.GetSingleValue("Select FName from t_User Where FID=1"))
    End Sub

    <Fact>
    Sub Nothing_is_installed_where_no_database_server_answers()
        ' No database server is expected to answer at this address, so no handler may mark the
        ' error handled.
        Dim e As New Easy.Win.EasyUser.EventHandler.ConnectDBErrorEventArgs With {.DBServerName = "127.0.0.9"}
        EasyUser.EventHandler.RaiseConnectDBError(e)
        Assert.False(e.Handled)
    End Sub

    <Fact>
    Sub Auto_sign_in_adds_one_row_a_day()
        Start()
        ' Employee 201 has card C201 and parent 7, and the user signer is linked to it; its card
        ' rows are deleted so that the count starts at 0.
        Put("t_Employee", "FID,FName,FWorkCardID,FParentID", 201, "王五", "C201", 7)
        Put("t_User", "FID,FName,FEmployeeID", 201, "signer", 201)
        Cnn.Execute("Delete from chk_Emp_WorkCard_Data Where FEmpID=@p0", 201)
        Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "part")
        Directory.CreateDirectory(Folder)
        ' The AutoSignIn file turns automatic sign-in on for employee 201, and deleting SignIn-201
        ' makes the first run the first sign-in of the day.
        File.WriteAllText(Path.Combine(Folder, "AutoSignIn-201"), "1")
        File.Delete(Path.Combine(Folder, "SignIn-201"))
        ' The sign-in row and the SignIn file are checked against the server's date, not this
        ' machine's.
        Dim ServerDate As String = Format(EasyUser.GetServerDate, "yyyy-MM-dd")
        For Each Run As Integer In {1, 2}
            RunProgram("signer")
            ' After each of the two runs there must be exactly one card row for that date, with
            ' the parent ID 7 as its department, so the second run adds none; the SignIn file then
            ' holds the same date.
            Assert.Equal(1L, Cnn.GetSingleValue("Select Count(*) from chk_Emp_WorkCard_Data Where FEmpID=@p0 And FCardID=@p1 And FDeptID=@p2 And FDate=@p3", 201, "C201", 7, ServerDate))
            Assert.Equal(ServerDate, File.ReadAllText(Path.Combine(Folder, "SignIn-201")))
        Next
    End Sub
End Class
