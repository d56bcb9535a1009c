''' <summary>
''' Checks that the program answers the help, about and start-script events of the library modules
''' once Start has run it. Each help or about check builds event data and raises the event through a
''' module's shared EventHandler inside Closing. It then compares the titles of the windows that
''' opened meanwhile, and checks whether the default action was suppressed. The script test instead
''' listens on the engine event itself to read what the program registered.
''' </summary>
Public Class ModuleTests
    ' EasyRSGZ's help event data is that of every module's help and about commands, and more.
    <Fact>
    Sub Help_from_every_module_shows_the_program_help()
        Start()
        For Each Raise As Action(Of EasyRSGZ.EventHandler.OnHelpClickEventArgs) In {Sub(e) EasyReport.EventHandler.RaiseOnHelpClick(e),
                Sub(e) EasyBase.EventHandler.RaiseOnHelpClick(e), Sub(e) EasyBill.EventHandler.RaiseOnHelpClick(e),
                Sub(e) EasyUser.EventHandler.RaiseOnHelpClick(e), Sub(e) ModMain.EasyRSGZ.EventHandler.RaiseOnHelpClick(e)}
            Dim Args As New EasyRSGZ.EventHandler.OnHelpClickEventArgs
            ' Closing closes every window opened during the raise and returns their titles, so
            ' exactly one window titled with the program name must appear for each module; the
            ' last raise goes through the program's own EasyRSGZ module.
            Assert.Equal({EasyUser.ProgramName}, Closing(Sub() Raise(Args)))
            Assert.True(Args.UnDoDefault)
        Next
    End Sub

    <Fact>
    Sub About_from_every_module_opens_the_about_box()
        Start()
        ' EasyRSGZ's event data works here too, because it derives from the CommandClickEventArgs
        ' that each RaiseOnAboutClick takes.
        For Each Raise As Action(Of EasyRSGZ.EventHandler.OnHelpClickEventArgs) In {Sub(e) EasyReport.EventHandler.RaiseOnAboutClick(e),
                Sub(e) EasyBase.EventHandler.RaiseOnAboutClick(e), Sub(e) EasyBill.EventHandler.RaiseOnAboutClick(e), Sub(e) EasyUser.EventHandler.RaiseOnAboutClick(e)}
            Dim Args As New EasyRSGZ.EventHandler.OnHelpClickEventArgs
            ' The about box sets its title to 关于, so this expects that box alone.
            Assert.Equal({"关于"}, Closing(Sub() Raise(Args)))
            Assert.True(Args.UnDoDefault)
        Next
    End Sub

    <Fact>
    Sub The_start_script_gets_the_program_name_and_its_objects()
        Start()
        Dim Engine As Easy.Win.EasyUser.ScriptEngine = Nothing
        ' Engine stays Nothing if the event is not raised, and reading AppName then fails.
        Dim Keep As New Easy.Win.EasyUser.EventHandler.OnBeforeVBAEngineCompileEventHandler(Sub(sender, e) Engine = e.Engine)
        AddHandler EasyUser.EventHandler.OnBeforeVBAEngineCompile, Keep
        EasyUser.RunApplicationStartScript()
        ' Every EasyUser instance shares one EventHandler, so the handler is removed to keep later
        ' start scripts from writing Engine again.
        RemoveHandler EasyUser.EventHandler.OnBeforeVBAEngineCompile, Keep
        Assert.Equal("part", Engine.AppName)
        ' Keys and values are compared in order, so the program must add its global objects in
        ' this order, each name paired with the object in the same place below.
        Assert.Equal({"Cnn", "EasyBase", "EasyUser", "EasyFc", "EasyBill", "EasyReport", "EasyWhere", "EasyPrint", "EasyRSGZ"}, Engine.GlobalObjects.Keys)
        Assert.Equal({EasyUser.Connection, EasyBase, EasyUser, EasyFc, EasyBill, EasyReport, EasyWhere, EasyPrint, ModMain.EasyRSGZ}, Engine.GlobalObjects.Values)
    End Sub
End Class
