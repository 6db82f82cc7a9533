''' <summary>
''' These tests check zipping a folder to bytes and extracting those bytes back into a folder. Each
''' test instance builds its own temporary root holding src/a.txt and src/sub/b.txt, and Dispose
''' deletes the whole root afterwards. The tests check four things. GetZipFile must return exactly
''' the bytes it wrote, including subfolder entries. UnzipFile must recreate the tree. Bad input
''' must give Nothing or False. Any name or entry that would land outside the destination must be
''' refused, with nothing written.
''' </summary>
Public Class NETZipTests
    Implements IDisposable
    ''' <summary>
    ''' A random name under the temp folder keeps each instance's files apart from every other's.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Zipper As New NETZip

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "src", "sub"))
        File.WriteAllText(Path.Combine(Root, "src", "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(Root, "src", "sub", "b.txt"), "beta")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Function ZipSource() As Byte()
        ' out.zip sits beside src rather than inside it, so it is not among the files being
        ' zipped.
        Return Zipper.GetZipFile(Path.Combine(Root, "src"), Path.Combine(Root, "out.zip"))
    End Function

    <Fact>
    Public Sub GetZipFileReturnsTheZipItWroteWithSubfolders()
        Dim bytes = ZipSource()
        Assert.Equal(File.ReadAllBytes(Path.Combine(Root, "out.zip")), bytes)
        Using archive As New ZipArchive(New MemoryStream(bytes))
            ' Order sorts the names so the check does not depend on entry order, and subfolder
            ' entries use forward slashes.
            Assert.Equal({"a.txt", "sub/b.txt"}, archive.Entries.Select(Function(e) e.FullName).Order())
        End Using
    End Sub

    <Fact>
    Public Sub UnzipFileExtractsEveryEntryIntoTheFolder()
        Dim dest = Path.Combine(Root, "dest")
        Assert.True(Zipper.UnzipFile(ZipSource(), dest, "in.zip"))
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(dest, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(dest, "sub", "b.txt")))
    End Sub

    <Fact>
    Public Sub FailuresAreNothingOrFalse()
        Assert.Null(Zipper.GetZipFile(Path.Combine(Root, "missing"), Path.Combine(Root, "out.zip")))
        ' Three bytes are not a zip archive, so UnzipFile must return False instead of throwing.
        Assert.False(Zipper.UnzipFile({1, 2, 3}, Path.Combine(Root, "dest"), "bad.zip"))
    End Sub

    <Fact>
    Public Sub UnzipFileRefusesWhatWouldLandOutsideTheFolder()
        Dim dest = Path.Combine(Root, "dest")
        ' A name that climbs out of dest must be rejected, and no x.zip may appear in Root.
        Assert.False(Zipper.UnzipFile(ZipSource(), dest, "../x.zip"))
        Assert.False(File.Exists(Path.Combine(Root, "x.zip")))
        Dim stream As New MemoryStream
        Using archive As New ZipArchive(stream, ZipArchiveMode.Create)
            archive.CreateEntry("ok.txt")
            archive.CreateEntry("../evil.txt")
        End Using
        ' ToArray still works after disposing the archive closed the stream.
        Assert.False(Zipper.UnzipFile(stream.ToArray(), dest, "evil.zip"))
        ' ok.txt comes before the bad entry, yet must not exist, so the whole archive is refused
        ' before anything is extracted.
        Assert.False(File.Exists(Path.Combine(dest, "ok.txt")))
        Assert.False(File.Exists(Path.Combine(Root, "evil.txt")))
    End Sub
End Class
