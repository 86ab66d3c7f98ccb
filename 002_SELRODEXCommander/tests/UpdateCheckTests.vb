Public Class UpdateCheckTests

    <Fact>
    Public Sub UpdateCheckAsksTheServerAndReportsThatTheDownloadCannotComplete()
        Dim url As String = "http://127.0.0.1:8766/"
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim requested As String = Nothing
        Dim serve = Task.Run(Sub()
                                 Dim ctx = listener.GetContext()
                                 requested = ctx.Request.Url.AbsolutePath
                                 Dim body = Text.Encoding.ASCII.GetBytes("1.1" & vbCrLf & "ReleaseNotes.txt")
                                 ctx.Response.OutputStream.Write(body, 0, body.Length)
                                 ctx.Response.Close()
                             End Sub)
        ' frmMain reads ServiceConfig.txt beside the running executable.
        Dim config As String = IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "ServiceConfig.txt")
        IO.File.WriteAllText(config, url & vbCrLf & "1.0")
        Try
            Using frm As New frmMain()
                frm.Show()
                Assert.True(serve.Wait(5000))
                Assert.Equal("/VersionCheck.txt", requested)
                Assert.Equal("Server cannot be contacted at this time", frm.Controls.Find("lblResponse", True)(0).Text)
            End Using
        Finally
            listener.Stop()
            IO.File.Delete(config)
        End Try
    End Sub

End Class
