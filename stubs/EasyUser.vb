' Stand-in for the outside library's EasyUser module, which no registry serves: sign-in from settings
' (environment variables) with the trial in force; its help and script engine are plain stand-ins.
Namespace EasyUser
    Public Class EasyUser
        Inherits EasyModule(Of EventHandler)
        Public ProgramName, LoginFormText, ProgramVersion, DBName, SoftKey, UKey, PowerClass2Text, RegisterAttachKey As String
        Public ClientNameShow, RegisterAttachKeyShow, RegisterDateShow, StandAloneBySN, ScriptEnable As Boolean
        Public TryDays, TryAdvancePromptDays As Integer
        Public LoginUserID As Integer
        Private LoginEmployeeID As Integer

        Private Shared Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
            Return If(Environment.GetEnvironmentVariable(Name), DefaultValue)
        End Function

        Private Shared Function ConnectionString(ByVal Server As String, ByVal Database As String) As String
            Return "Server=" & Server & ";Database=" & Database & ";User ID=" & Setting("EASY_DB_USER", "root") & ";Password=" & Setting("EASY_DB_PASSWORD", "") & ";Pooling=false"
        End Function

        ''' <summary>Signs EASY_LOGIN_USER in on DBName, within the trial days from the first sign-in here.</summary>
        Public Function Login(ByVal ShowLoginForm As Boolean) As Boolean
            Dim FirstDay As String = ReadLocalValue("TryStart", "")
            If FirstDay = "" Then
                FirstDay = Format(Today, "yyyy-MM-dd")
                SaveLocalValue("TryStart", FirstDay)
            End If
            Dim DaysLeft As Integer = TryDays - DateDiff(DateInterval.Day, CDate(FirstDay), Today)
            If DaysLeft <= 0 Then
                MsgBox("试用期已满，请注册后使用！", MsgBoxStyle.Exclamation, LoginFormText)
                Return False
            ElseIf DaysLeft <= TryAdvancePromptDays Then
                MsgBox("试用期还剩 " & DaysLeft & " 天。", MsgBoxStyle.Information, LoginFormText)
            End If
            Dim Server As String = Setting("EASY_DB_SERVER", "localhost")
            Try
                Connection = New EasyDBConnection(ConnectionString(Server, DBName))
            Catch ex As MySqlException
                Dim e As New EventHandler.ConnectDBErrorEventArgs With {.DBServerName = Server}
                EventHandler.RaiseConnectDBError(e)
                If Not e.Handled Then
                    MsgBox("连接数据库出错，信息：" & ex.Message, MsgBoxStyle.Exclamation, LoginFormText)
                    Return False
                End If
                Connection = New EasyDBConnection(ConnectionString(Server, DBName))
            End Try
            Dim User As DataRow = Connection.GetSingleRow("Select FID,FEmployeeID from t_User Where FName=@p0", Setting("EASY_LOGIN_USER", "admin"))
            If User Is Nothing Then
                MsgBox("用户不存在！", MsgBoxStyle.Exclamation, LoginFormText)
                Return False
            End If
            LoginUserID = User("FID")
            LoginEmployeeID = User("FEmployeeID")
            Return True
        End Function

        ''' <summary>The employee FID that the login user is linked to; 0 for none.</summary>
        Public Function GetLoginEmployeeID() As Integer
            Return LoginEmployeeID
        End Function

        Public Function GetServerDate() As Date
            Return Connection.GetSingleValue("Select now()")
        End Function

        ''' <summary>A value kept on this machine for this program, one file a name.</summary>
        Private Shared Function LocalFile(ByVal Name As String) As String
            Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Application.ProductName)
            Directory.CreateDirectory(Folder)
            Return Path.Combine(Folder, Name)
        End Function

        Public Function ReadLocalValue(ByVal Name As String, ByVal DefaultValue As String) As String
            Return If(File.Exists(LocalFile(Name)), File.ReadAllText(LocalFile(Name)), DefaultValue)
        End Function

        Public Sub SaveLocalValue(ByVal Name As String, ByVal Value As String)
            File.WriteAllText(LocalFile(Name), Value)
        End Sub

        ''' <summary>True when a database server answers at ServerName.</summary>
        Public Function IsDBServer(ByVal ServerName As String) As Boolean
            Try
                Using Server As New MySqlConnection(ConnectionString(ServerName, ""))
                    Server.Open()
                End Using
                Return True
            Catch ex As MySqlException
                Return False
            End Try
        End Function

        ''' <summary>Creates the database DBName and runs the script DataPath.sql in it; True when it worked.</summary>
        Public Function InstallDB(ByVal DBName As String, ByVal DataPath As String, ByVal Folder As String) As Boolean
            Try
                Using Server As New MySqlConnection(ConnectionString(Setting("EASY_DB_SERVER", "localhost"), ""))
                    Server.Open()
                    Call New MySqlCommand("Create Database `" & DBName & "` Character Set utf8mb4; Use `" & DBName & "`; " &
                        File.ReadAllText(DataPath & ".sql"), Server).ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>The library's help is not rebuilt: a plain window titled Name.</summary>
        Public Sub Help(ByVal Owner As Form, ByVal Name As String)
            Dim Window As New Form With {.Text = Name}
            Window.Show(Owner)
        End Sub

        Public Sub RunApplicationStartScript()
            RunScript()
        End Sub

        Public Sub RunApplicationExitScript()
            RunScript()
        End Sub

        Private Sub RunScript()
            If ScriptEnable Then EventHandler.RaiseOnBeforeVBAEngineCompile(New EventHandler.OnBeforeVBAEngineCompileEventArgs With {.Engine = New ScriptEngine})
        End Sub
    End Class

    ''' <summary>The script engine is not rebuilt: it keeps the program's name and global objects, and runs no script.</summary>
    Public Class ScriptEngine
        Public AppName As String
        Public ReadOnly GlobalObjects As New Dictionary(Of String, Object)

        Public Sub AddGlobalObject(ByVal Name As String, ByVal Value As Object, ByVal TypeName As String)
            GlobalObjects(Name) = Value
        End Sub
    End Class

    Public Class EventHandler
        Inherits HelpEventHandler

        Public Class OnBeforeVBAEngineCompileEventArgs
            Inherits EventArgs
            Public Engine As ScriptEngine
        End Class

        Public Class ConnectDBErrorEventArgs
            Inherits EventArgs
            Public DBServerName As String
            Public Handled As Boolean
        End Class

        Public Event OnBeforeVBAEngineCompile(ByVal sender As Object, ByVal e As OnBeforeVBAEngineCompileEventArgs)
        Public Event ConnectDBError(ByVal sender As Object, ByVal e As ConnectDBErrorEventArgs)

        Public Sub RaiseOnBeforeVBAEngineCompile(ByVal e As OnBeforeVBAEngineCompileEventArgs)
            RaiseEvent OnBeforeVBAEngineCompile(Me, e)
        End Sub

        Public Sub RaiseConnectDBError(ByVal e As ConnectDBErrorEventArgs)
            RaiseEvent ConnectDBError(Me, e)
        End Sub
    End Class
End Namespace
