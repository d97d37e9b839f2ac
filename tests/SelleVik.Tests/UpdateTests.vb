''' <summary>The self-update (job 5): what of it runs on this machine.</summary>
Partial Public Class BranchTests

    <Fact>
    Public Sub Update_UnZipExtractsA7zArchive()
        Dim dir As String = Path.Combine(B.Work, "update")
        Directory.CreateDirectory(Path.Combine(dir, "new", "lib"))
        File.WriteAllText(Path.Combine(dir, "new", "SelleVik.exe"), "new build")
        File.WriteAllText(Path.Combine(dir, "new", "lib", "part.dll"), "part")
        File.Delete(Path.Combine(dir, "SelleVik(9.0.0.0).7z"))
        Using p As Process = Process.Start(New ProcessStartInfo("7z", "a -bd ""../SelleVik(9.0.0.0).7z"" .") With {.WorkingDirectory = Path.Combine(dir, "new"), .UseShellExecute = False, .RedirectStandardOutput = True})
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
        End Using
        SelleVik.modUpdate.UnZip(Path.Combine(dir, "SelleVik(9.0.0.0).7z"), Path.Combine(dir, "out"))
        Assert.Equal("new build", File.ReadAllText(Path.Combine(dir, "out", "SelleVik.exe")))
        Assert.Equal("part", File.ReadAllText(Path.Combine(dir, "out", "lib", "part.dll")))
    End Sub

    <Fact>
    Public Sub Update_WithoutTheUpdateFolderNothingStarts()
        Assert.False(B.OnUI(Function() SelleVik.modUpdate.startUpdate()))
        Assert.False(File.Exists(Path.Combine(Environ("Temp"), "rmt_update.bat")))
    End Sub
End Class
