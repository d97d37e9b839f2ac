Imports System.Windows.Forms

''' <summary>The self-update: what of it runs on this machine.</summary>
Partial Public Class BranchTests

    ''' <summary>Packs the folder's content into the archive with 7z.</summary>
    Private Shared Sub Pack(ByVal archive As String, ByVal folder As String)
        ' The old archive is deleted first because 7z 'a' adds to an existing archive instead of
        ' replacing it.
        File.Delete(archive)
        Using p As Process = Process.Start(New ProcessStartInfo("7z", "a -bd """ & archive & """ .") With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True})
            ' Standard output is drained before WaitForExit so that 7z cannot block on a full
            ' pipe.
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>The update folder's stand-in, made anew in the working folder, with an archive of the running program at each version.</summary>
    Private Sub UpdateFolder(ByVal ParamArray versions() As String)
        ' The update folder sits under the working folder, in a subfolder literally named 'D:'.
        Dim forall As String = Path.Combine(B.Work, "D:", "Forall")
        If Directory.Exists(forall) Then Directory.Delete(forall, True)
        Branch.Run("bash", Path.Combine(Branch.Root, "stubs", "forall.sh") & " " & B.Work)
        Dim program As String = Path.GetFileName(Application.ExecutablePath)
        Dim build As String = Path.Combine(B.Work, "update", "build")
        Directory.CreateDirectory(build)
        For Each v As String In versions
            ' Each archive holds the program file with the text 'build ' plus its version, so the
            ' extracted file shows which archive was picked.
            File.WriteAllText(Path.Combine(build, program), "build " & v)
            ' Each archive is named after the program, with the version in parentheses and the .7z
            ' extension.
            Pack(Path.Combine(forall, Path.GetFileNameWithoutExtension(program) & "(" & v & ").7z"), build)
        Next
    End Sub

    <Fact>
    Public Sub Update_UnZipExtractsA7zArchive()
        Dim dir As String = Path.Combine(B.Work, "update")
        Directory.CreateDirectory(Path.Combine(dir, "new", "lib"))
        File.WriteAllText(Path.Combine(dir, "new", "SelleVik.exe"), "new build")
        File.WriteAllText(Path.Combine(dir, "new", "lib", "part.dll"), "part")
        ' The archive keeps the lib subfolder, and UnZip must recreate it under out.
        Pack(Path.Combine(dir, "SelleVik(9.0.0.0).7z"), Path.Combine(dir, "new"))
        SelleVik.modUpdate.UnZip(Path.Combine(dir, "SelleVik(9.0.0.0).7z"), Path.Combine(dir, "out"))
        Assert.Equal("new build", File.ReadAllText(Path.Combine(dir, "out", "SelleVik.exe")))
        Assert.Equal("part", File.ReadAllText(Path.Combine(dir, "out", "lib", "part.dll")))
    End Sub

    <Fact>
    Public Sub Update_NewerArchiveIsCopiedAndExtracted()
        UpdateFolder("0.0.0.1", "99.0.0.0")
        Dim program As String = SelleVik.modUpdate.remoteFileName()
        Assert.Equal(Environ("Temp") & "\" & Path.GetFileName(Application.ExecutablePath), program)
        Assert.Equal("build 99.0.0.0", File.ReadAllText(program))
        File.Delete(program)
    End Sub

    <Fact>
    Public Sub Update_NoNewerArchiveNothingStarts()
        UpdateFolder("0.0.0.1", Application.ProductVersion)
        ' The ini file is deleted first so that its absence below shows startUpdate wrote none.
        File.Delete(Path.Combine(Environ("Temp"), "Dordanor_Update.ini"))
        ' When the newest archive is the current version, no name comes back, and startUpdate
        ' returns False without writing the ini or the batch file.
        Assert.Equal("", SelleVik.modUpdate.remoteFileName())
        Assert.False(B.OnUI(Function() SelleVik.modUpdate.startUpdate()))
        Assert.False(File.Exists(Path.Combine(Environ("Temp"), "Dordanor_Update.ini")))
        Assert.False(File.Exists(Path.Combine(Environ("Temp"), "rmt_update.bat")))
    End Sub
End Class
