''' <summary>
''' Runs a TCP server in a tray form. On load it reads command-line options and trusted addresses,
''' opens the connection and starts listening; trusted clients are accepted into nWinsock, each with
''' a random session id. DataArrival buffers text per connection in Data, cuts it into
''' EOM-terminated messages and hands each to ReciveData, which replies through SendData. Each
''' connection's Tag holds SEP-separated columns that UpdateData and GetLineData reach by SId.
''' Closing the window only hides it.
''' </summary>
Public Class frmMain
    'called on the client end to delimit the end of message being sent
    Const EOM As String = "<EOM>"
    'called on the client end to delimit individual items within the Message
    Const SEP As String = "|"
    'private collection object to hold Winsock controls

    Dim nWinsock As New System.Collections.ArrayList
    'private reference to the listening Winsock object
    Dim lisSock As New Winsock
    Dim FlagShowOnce As Boolean = False

    Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        FlagShowOnce = True
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any runtime error during loading is skipped and execution goes on with the next
        ' statement, so Err is cleared right before Listen to check that call alone.
        On Error Resume Next
        Dim i, j
        Dim SCM As String
        Dim Cmd() As String
        Randomize()

        If Command() <> "" Then
            ' Spaces are stripped and semicolons appended before splitting, so "Server=A; Port=5"
            ' yields "Server=A", "Port=5" and trailing empty items.
            Cmd = Trim(Command.Replace(" ", "") & ";;;;;").Split(";"c)
            i = Cmd.Length
            For j = 0 To i
                Cmd(j) = Cmd(j) & "        "
                ' Prefixes match in any case, e.g. "server=db1" sets Cmd_Server to "db1"; PORT and
                ' LOGTYPE go through Val, so non-numeric text gives 0.
                If Cmd(j).Substring(0, 7).ToUpper = "SERVER=" Then Cmd_Server = Cmd(j).Substring(7).Trim
                If Cmd(j).Substring(0, 9).ToUpper = "DATABASE=" Then Cmd_Database = Cmd(j).Substring(9).Trim
                If Cmd(j).Substring(0, 5).ToUpper = "PORT=" Then Cmd_Port = Val(Cmd(j).Trim.Substring(5))
                If Cmd(j).Substring(0, 8).ToUpper = "LOGTYPE=" Then Cmd_LogType = Val(Cmd(j).Trim.Substring(8))
            Next
        End If

        ' When IsExe is False the trust file is looked for two folders above the working
        ' directory.
        If IsExe() Then TrustFile = "firewall" Else TrustFile = "..\..\firewall"
        ReadTrustIp()
        SCM = My.Application.Info.Title & " " & Application.ProductVersion
        NotifyIcon1.Text = SCM
        ChangeIcon(0)
        Me.Text = SCM


        Call OpenConnection()
        'set the local port to listen to
        lisSock.LocalPort = RMT_Port
        'tell the Winsock to start listening
        Err.Clear()
        ' If Listen fails, the error goes to the log file and the Windows event log and the
        ' process ends, so the ConnectionRequest handler is attached only to a listening socket.
        lisSock.Listen()
        If Err.Number <> 0 Then
            Dim Mess = "Listen Error: " & Err.Description
            Add_To_Log(Mess, "", False, False)
            WriteIn_to_Event_Log("End Server" & vbCrLf & Mess, EventLogEntryType.Error, 0)
            Application.Exit()
            End
        End If


        'Loading Events of Sock
        AddHandler lisSock.ConnectionRequest, AddressOf ConnectionRequest

        Call KillAllPics()
    End Sub
    Private Sub ConnectionRequest(ByVal sender As Winsock, ByVal requestID As System.Net.Sockets.Socket)
        Dim RemoteIP As String = requestID.RemoteEndPoint.ToString.Split(":"c)(0)
        Dim LocalIp As String = requestID.LocalEndPoint.ToString.Split(":"c)(0)
        If IsTrustIp(RemoteIP, LocalIp) Then
            Dim wc As New Winsock
            Dim s As String = NewSessionId()

            With wc
                .SId = s
                .Data = ""
                .Accept(requestID)
            End With

            ' After Connect_OK the connection joins nWinsock, which SessionIdInUse, Send_By_SId
            ' and the Tag helpers search; its StateChanged handler removes it again once closed.
            SendData(wc, "Connect_OK")
            nWinsock.Add(wc)

            'Add My Events
            AddHandler wc.StateChanged, AddressOf CloseSock
            AddHandler wc.DataArrival, AddressOf DataArrival
        Else
            ' Untrusted requests get no reply; the socket is closed and the address logged.
            requestID.Close()
            Call Add_To_Log("Reject " & RemoteIP)
        End If
    End Sub

    Private Function NewSessionId() As String
        Dim buf(3) As Byte
        Dim s As String
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            Do
                rng.GetBytes(buf)
                ' The id has eight digits: two from 10 to 97, then six zero-padded ones, e.g.
                ' random values 5 and 42 give "15000042". The loop draws again while a listed
                ' connection already holds the id.
                s = (10 + BitConverter.ToUInt32(buf, 0) Mod 88UI).ToString("00")
                rng.GetBytes(buf)
                s &= (BitConverter.ToUInt32(buf, 0) Mod 1000000UI).ToString("000000")
            Loop While SessionIdInUse(s)
        End Using
        Return s
    End Function

    Private Function SessionIdInUse(ByVal S_Id As String) As Boolean
        For Each tWinsock As Winsock In nWinsock
            If S_Id = tWinsock.SId Then Return True
        Next tWinsock
        Return False
    End Function

    Sub CloseSock(ByVal sender As Winsock, ByVal state As WinsockStates)
        If (state = WinsockStates.Closed) Then
            ' Only closed connections are dropped, so nWinsock lookups by SId stop finding a
            ' socket once it closes.
            Me.nWinsock.Remove(sender)
        End If
    End Sub

    Public Sub DataArrival(ByVal sender As Winsock, ByVal BytesTotal As Integer)
        Dim d As String = ""
        sender.GetData(d)
        sender.Data = sender.Data + d
        ' InStr is 1-based. With Data "AB<EOM>CD", a is 3, the message is "AB", and Substring(7)
        ' keeps "CD". Each whole message that has arrived is handled, until the connection closes.
        Dim a As Integer = InStr(sender.Data, EOM)
        Do While (a > 0)
            d = sender.Data.Substring(0, a - 1)
            sender.Data = sender.Data.Substring(a + 4)
            ReciveData(sender, d)
            ' A Cmd_Id of -1 means ReciveData has just closed this socket, so any messages still
            ' buffered are left unhandled.
            If Cmd_Id = -1 Then Exit Do
            a = InStr(sender.Data, EOM)
        Loop
    End Sub

    Public Sub ReciveData(ByVal sender As Winsock, ByVal SendLine As String)
        ' RetSock builds the reply; when it is empty nothing is sent back.
        Dim ret As String = RetSock(SendLine, sender)
        If (ret <> "") Then SendData(sender, ret)
        If Cmd_Id = -1 Then sender.Close()

    End Sub


    Public Sub SendData(ByVal sender As Winsock, ByVal SendLine As String, ParamArray args() As String)
        ' Every outgoing message ends with EOM, the same delimiter DataArrival splits on; the
        ' items given after the command follow it, each after SEP.
        For Each arg As String In args
            SendLine &= SEP & arg
        Next
        sender.Send(SendLine & EOM)
    End Sub

    Private Sub UpdateData(ByVal S_Id As String, ByRef Col As Integer, ByVal Data As String)
        For Each tWinsock As Winsock In nWinsock
            ' Ten extra SEP are appended so Line(Col) exists for columns not yet stored, e.g. Tag
            ' "a|b|" with Col 3 and Data "X" is rebuilt as "a|b||X|" followed by empty columns,
            ' each ending in SEP.
            Dim Line() As String = Split(tWinsock.Tag & SEP & SEP & SEP & SEP & SEP & SEP & SEP & SEP & SEP & SEP, SEP)
            If S_Id = tWinsock.SId Then
                Line(Col) = Data
                tWinsock.Tag = ""
                For i As Integer = 0 To UBound(Line)
                    tWinsock.Tag = tWinsock.Tag & Line(i) & SEP
                Next
            End If
        Next tWinsock
    End Sub

    Public Function GetLineData(ByVal S_Id As String, ByVal Col As Integer) As String
        Dim tmp As String = ""
        For Each tWinsock As Winsock In nWinsock
            ' Uses the same padding as UpdateData, so an unknown SId or an unset column returns an
            ' empty string.
            If S_Id = tWinsock.SId Then tmp = Split(tWinsock.Tag & SEP & SEP & SEP & SEP & SEP & SEP & SEP & SEP & SEP & SEP, SEP)(Col)
        Next tWinsock
        Return tmp
    End Function

    Sub Send_By_SId(ByVal S_Id As String, ByVal cmd As String, ByVal Data As String)
        For Each tWinsock As Winsock In nWinsock
            If S_Id = tWinsock.SId Then
                ' Each listed connection with this SId gets the command with Data as its single
                ' SEP item.
                SendData(tWinsock, cmd, Data)
            End If

        Next tWinsock
    End Sub

    Private Sub mExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mExit.Click
        Me.Dispose()
        Application.Exit()
    End Sub

    Private Sub ShowToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowToolStripMenuItem.Click
        Me.Show()
    End Sub

    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing only hides the window to the tray, so Exit disposes the form instead of closing
        ' it. A Windows log-off or shutdown closes it.
        If e.CloseReason = CloseReason.WindowsShutDown Then Return
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub mainTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mainTimer.Tick
        ' The TickCount difference in milliseconds over 60000 gives minutes since LastCommand,
        ' rounded by CLng (90000 ms gives 2); KillAllPics runs on every tick where that count is a
        ' multiple of 60, including 0.
        If CLng((Environment.TickCount - LastCommand) / 60000) Mod 60 = 0 Then
            Call KillAllPics()
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The process ends right away only when startUpdate returns True.
        If startUpdate() Then End
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Get_Transacion_for_SMS(0)
    End Sub
End Class
