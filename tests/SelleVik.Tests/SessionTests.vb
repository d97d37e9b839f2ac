Imports System.Reflection
Imports SelleVik.modOthers

''' <summary>Sessions through the Winsock class.</summary>
Partial Public Class BranchTests

    ''' <summary>
    ''' Counts the open sessions by reading frmMain's private nWinsock ArrayList through reflection,
    ''' on the UI thread via OnUI.
    ''' </summary>
    Private Function Sessions() As Integer
        Dim list As FieldInfo = GetType(SelleVik.frmMain).GetField("nWinsock", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return B.OnUI(Function() CType(list.GetValue(B.Form), ArrayList).Count)
    End Function

    <Fact>
    Public Sub Session_TrustedPeerIsGreetedAndLeavesTheListWhenClosed()
        ' Sessions from earlier tests may still be closing, so the test waits for an empty list
        ' before it opens its own.
        Assert.True(Branch.WaitFor(Function() Sessions() = 0))
        Using r As New Remote
            Assert.Equal("Connect_OK<EOM>", r.Greeting)
            Assert.Equal(1, Sessions())
        End Using
        ' The session leaves the list only some time after the connection closes, so this check is
        ' polled as well.
        Assert.True(Branch.WaitFor(Function() Sessions() = 0))
    End Sub

    <Fact>
    Public Sub Session_FirewallRejectsUnlistedPeerAndAdmitsListedPrefix()
        Dim trust As String = Path.Combine(B.Work, "firewall")
        Try
            File.WriteAllText(trust, "firewall=on" & vbCrLf & "10.9.9.9" & vbCrLf)
            Using r As New Remote
                Assert.Equal("", r.Greeting)
            End Using
            Assert.True(Branch.WaitFor(Function() B.LogLines().Any(Function(l) l.EndsWith("Reject 127.0.0.1"))))
            ' A '127.0.*' line admits the local peer by prefix.
            File.WriteAllText(trust, "firewall=on" & vbCrLf & "10.9.9.9" & vbCrLf & "127.0.*" & vbCrLf)
            Using r As New Remote
                Assert.Equal("Connect_OK<EOM>", r.Greeting)
            End Using
        Finally
            ' The file is set back to off in Finally so that other tests can connect.
            File.WriteAllText(trust, "firewall=off" & vbLf)
        End Try
    End Sub

    <Fact>
    Public Sub Session_RequestInTwoPartsGetsOneSecretReply()
        Using r As New Remote
            ' The encrypted request with its <EOM> marker is split at 30 characters, and nothing
            ' is answered until the rest arrives.
            Dim message As String = Secret(Remote.Request("9", {"x"})) & "<EOM>"
            r.Send(message.Substring(0, 30))
            Threading.Thread.Sleep(300)
            Assert.Equal(0, r.Client.Available)
            r.Send(message.Substring(30))
            Dim reply As String = Text.Encoding.ASCII.GetString(r.Receive())
            ' Replies are lowercase hex followed by <EOM>; the last five characters are dropped
            ' before Resecret.
            Assert.Matches("^[0-9a-f]+<EOM>$", reply)
            Assert.StartsWith("OK009_5|", Resecret(reply.Substring(0, reply.Length - 5)))
            ' Two messages in a single send give two separate replies.
            r.Send(message & message)
            For i As Integer = 1 To 2
                reply = Text.Encoding.ASCII.GetString(r.Receive())
                Assert.StartsWith("OK009_5|", Resecret(reply.Substring(0, reply.Length - 5)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Session_SendBySIdSendsTheCommandAndItsData()
        Using r As New Remote
            Dim list As FieldInfo = GetType(SelleVik.frmMain).GetField("nWinsock", BindingFlags.NonPublic Or BindingFlags.Instance)
            B.OnUI(Function()
                       Dim open As ArrayList = CType(list.GetValue(B.Form), ArrayList)
                       ' The last session in the list is the one this connection opened; the
                       ' command and the data come back joined by '|' with <EOM>, in plain text.
                       B.Form.Send_By_SId(CType(open(open.Count - 1), SelleVik.Winsock).SId, "Msg", "data")
                       Return 0
                   End Function)
            Assert.Equal("Msg|data<EOM>", Text.Encoding.Default.GetString(r.Receive()))
        End Using
    End Sub

    <Fact>
    Public Sub Session_WrongBankGetsError12AndIsClosed()
        Using r As New Remote
            ' Error_12 comes back and the connection is then closed, so Receive gets nothing.
            Assert.StartsWith("Error_12|", r.Ask(Remote.Request("9", {"x"}, From:="5!2")))
            Assert.Empty(r.Receive())
        End Using
    End Sub
End Class
