' Records messages in two places: the Windows Application event log under the product name, and a
' daily file named from server, database and date. Add_To_Log stamps each line with the time and
' passes it through Secret before appending it. Lines flagged as headers gather in HeadFile and
' are written at the top of each newly created daily file.
Imports System.IO
Module modEvent_Log
    Private HeadFile As String

    Public Function WriteIn_to_Event_Log(ByVal pMessage As String, Optional ByVal pEntryType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal pEventId As Integer = 0) As Boolean
        ' Returns True only when the entry is written; any exception, such as an event source that
        ' can't be registered, is swallowed and gives False.
        WriteIn_to_Event_Log = False
        Try
            Using eLog As New EventLog("Application", Environment.MachineName, Application.ProductName)
                eLog.WriteEntry(pMessage, pEntryType, pEventId)
            End Using
            WriteIn_to_Event_Log = True
        Catch ex As Exception

        End Try
    End Function


    Public Sub Add_To_Log(ByVal logMessage As String, Optional ByVal ExtraUser As String = "", Optional ByVal Include_List As Boolean = False, Optional ByVal IsHeader As Boolean = False)
        Dim lmsg As String
        lmsg = Format(Now, "HH:mm:ss ") & logMessage
        If ExtraUser.Trim <> "" Then lmsg &= "©" & ExtraUser.Trim
        Dim SLine
        ' The list box shows the plain text; only the file receives the Secret form.
        SLine = Secret(lmsg)
        If Include_List = True Then Call frmMain.ListBox1.Items.Add(lmsg)
        If IsHeader = True Then HeadFile = HeadFile & SLine & vbCrLf
        Dim File_name As Object, fname As String
        File_name = RMT_Server & "-" & RMT_DataBase & "-" & Format(Now, "yyyy-MM-dd") & ".log"
        fname = Log_Path & "Zgl_" & File_name
        If Not (File.Exists(fname)) Then
            Try
                ' MkDir throws when the folder already exists, so its exception is ignored.
                MkDir(Log_Path)
            Catch ex As Exception

            End Try
            Dim fs As IO.FileStream = File.Create(fname)
            fs.Close()
            fs.Dispose()
            SLine = HeadFile & vbCrLf & SLine
        End If

        Using outFile As New StreamWriter(File.Open(fname, FileMode.Append))
            Try
                outFile.WriteLine(SLine)
            Catch ex As Exception

            End Try
        End Using
    End Sub
End Module
