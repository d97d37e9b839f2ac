''' <summary>
''' Helper routines that read a trust file into an address list plus firewall and listen settings,
''' and test a caller's IP against that list. Others normalize Arabic names for comparison, load
''' system settings into module globals, and hex-encode text with a one-byte XOR key and decode it
''' again. IsTrustIp rereads the file on every call through ReadTrustIp, which first resets the
''' shared Firewall and LocalIP globals. Secret writes the key as two hex digits followed by the
''' reversed hex body, and Resecret undoes both steps.
''' </summary>
Module modOthers
    ' Take List Server Number from File
    Function ReadTrustIp() As String
        Dim sData As String = ""
        ' These are reset on every call, so settings from an earlier read don't persist, and an
        ' unreadable file leaves the firewall off.
        Firewall = False
        LocalIP = "*"
        Try
            Using m_reader As New IO.StreamReader(TrustFile)
                sData = m_reader.ReadToEnd
            End Using
        Catch ex As Exception
            sData = "<ERR>"
        End Try
        ' Lines become comma-separated entries and all spaces vanish, so "a, b" and "a" newline
        ' "b" both yield the entries a and b.
        sData = sData.Replace(vbCrLf, ",")
        sData = sData.Replace("  ", "")
        sData = sData.Replace(" ", "")
        sData = sData.Replace(",,", ",")
        Dim SI() As String
        SI = sData.Split(",")
        Dim sip As String = ""
        For i As Integer = 0 To SI.Length - 1
            ' An entry holding '=' is a setting whose value is the text after the first '='. Any
            ' other non-blank entry is an address and is appended with a trailing comma.
            Dim p As Integer = InStr(SI(i), "=")
            If p > 0 Then
                If InStr(SI(i).ToLower, "listn") <> 0 Then
                    LocalIP = SI(i).Substring(p).Trim
                End If
                If InStr(SI(i).ToLower, "firewall") <> 0 Then
                    If SI(i).Substring(p).Trim.ToLower = "on" Then
                        Firewall = True
                    Else
                        Firewall = False
                    End If
                End If

            Else
                If SI(i).Trim <> "" Then sip &= SI(i).Trim & ","
            End If
        Next
        Return sip
    End Function
    ' Check IP Server Number
    Function IsTrustIp(ByVal ip As String, ByVal LisIp As String) As Boolean
        On Error Resume Next
        Dim sip As String = ReadTrustIp()
        Dim found As Boolean = False
        If Firewall Then
            If sip = "<ERR>," Then
                found = True
            Else
                ' The upper bound Length-2 skips the empty piece after the trailing comma.
                For i As Integer = 0 To sip.Split(",").Length - 2
                    Dim ss As String = sip.Split(",")(i)
                    Dim st As Integer = InStr(ss, "*")
                    If ss = ip Then
                        found = True
                        Exit For
                    ElseIf st > 0 Then
                        If ss.Substring(0, st - 1) = (ip & "                   ").Substring(0, st - 1) Then
                            found = True
                            Exit For
                        End If
                    End If
                Next
            End If
            ' When a listen address is configured, a mismatch with LisIp rejects the caller even
            ' if its IP matched.
            If LocalIP <> "*" Then
                If LocalIP <> LisIp Then found = False
            End If
        Else
            found = True

        End If
        Return found
    End Function
    Function FixArabName(ByVal Nm As String) As String
        ' Removes spaces and folds letter variants and vowel marks to one form, so differently
        ' written names compare equal.
        Nm = Nm.Replace(" ", "")
        Nm = Nm.Replace("أ", "ا")
        Nm = Nm.Replace("إ", "ا")
        Nm = Nm.Replace("آ", "ا")
        Nm = Nm.Replace("ى", "ي")
        Nm = Nm.Replace("ئ", "ي")
        Nm = Nm.Replace("ؤ", "و")
        Nm = Nm.Replace("ة", "ه")
        Nm = Nm.Replace("َ", "")  ' فتحه
        Nm = Nm.Replace("ً", "")
        Nm = Nm.Replace("ُ", "")
        Nm = Nm.Replace("ِ", "")
        Nm = Nm.Replace("ٍ", "")
        Nm = Nm.Replace("~", "")   ' madd
        Nm = Nm.Replace("ْ", "")
        Nm = Nm.Replace("ّ", "")   ' tshdd
        Return Nm
    End Function
    Public Sub Read_MezanValues()
        ' ---------------------------------------
        If FlagLog = 0 Then Add_To_Log("Read Mezan Variable", "", True, False)
        RMT_Waseet_IN = Mezan.System.SystemValue_Get("RMT_Waseet_IN")
        RMT_Waseet_Out = Mezan.System.SystemValue_Get("RMT_Waseet_Out")
        ' ----------------------------------------
        B_Address = Mezan.System.SystemValue_Get("RMT_HTTP_Bdata")
        ' --------- Remote ---------------------

        AccNum_Hq_A = Mezan.System.SystemValue_Get("AccNum_Hq_A")
        AccNum_Hq_B = Mezan.System.SystemValue_Get("AccNum_Hq_B")

        Cur_BUDate = Mezan.System.Business_Date

        RmtVer = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision

        ' Val turns a missing or non-numeric setting into 0.
        RemoteActive = Val(Mezan.System.SystemValue_Get("RMT_RemoteActive"))

        ChangeIcon(RemoteActive)
        LastCommand = Environment.TickCount

    End Sub
    ' ------
    Public Function Secret(ByRef txt As String) As String
        Dim i As Integer
        Dim c As String
        Dim kk As Object
        Randomize(Format(Now, "hhmmss"))
        ' The key lies in 50..80 and is seeded from the time of day. E.g. k=65 gives the prefix
        ' "41", and 'A' (65) encodes as "00".
        Dim k As Integer = CInt(Rnd() * 30 + 50)
        Dim sk = ("0" & Hex(k)).Substring(Len("0" & Hex(k)) - 2, 2)
        Dim t = ""
        For i = 1 To Len(txt)
            c = Mid(txt, i, 1)
            kk = Asc(c) Xor k
            Dim hk = ("0" & Hex(kk)).Substring(Len("0" & Hex(kk)) - 2, 2)
            t = t & hk
        Next
        c = ""
        ' Reverses the whole hex body digit by digit; Resecret reverses it back before reading
        ' pairs.
        For i = 1 To Len(t)
            c = Mid(t, i, 1) & c
        Next
        Return (sk & c).ToLower
    End Function
    ' Back Secret
    Public Function Resecret(ByRef txt As String) As String
        Dim Arb As String
        Dim En As String
        Dim c As String
        Dim k As Object
        Dim i As Integer
        Arb = "اأإآبتثجحخدذرزسشصضطظعغفقكلمنهوؤيئءةىًٍَُِْـ"
        En = "ÇÃÅÂÈÊËÌÍÎÏÐÑÒÓÔÕÖØÙÚÛÝÞßáãäåæÄíÆÁÉìóðõöòúÜ"
        ' Braces are dropped first. The first two hex digits then give the key, and the rest is
        ' the reversed body.
        Dim t As String = txt.Replace("{", "").Replace("}", "")
        k = t.Substring(0, 2)
        k = Val("&H" & k)
        Dim c1 As String = t.Substring(2)
        Dim c2 As String = ""
        For i = 1 To Len(c1)
            c2 = Mid(c1, i, 1) & c2
        Next
        c1 = ""
        For i = 1 To Len(c2) Step 2
            c = Chr(CInt(Val("&h" & Mid(c2, i, 2)) Xor k))
            ' A decoded character found in En is replaced by the character at the same position in
            ' Arb.
            If InStr(En, c) <> 0 Then
                c = Mid(Arb, InStr(En, c), 1)
            End If
            c1 = c1 & c
        Next
        Return c1
    End Function

End Module
