' Stand-in for the SevenZip library, which loads Windows' 7z.dll and is not served here: only the
' members that SelleVik calls. The extraction is handed on to SharpCompress.
Imports SharpCompress.Archives
Imports SharpCompress.Archives.SevenZip
Imports SharpCompress.Common

Public MustInherit Class SevenZipBase
    ''' <summary>Names 7z.dll; SharpCompress needs no native library, so nothing is loaded.</summary>
    Public Shared Sub SetLibraryPath(ByVal libraryPath As String)
    End Sub
End Class

Public Class SevenZipExtractor
    Inherits SevenZipBase
    Implements IDisposable

    Private ReadOnly archiveFileName As String

    Public Sub New(ByVal archiveFullName As String)
        archiveFileName = archiveFullName
    End Sub

    ''' <summary>Extracts every entry, with its folders, into the folder given, which is made where missing.</summary>
    Public Sub ExtractArchive(ByVal directory As String)
        IO.Directory.CreateDirectory(directory)
        Using archive = SevenZipArchive.OpenArchive(archiveFileName)
            archive.WriteToDirectory(directory, New ExtractionOptions With {.ExtractFullPath = True, .Overwrite = True})
        End Using
    End Sub

    ''' <summary>Each extraction opens and closes the archive itself, so nothing stays open.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
