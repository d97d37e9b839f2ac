Imports System.IO
Imports SevenZip

Module modUpdate
    Public Function startUpdate() As Boolean
        Dim wsu As Object

		' An empty result means no newer archive was found or extraction failed, so the function
		' stops and returns False.
		wsu = remoteFileName()
		If wsu = "" Then
			startUpdate = False
			Exit Function
		End If
		' Write to local update location
		Dim L_file As String = Environ("Temp") & "\Dordanor_Update.ini"
		' The ini file holds three lines in fixed order: a marker, the running executable's path,
		' and the path of the extracted replacement.
		Dim L_fileW As New System.IO.StreamWriter(L_file, False)
		L_fileW.WriteLine("RMT_Server")
		L_fileW.WriteLine(Application.ExecutablePath)
		L_fileW.WriteLine(wsu)
		L_fileW.Close()
		' Write Batch file to update
		Dim O_file As String = Environ("Temp") & "\rmt_update.bat"
		Dim O_fileW As New System.IO.StreamWriter(O_file, False)
		O_fileW.WriteLine("net start Dordanor_Update")
		O_fileW.Close()
		' Run Update batch File
		Dim P As System.Diagnostics.ProcessStartInfo
		P = New System.Diagnostics.ProcessStartInfo

		P.UseShellExecute = True
		P.FileName = O_file
		P.WorkingDirectory = Application.StartupPath
		' With UseShellExecute on, the "runas" verb asks Windows to run the batch file elevated.
		P.Verb = "runas"
		System.Diagnostics.Process.Start(P)
		End
		startUpdate = True
	End Function

	Public Function remoteFileName() As String
		On Error Resume Next
		Dim wsh As String = "\\updates.example\support\update"
		wsh = "D:\Forall"
		Dim wst
		wst = Environ("Temp")
		If Not wst.Substring(wst.Length - 1) = "\" Then wst &= "\"
		Dim slf As String = Application.ExecutablePath
		Dim fna = Path.GetFileName(slf)
		' Keeps the name up to and including its last dot, so "App.exe" becomes "App.7z".
		Dim fne As String = fna.Substring(0, InStrRev(fna, ".")) & "7z"
		' Get current file Version
		Dim va = Application.ProductVersion & "...."
		Dim vas As Object
		vas = va.Split(".")
		Dim vc As String
		' Padding each part to four digits makes string comparison follow numeric order: 1.2.10
		' becomes "0001.0002.0010.0000", which sorts after "0001.0002.0009.0000".
		vc = Format(Val(vas(0)), "0000") & "." & Format(Val(vas(1)), "0000") & "." _
		 & Format(Val(vas(2)), "0000") & "." & Format(Val(vas(3)), "0000")
		Dim temp_file As String = wst & fna
		' Old copies are deleted first, so the later Dir check sees only a newly extracted file.
		Kill(temp_file)
		Kill(wst & "rmt_update.bat")
		Dim vas2() As String
		vas2 = Directory.GetFiles(wsh)
		Dim rf = wsh.Replace("\", "")
		Dim r As Integer
		For r = 0 To vas2.Length - 1
			vas2(r) = vas2(r).Replace("\", "")
			vas2(r) = vas2(r).Replace("/", "")
			vas2(r) = vas2(r).Substring(rf.Length)
			' A file name such as "App(1.2.10).7z" gives tm "App.7z" and rver "1.2.10....".
			If InStr(vas2(r), "(", CompareMethod.Binary) > 0 And InStr(vas2(r), ")", CompareMethod.Binary) > InStr(vas2(r), "(", CompareMethod.Binary) Then
				Dim tm = vas2(r).Substring(0, InStr(vas2(r), "(", CompareMethod.Binary) - 1) & vas2(r).Substring(InStr(vas2(r), ")", CompareMethod.Binary))
				Dim rver = vas2(r).Substring(InStr(vas2(r), "(", CompareMethod.Binary), InStr(vas2(r), ")", CompareMethod.Binary) - InStr(vas2(r), "(", CompareMethod.Binary) - 1) & "...."
				vas = rver.Split(".")
				Dim nvc As Object
				nvc = Format(Val(vas(0)), "0000") & "." & Format(Val(vas(1)), "0000") & "." _
		& Format(Val(vas(2)), "0000") & "." & Format(Val(vas(3)), "0000")
				If tm.ToUpper = fne.ToUpper And nvc > vc Then
					wsh = wsh.Trim
					If wsh.Substring(wsh.Length - 1) <> "\" Then wsh &= "\"
					wsh &= vas2(r)
					Dim temp_fil As String = wst & vas2(r)
					Kill(temp_fil)
					FileCopy(wsh, temp_fil)
					UnZip(temp_fil, Environ("temp"))
					' The archive must contain a file named like the running executable; if that
					' file is absent, the result is empty.
					If Dir(temp_file) = "" Then
						temp_file = ""
						Exit For
					Else
						Exit For
					End If
				End If
			End If
		Next
		' If the loop ends without Exit For, r equals the file count.
		If r = vas2.Length Then temp_file = "" ' no newer archive
		remoteFileName = temp_file
	End Function

    Sub UnZip(ByVal ZipFile As String, ByVal ExtractTo As String)
        ' Errors are ignored here, so a failed extraction shows up only as the missing file that
        ' the caller checks for.
        On Error Resume Next
        SevenZipBase.SetLibraryPath(Application.StartupPath & "\7z.dll")
        Dim tmp7zip As SevenZipExtractor
        tmp7zip = New SevenZipExtractor(ZipFile)
        tmp7zip.ExtractArchive(ExtractTo)
        tmp7zip.Dispose()
    End Sub


End Module
