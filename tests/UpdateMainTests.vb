'ホストプログラムと同じように UpdateMain を呼んで確かめる
Public Class UpdateMainTests
    ''' <summary>
    ''' Writes the text to a fresh temporary file and returns its path, so settings or update
    ''' information can be read from a local file instead of a server.
    ''' </summary>
    Private Function Temp(ByVal text As String) As String
        Dim name As String = Path.GetTempFileName()
        File.WriteAllText(name, text)
        Return name
    End Function

    ''' <summary>
    ''' Loads the settings from an array instead of a file; the fourth element is where update
    ''' information is read from, either a temp file path or an HTTP URL.
    ''' </summary>
    Private Function Updater(ByVal address As String) As UpdateMain
        Dim up As New UpdateMain
        up.LoadData(New String() {"ID", "App", "1.0", address})
        Return up
    End Function

    <Fact>
    Public Sub LoadDataReadsTheSettingsFile()
        Dim up As New UpdateMain
        ' An eleven-field line loads even with a non-Boolean field in it, and a three-field file
        ' loaded afterwards must turn Loaded back to false.
        up.LoadData(Temp("ID,App,1.0,http://127.0.0.1/info.txt,True,exec,arg,False,True,notbool,False" & vbCrLf))
        Assert.True(up.Loaded)
        Assert.Equal("App", up.Softname)
        Assert.Equal("1.0", up.Ver)
        up.LoadData(Temp("ID,App,1.0"))
        Assert.False(up.Loaded)
    End Sub

    <Fact>
    Public Sub CheckUpdateAnswersByTheUpdateInformation()
        ' An empty result means a newer version: 2.0 against the configured 1.0, with the
        ' remaining fields copied into Newver, Gaiyo, Uac, Uacexec, Upmsg and Upiwe.
        Dim up As UpdateMain = Updater(Temp("2.0,http://127.0.0.1/app.zip,setup.exe,/s,False,概要,zip,メッセージ,iwe,hash,False" & vbCrLf))
        Assert.Equal("", up.CheckUpdate())
        Assert.Equal("2.0", up.Newver)
        Assert.Equal("概要", up.Gaiyo)
        Assert.False(up.Uac)
        Assert.False(up.Uacexec)
        Assert.Equal("メッセージ", up.Upmsg)
        Assert.Equal("iwe", up.Upiwe)

        ' A version equal to the configured 1.0 yields NOUPDATE.
        Assert.Equal("NOUPDATE", Updater(Temp("1.0,a,b,c,True,d,zip")).CheckUpdate())

        ' The twelfth field holds a second temp path, so the first call answers "Found" and moves
        ' there, and the second call reads 3.0 from that file.
        up = Updater(Temp("1.0,a,b,c,True,d,zip,,,,," & Temp("3.0,a,b,c,True,d,zip")))
        Assert.Equal("Found", up.CheckUpdate())
        Assert.Equal("", up.CheckUpdate())
        Assert.Equal("3.0", up.Newver)
    End Sub

    <Fact>
    Public Sub CheckUpdateAnswersErrors()
        ' Only six fields, or a fifth field that is not a Boolean, yields DATAERR.
        Assert.Equal("DATAERR", Updater(Temp("2.0,a,b,c,True,d")).CheckUpdate())
        Assert.Equal("DATAERR", Updater(Temp("2.0,a,b,c,notbool,d,zip")).CheckUpdate())
        ' Loopback port 1 is expected to refuse the connection, which yields INETERR.
        Assert.Equal("INETERR", Updater("http://127.0.0.1:1/info.txt").CheckUpdate())
    End Sub

    <Fact>
    Public Sub CheckUpdateHoldsTheStrictCertificateCheckForTheDownload()
        Dim lenient As RemoteCertificateValidationCallback = Function(s, c, ch, e) True
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim during As RemoteCertificateValidationCallback = Nothing
        '接続を受けたときのコールバックを記録して応答せずに閉じる
        Dim server = Threading.Tasks.Task.Run(Sub()
                                                  Using client = listener.AcceptTcpClient()
                                                      during = ServicePointManager.ServerCertificateValidationCallback
                                                  End Using
                                              End Sub)
        Dim up As UpdateMain = Updater("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port & "/info.txt")
        ServicePointManager.ServerCertificateValidationCallback = lenient
        Try
            up.CheckUpdate()
            server.Wait()
            Assert.Equal("OnRemoteCertificateValidationCallback", during.Method.Name)
            Assert.Same(lenient, ServicePointManager.ServerCertificateValidationCallback)
        Finally
            ' The callback is global to the process, so it is cleared to keep it from leaking into
            ' other tests.
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            listener.Stop()
        End Try
        ' No policy errors are accepted, and a name mismatch is rejected.
        Assert.True(UpdateMain.OnRemoteCertificateValidationCallback(Nothing, Nothing, Nothing, SslPolicyErrors.None))
        Assert.False(UpdateMain.OnRemoteCertificateValidationCallback(Nothing, Nothing, Nothing, SslPolicyErrors.RemoteCertificateNameMismatch))
    End Sub
End Class
