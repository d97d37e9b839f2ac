' Holds the program's shared settings and helpers in one module: connection values gathered from
' the registry, an ini file and command-line fields, plus tools for log files, temporary pictures,
' JPEG recompression and text escaping. The log helpers build on Get_Logs_List. Its "OK015_" reply
' of sorted ZGL_*.LOG names, separated by "|", is parsed again by Get_Log_Data, Get_Log_File and
' Kill_lod_Log to pick or prune files. Log_Path is the shared directory prefix they join names to.
' RunOnce loads the connection settings and version once, guarded by flgRunonce.
Imports System.IO

Module modGlobal
    Public Mezan As New MezanBank.Main
    Public flgRunonce As Boolean = False
    ''' <summary>
    ''' Scratch buffer for Get_Log_Data; each log line overwrites it.
    ''' </summary>
    Private Data As String
    Public RMT_Server, RMT_DataBase As String, RMT_Port As Integer, Cur_BUDate, B_Address, RMT_Waseet_IN, RMT_Waseet_Out As String
    Public FlagLog As Integer = 0
    Public TrustFile As String = ""
    Public LocalIP As String = "*"
    Public Firewall As Boolean = False

    Public Cmd_Server As String = ""
    Public Cmd_Database As String = ""
    Public Cmd_Port As Integer = 0
    Public Cmd_LogType As Integer = 0
    Public AccNum_Hq_A As String, AccNum_Hq_B As String
    Public RmtVer As String
    Public LogId As String
    Public LastCommand As Integer
    Public IsTransaction As Boolean
    Public Cmd_Id As Integer
    Public CTrCode, DTrCode As Integer, Log_Path As String


#Region "CompressPic"
    ''' <summary>
    ''' Re-encodes the picture at sFName as a JPEG at quality 20 and puts it back under the same
    ''' name, so callers keep using the original path.
    ''' </summary>
    Public Sub CompressPic(ByRef sFName As String)
        Dim strOutputFileName As String = sFName & "c"
        Dim jgpEncoder As Imaging.ImageCodecInfo = Nothing
        Dim myEncoder As Imaging.Encoder
        Dim myEncoderParameters As Imaging.EncoderParameters
        Dim myEncoderParameter As Imaging.EncoderParameter

        Dim arrayICI() As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageDecoders()
        ' Picks the codec whose description is JPEG; if none matches, the loop leaves the last one
        ' in the array selected.
        For x As Integer = 0 To arrayICI.Length - 1
            jgpEncoder = arrayICI(x)
            If jgpEncoder.FormatDescription.ToUpper() = "JPEG" Then
                Exit For
            End If
        Next

        ' The picture is read and written through streams, since GDI+ takes file names as they are
        ' and these are built with backslashes. The output goes to a second name and is swapped in
        ' afterwards.
        Dim bmp As New Bitmap(New MemoryStream(File.ReadAllBytes(sFName)))

        myEncoder = Imaging.Encoder.Quality
        myEncoderParameters = New Imaging.EncoderParameters(1)
        myEncoderParameter = New Imaging.EncoderParameter(myEncoder, 20L)
        myEncoderParameters.Param(0) = myEncoderParameter

        Using out As FileStream = File.Create(strOutputFileName)
            bmp.Save(out, jgpEncoder, myEncoderParameters)
        End Using
        ' The bitmap is disposed before the original is deleted; because it was loaded from a
        ' memory copy, the source file is not held open.
        bmp.Dispose()
        Application.DoEvents()

        File.Delete(sFName)
        File.Move(strOutputFileName, sFName)
    End Sub
#End Region

    Public Function IsExe() As Boolean
        IsExe = Not Diagnostics.Debugger.IsAttached
    End Function
#Region "FixNull"
    ''' <summary>
    ''' Returns the trimmed text, or an empty string when txt is Nothing, so callers can compare
    ''' without null checks.
    ''' </summary>
    Public Function FixNull(ByVal txt As String)
        If IsDBNull(txt) Then txt = ""
        Dim a As String = ""
        If Not IsNothing(txt) Then a = txt
        Return Trim(a)
    End Function
#End Region

#Region "Get_Logs_List"
    ''' <summary>
    ''' Replies with "OK015_" followed by each file name that starts with ZGL_ and ends with .LOG,
    ''' in case-insensitive ordinal order, each followed by "|". A name shorter than four characters
    ''' makes Substring throw, which gives the Error_7070 reply.
    ''' </summary>
    Public Function Get_Logs_List() As String
        Get_Logs_List = "OK015_"
        Try
            Dim di As New IO.DirectoryInfo(Log_Path)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim ff As IO.FileInfo
            Array.Sort(aryFi, New Comparison(Of IO.FileInfo)(
                    Function(x As IO.FileInfo, y As IO.FileInfo) StringComparer.OrdinalIgnoreCase.Compare(x.Name, y.Name)))
            For Each ff In aryFi

                Dim sFName As String = ff.Name
                If sFName.Substring(0, 4).ToUpper = "ZGL_" And sFName.Substring(sFName.Length - 4).ToUpper = ".LOG" Then
                    Get_Logs_List += ff.Name & "|"
                End If
            Next
        Catch ex As Exception
            Return "Error_7070|خطأ بجلب قائمة ملفات السجل LOG"
        End Try
    End Function
#End Region

#Region "Get_Log_Data"
    Public Function Get_Log_Data(Optional ByVal LogFile As String = "") As String
        Dim i As Integer = Val(LogFile)
        If LogFile = "0" Or LogFile = "" Or Val(LogFile) < 0 Then
            Dim ini As String() = Get_Logs_List.Substring(6).Split("|")
            ' The list ends with "|", so the split has an empty last item and index Length-2 is
            ' the last name; a negative value steps back. With A, B, C the array is A, B, C, "" of
            ' length 4: "0" gives index 2 (C), "-1" gives index 1 (B). This runs outside the Try,
            ' so an empty log folder raises here.
            LogFile = ini(ini.Length + i - 2)
        End If

        ' The header carries the ten characters after "ZGL_", so the name must be at least 14
        ' characters long.
        Get_Log_Data = "OK016_" & LogFile.Substring(4, 10) & "^^Log File " & LogFile & "|"
        Dim sr As New System.IO.StreamReader(LogFilePath(LogFile))
        Try
            Do While Not sr.EndOfStream
                Dim xx As String = sr.ReadLine().Replace(vbLf, "").Replace(vbCr, "")
                If xx <> "" Then
                    Dim X = Resecret(xx)
                    ' Replaces "|" and "^" so decoded text can't break the reply's record and
                    ' field separators.
                    X = X.Replace("|", "~").Replace("^", "~").Replace(vbLf, " ").Replace(vbCr, " ").Replace(vbTab, " ")
                    Dim dd = X.Substring(0, 8).Trim
                    ' The first eight characters become the first field, and the rest is split at
                    ' "©". The appended "©©" makes sure ss(1) exists, empty when the line had no
                    ' "©". Each record is written as first part ^ text after © ^ text before ©.
                    Data = X.Substring(8).Trim & "©©"
                    Dim ss() As String = Data.Split("©")
                    Get_Log_Data += dd & "^" & ss(1) & "^" & ss(0) & "|"
                End If
            Loop
            sr.Close()
        Catch exp As Exception
            Return exp.Message & "Error_7070|خطأ بجلب سجل البيانات"
        Finally
            sr.Dispose()

        End Try
    End Function
#End Region
#Region "Get_Log_File"
    Public Function Get_Log_File(Optional ByVal LogFile As String = "") As String
        'Output: Full Path
        DataResultType = 1
        Dim i As Integer = Val(LogFile)
        ' As in Get_Log_Data, an empty name also selects the last file.
        If LogFile = "0" Or LogFile = "" Or Val(LogFile) < 0 Then
            Dim ini As String() = Get_Logs_List.Substring(6).Split("|")
            Get_Log_File = Log_Path & ini(ini.Length + i - 2)
        Else
            Get_Log_File = LogFilePath(LogFile)
        End If
    End Function

    Private Function LogFilePath(ByVal LogFile As String) As String
        ' Rejects empty names, names made only of dots, and any name with a character not allowed
        ' in file names, which includes directory separators. The result is a plain file name
        ' under Log_Path; a rejected name throws ArgumentException to the caller.
        If LogFile.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse LogFile.Trim("."c) = "" Then
            Throw New ArgumentException("Invalid log file name.", "LogFile")
        End If
        Return Log_Path & LogFile
    End Function
#End Region

#Region "Fix Split"
    ''' <summary>
    ''' Escapes the two reply separators as their percent codes wrapped in "%", e.g. "a|b" becomes
    ''' "a%7C%b".
    ''' </summary>
    Public Function FixSplit(ByVal txt As String)
        Dim Bar As String = "%7C%"
        Dim Pow As String = "%5E%"
        Return txt.Replace("|", Bar).Replace("^", Pow)
    End Function
#End Region
    ''' <summary>
    ''' On Error Resume Next lets each Kill run even when its pattern matches nothing, which raises
    ''' an error, and the log entry is still written.
    ''' </summary>
    Public Sub KillAllPics()
        On Error Resume Next
        ' Delete all temporary pics contained "RMT"
        Dim Temp As String = Environ$("Temp") & "\RMTs_*.jpg"
        Dim Temp2 As String = Environ$("Temp") & "\RMTs_*.bmp"
        Kill(Temp)
        Kill(Temp2)
        Add_To_Log("Kill All Temp Pics", "", False, False)

    End Sub
    ''' <summary>
    ''' Pumps messages until the tick count passes the end; t = 1.5 sets the end 1500 ms ahead. It
    ''' keeps the CPU busy rather than sleeping.
    ''' </summary>
    Public Sub Wait(ByVal t As Double)
        Dim endtick As Long = Environment.TickCount() + t * 1000
        Do
            Application.DoEvents()
        Loop While Environment.TickCount() <= endtick
    End Sub
    Public Sub RunOnce()
        On Error Resume Next
        ' Because errors resume at the next statement, the flag becomes True even if a step fails,
        ' and later calls do not retry.
        If flgRunonce = False Then
            ReadServer_and_Database(RMT_Server, RMT_DataBase, RMT_Port)
            Refrish_RMT_State_Detaile()
            Mezan_Bank_Version = Mezan.System.Version
            flgRunonce = True
        End If
    End Sub
    Private Const defPort As Integer = 789
    ''' <summary>
    ''' Later sources override earlier ones: registry values first, then ini values only when UseIni
    ''' is 1, then non-empty command-line fields. The port starts at 789 and only Cmd_Port changes
    ''' it. With errors resumed, a missing registry key leaves Serv and Db as passed in.
    ''' </summary>
    Public Sub ReadServer_and_Database(ByRef Serv As String, ByRef Db As String, ByRef Port As Integer)
        On Error Resume Next
        Port = defPort
        ' First read registry entries.
        Dim key As Microsoft.Win32.RegistryKey
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\ECS\Mezan", True)
        Db = key.GetValue("_DBase", "")
        Serv = key.GetValue("_Server", "")
        key.Close()

        'Then read from ini file.
        Dim INIv As String = Application.StartupPath + "\setting.ini"
        Dim Server As Object = INIRead(INIv, "Main", "Server")
        Dim DBName As Object = INIRead(INIv, "Main", "DbName")
        Dim pp As Integer = INIRead(INIv, "Main", "UseIni")
        If pp = 1 Then
            Serv = Server
            Db = DBName
        End If 'Then use ini values

        'Last take command line entries
        If Cmd_Server <> "" Then Serv = Cmd_Server
        If Cmd_Database <> "" Then Db = Cmd_Database
        If Cmd_Port <> 0 Then Port = Cmd_Port
    End Sub

    ''' <summary>
    ''' Formats a date-convertible value as year/month/day; if conversion fails, the error is
    ''' skipped and the function returns Nothing.
    ''' </summary>
    Public Function FixDate(ByVal dt As Object) As String
        On Error Resume Next
        Return Format(CDate(dt), "yyyy/MM/dd")
    End Function
    ''' <summary>
    ''' Deletes the first log files in name order, keeping the last ten. With 12 names the split
    ''' array has 13 items, so indices 0 to 1 are removed; ten or fewer names delete nothing. Errors
    ''' are ignored.
    ''' </summary>
    Public Sub Kill_lod_Log()
        Try
            Dim ini As String() = Get_Logs_List.Substring(6).Split("|")
            Dim x As Integer = 10
            If ini.Length > x Then
                For i As Integer = 0 To ini.Length - x - 2
                    Kill(Log_Path & "\" & ini(i))
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
    Public Sub Reboot()
        ' Forces running programs closed and restarts Windows with no delay.
        Process.Start("shutdown", "/f -r -t 00")
    End Sub
End Module
