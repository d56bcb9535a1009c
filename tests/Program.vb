<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the program as a user would, and closes each window that it opens.</summary>
Module Program
    Private Started As Boolean
    Private ReadOnly Server As New Easy.Win.EasyDBConnection("Server=" & If(Environ("EASY_DB_SERVER"), "localhost") &
        ";User ID=" & If(Environ("EASY_DB_USER"), "root") & ";Password=" & Environ("EASY_DB_PASSWORD"))

    ''' <summary>Runs Action, closes every window that opens meanwhile, and returns their titles.</summary>
    Function Closing(ByVal Action As Action) As List(Of String)
        Dim Titles As New List(Of String)
        Using Closer As New Timer With {.Interval = 200, .Enabled = True}
            AddHandler Closer.Tick, Sub() CloseAll(Titles)
            Action()
        End Using
        CloseAll(Titles)
        Return Titles
    End Function

    Private Sub CloseAll(ByVal Titles As List(Of String))
        For Each Window As Form In Application.OpenForms.Cast(Of Form).ToArray()
            Titles.Add(Window.Text)
            Window.Close()
        Next
    End Sub

    ''' <summary>Starts part.exe as LoginUser; once its connection idles, past the sign-in, it must run still, and is ended.</summary>
    Sub RunProgram(ByVal LoginUser As String)
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "part.exe") & """") With {.UseShellExecute = False}
        Info.EnvironmentVariables("EASY_LOGIN_USER") = LoginUser
        Dim LastConnection As Long = Server.GetSingleValue("Select Max(ID) from information_schema.PROCESSLIST")
        Using Program As Process = Process.Start(Info)
            Dim Deadline As Date = Now.AddSeconds(60)
            Try
                Do Until Server.GetSingleValue("Select Count(*) from information_schema.PROCESSLIST Where ID>@p0 And DB='EasyRsGz' And Command='Sleep' And Time>=2", LastConnection) > 0
                    Assert.True(Now < Deadline)
                    Threading.Thread.Sleep(200)
                Loop
                Assert.False(Program.HasExited)
            Finally
                If Not Program.HasExited Then Program.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>Starts part.exe once, which installs the database if missing, then runs Sub Main here.</summary>
    Sub Start()
        If Started Then Return
        RunProgram("admin")
        Closing(AddressOf ModMain.Main)
        Started = True
    End Sub

    ''' <summary>Puts a row into Table in place of any with its FID, the first of Values.</summary>
    Sub Put(ByVal Table As String, ByVal Columns As String, ByVal ParamArray Values() As Object)
        Cnn.Execute("Delete from " & Table & " Where FID=@p0", Values(0))
        Cnn.Execute("Insert Into " & Table & "(" & Columns & ") Values(" & String.Join(",", Values.Select(Function(v, i) "@p" & i)) & ")", Values)
    End Sub
End Module
