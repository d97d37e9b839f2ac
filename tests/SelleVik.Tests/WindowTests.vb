Imports System.Windows.Forms

''' <summary>The start, the settings, the window and the log.</summary>
<Collection("Branch")>
Partial Public Class BranchTests
    ''' <summary>
    ''' This is the shared fixture of the 'Branch' collection, which xUnit passes to the constructor
    ''' for each test.
    ''' </summary>
    Private ReadOnly B As Branch

    Public Sub New(ByVal fixture As Branch)
        B = fixture
    End Sub

    <Fact>
    Public Sub Start_FromCommandLine_ConnectsLogsAndListens()
        ' A second instance runs in its own folder with the firewall off, using port 7892 from the
        ' connection string on its command line.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "sellevik-start")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "firewall"), "firewall=off" & vbLf)
        Dim exe As String = GetType(SelleVik.frmMain).Assembly.Location
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ ""Server=localhost;DATABASE=" & Branch.DbName & ";port=7892""") With {.WorkingDirectory = dir, .UseShellExecute = False})
            Try
                Dim r As Remote = Nothing
                ' The program needs time to start, so connecting is retried up to 60 times, 500 ms
                ' apart, for about 30 seconds.
                For i As Integer = 1 To 60
                    Try
                        r = New Remote(7892)
                        Exit For
                    Catch ex As Net.Sockets.SocketException
                        Threading.Thread.Sleep(500)
                    End Try
                Next
                Using r
                    Assert.Equal("Connect_OK<EOM>", r.Greeting)
                    Assert.Contains("|localhost|" & Branch.DbName & "|", r.Order("9", "x"))
                End Using
                ' The instance's 'Port: 7892' line turns up among the lines LogLines returns.
                Assert.Contains(B.LogLines(), Function(l) l.EndsWith("Port: 7892"))
            Finally
                ' Kill in Finally keeps the second instance from outliving the test.
                p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Start_WrongLogInOrPortInUseIsLoggedAndEnds()
        ' With user 1's password changed, startup ends on its own within 60 seconds and logs the
        ' login error; Finally puts the password back.
        B.Sql("UPDATE ECS_Users SET US_Password = 'changed' WHERE US_Id = 1")
        Try
            Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(SelleVik.frmMain).Assembly.Location & """ ""server=localhost;database=" & Branch.DbName & ";port=7893""") With {.WorkingDirectory = B.Work, .UseShellExecute = False})
                Assert.True(p.WaitForExit(60000))
            End Using
        Finally
            B.Sql("UPDATE ECS_Users SET US_Password = 'ps005' WHERE US_Id = 1")
        End Try
        Assert.Contains(B.LogLines(), Function(l) l.Contains("Login Error: Wrong user name or password: Msys001005"))
        ' Branch.Port is already taken by the running program, so this instance logs a Listen
        ' Error and ends; it is killed if it hasn't ended within 60 seconds.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(SelleVik.frmMain).Assembly.Location & """ ""server=localhost;database=" & Branch.DbName & ";port=" & Branch.Port & """") With {.WorkingDirectory = B.Work, .UseShellExecute = False})
            Dim ended As Boolean = p.WaitForExit(60000)
            If Not ended Then p.Kill()
            Assert.True(ended)
        End Using
        Assert.Contains(B.LogLines(), Function(l) l.Contains("Listen Error: "))
    End Sub

    <Fact>
    Public Sub Start_TitleHeaderLogInAndListBox()
        Dim title As String = "SelleVik 1.0.0.0"
        Assert.Equal(title, B.OnUI(Function() B.Form.Text))
        Assert.Equal(title, B.OnUI(Function() B.Form.NotifyIcon1.Text))
        ' User 1 is the one logged in, the same user whose password the start test changes.
        Assert.Equal(1L, B.OnUI(Function() SelleVik.modGlobal.Mezan.System.Current_User_Id))
        Dim items() As String = B.OnUI(Function() B.Form.ListBox1.Items.Cast(Of String).ToArray)
        ' The list box shows the port, the database and branch number 5.
        Assert.Contains(items, Function(l) l.EndsWith("Port: " & Branch.Port))
        Assert.Contains(items, Function(l) l.EndsWith("Database: " & Branch.DbName))
        Assert.Contains(items, Function(l) l.EndsWith("Branch Num: 5"))
        Assert.Contains(B.LogLines(), Function(l) l.Contains("## Start at: "))
        ' Assert.Same checks that the form and the tray icon use the very same Icon object.
        Assert.Same(B.OnUI(Function() B.Form.Icon), B.OnUI(Function() B.Form.NotifyIcon1.Icon))
    End Sub

    <Fact>
    Public Sub Settings_RegistryThenCommandLine()
        ' The registry values are written under the current user, in the key tree that Finally
        ' removes.
        Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\ECS\Mezan")
            key.SetValue("_Server", "regserver")
            key.SetValue("_DBase", "regdb")
        End Using
        Dim serv As String = "", db As String = "", port As Integer
        Try
            SelleVik.modGlobal.Cmd_Server = ""
            SelleVik.modGlobal.Cmd_Port = 0
            ' With no command-line server or port, the server comes from the registry and the port
            ' falls back to 789, while the command-line database still wins over the registry one.
            SelleVik.modGlobal.ReadServer_and_Database(serv, db, port)
            Assert.Equal({"regserver", Branch.DbName, "789"}, {serv, db, port.ToString})
            SelleVik.modGlobal.Cmd_Database = ""
            ' Only once Cmd_Database is empty does the registry's database take over.
            SelleVik.modGlobal.ReadServer_and_Database(serv, db, port)
            Assert.Equal("regdb", db)
        Finally
            ' The command-line settings are restored so that later tests connect as before.
            SelleVik.modGlobal.Cmd_Server = "localhost"
            SelleVik.modGlobal.Cmd_Database = Branch.DbName
            SelleVik.modGlobal.Cmd_Port = Branch.Port
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\ECS")
        End Try
    End Sub

    <Fact>
    Public Sub Window_CloseHidesShowShowsTestButtonRuns()
        B.OnUI(Function()
                   ' Closing the form only hides it: afterwards it is neither visible nor
                   ' disposed.
                   B.Form.Close()
                   Return 0
               End Function)
        Assert.False(B.OnUI(Function() B.Form.Visible Or B.Form.IsDisposed))
        B.OnUI(Function()
                   ' The Show menu item makes the window visible again, and Button2 is clicked in
                   ' the same UI call.
                   B.Form.ShowToolStripMenuItem.PerformClick()
                   B.Form.Button2.PerformClick()
                   Return 0
               End Function)
        Assert.True(B.OnUI(Function() B.Form.Visible))
    End Sub

    <Fact>
    Public Sub Timer_KillAllPicsRemovesSignaturePictures()
        Dim temp As String = Environ("Temp")
        For Each f In {"RMTs_1.jpg", "RMTs_2.bmp", "other.jpg"}
            File.WriteAllText(Path.Combine(temp, f), "x")
        Next
        B.OnUI(Function()
                   ' KillAllPics removes the RMTs_ files in Temp, here one .jpg and one .bmp, and
                   ' leaves files with other names.
                   SelleVik.modGlobal.KillAllPics()
                   Return 0
               End Function)
        Assert.False(File.Exists(Path.Combine(temp, "RMTs_1.jpg")) Or File.Exists(Path.Combine(temp, "RMTs_2.bmp")))
        Assert.True(File.Exists(Path.Combine(temp, "other.jpg")))
    End Sub

    <Fact>
    Public Sub Log_KeepsTheLastTenFiles()
        ' Twelve old log files plus today's make at least 13, and after Kill_lod_Log ten remain,
        ' today's among them.
        For i As Integer = 1 To 12
            File.WriteAllText(SelleVik.modGlobal.Log_Path & "Zgl_0-old-" & i.ToString("00") & ".log", "")
        Next
        B.OnUI(Function()
                   SelleVik.modGlobal.Kill_lod_Log()
                   Return 0
               End Function)
        Dim logs() As String = Directory.GetFiles(SelleVik.modGlobal.Log_Path, "Zgl_*.log").Select(Function(f) Path.GetFileName(f)).ToArray
        ' The old files left over are removed before the assertions so that a failing check
        ' doesn't leave them behind for other tests.
        Array.ForEach(Directory.GetFiles(SelleVik.modGlobal.Log_Path, "Zgl_0-old-*.log"), AddressOf File.Delete)
        Assert.Equal(10, logs.Length)
        Assert.Contains("Zgl_localhost-" & Branch.DbName & "-" & Format(Now, "yyyy-MM-dd") & ".log", logs)
    End Sub

    <Fact>
    Public Sub Zz_ExitEndsTheProgram()
        ' The Exit menu click is posted to the UI thread with BeginInvoke; the test then waits up
        ' to 20 seconds for that thread to end and the form to be disposed.
        B.Form.BeginInvoke(Sub() B.Form.mExit.PerformClick())
        Assert.True(B.UI.Join(20000))
        Assert.True(B.Form.IsDisposed)
    End Sub
End Class
