' The help topics and the version dialog of the Help menu.
Public Class MenuTests

    <Fact>
    Public Sub VersionDialogShowsTitleAndVersionAndOkClosesIt()
        UI.Run(Sub()
                   Dim f = UI.Open("ASYNC")
                   ' Dialogs closes the about box, by its accept button if it has one, and returns
                   ' its caption and each control's text joined by line feeds; Single fails unless
                   ' exactly one form opened.
                   Dim texts = UI.Dialogs(Sub() f.HelpVersionToolStripMenuItem.PerformClick())
                   Assert.Contains("バージョン情報", texts.Single())
                   Assert.Contains("RESTRun", texts.Single())
                   Assert.Contains("1.0.0.0", texts.Single())
                   ' No frmAbout remains, so the dialog was already closed before Run's cleanup.
                   Assert.Empty(Application.OpenForms.OfType(Of RESTRun.frmAbout)())
               End Sub)
    End Sub

    <Fact>
    Public Sub HelpTopicsHandsTheChmBesideTheProgramToTheViewer()
        Dim recorder = IO.Path.GetTempFileName()
        Dim record = recorder & ".args"
        ' The script used as help viewer writes the arguments it receives to the .args file.
        IO.File.WriteAllText(recorder, "#!/bin/sh" & vbLf & "echo ""$@"" > " & record & vbLf)
        Process.Start("chmod", "+x " & recorder).WaitForExit()
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", recorder)
        UI.Run(Sub()
                   Dim f = UI.Open("ASYNC")
                   f.HelpTopicsToolStripMenuItem.PerformClick()
               End Sub)
        Dim sw = Stopwatch.StartNew()
        ' The viewer is a separate process, so its file may appear after Run returns.
        Do Until IO.File.Exists(record) OrElse sw.ElapsedMilliseconds > 10000
            Threading.Thread.Sleep(50)
        Loop
        Dim chm = IO.File.ReadAllText(record).Trim()
        Assert.Equal(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(RESTRun.frmMain).Assembly.Location), "RESTRun.chm"), chm)
        Assert.True(IO.File.Exists(chm))
        IO.File.Delete(recorder)
        IO.File.Delete(record)
    End Sub

End Class
