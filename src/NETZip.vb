' Packs a folder into a zip file on disk and returns its bytes, or writes given zip bytes to disk
' and extracts them into a folder, both through SharpZipLib's FastZip. Any exception comes back as
' Nothing or False. Before extracting, the unzip path checks that the archive's own path and every
' entry name resolve within the destination folder.
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Public Class NETZip
    Public Function GetZipFile(ByVal FolderPath As String, ByVal ZipFileFullPath As String) As Byte()
        Try
            Dim fz As New FastZip
            ' True makes FastZip recurse into subfolders of FolderPath.
            fz.CreateZip(ZipFileFullPath, FolderPath, True, "")
            Dim sOut As FileStream
            Dim zp As New FileInfo(ZipFileFullPath)
            If zp.Exists Then
                sOut = File.Open(ZipFileFullPath, FileMode.Open, FileAccess.Read)
                ' VB array bounds give the upper index, so Length - 1 yields exactly Length bytes.
                Dim bBuffer(sOut.Length - 1) As Byte
                sOut.Read(bBuffer, 0, sOut.Length)
                sOut.Close()
                Return bBuffer
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function UnzipFile(ByVal FileContent() As Byte, ByVal DestFolder As String, ByVal ZipFileName As String) As Boolean
        Try
            Dim SourceFileStream As FileStream = Nothing
            Dim FastZipObj As New FastZip
            ' The trailing separator lets later DestFolder & ZipFileName concatenations form a
            ' path inside the folder.
            If Not DestFolder.EndsWith(Path.DirectorySeparatorChar) Then
                DestFolder = DestFolder & Path.DirectorySeparatorChar
            End If
            If Not Directory.Exists(DestFolder) Then
                Directory.CreateDirectory(DestFolder)
            End If
            ' Rejects a ZipFileName such as "..\x.zip" that would resolve outside DestFolder.
            If Not IsInsideFolder(DestFolder, DestFolder & ZipFileName) Then
                Return False
            End If
            If File.Exists(DestFolder & ZipFileName) Then
                File.Delete(DestFolder & ZipFileName)
            End If
            SourceFileStream = File.Create(DestFolder & ZipFileName)
            SourceFileStream.Write(FileContent, 0, FileContent.Length)
            SourceFileStream.Flush()
            SourceFileStream.Close()
            ' The archive is closed in Finally so its file handle is released before ExtractZip
            ' reopens the same file.
            Dim zf As New ZipFile(DestFolder & ZipFileName)
            Try
                For Each entry As ZipEntry In zf
                    If Not EntryStaysInside(entry.Name) Then
                        Return False
                    End If
                Next
            Finally
                zf.Close()
            End Try
            ' Overwrite.Always replaces existing files without a confirmation callback.
            FastZipObj.ExtractZip(DestFolder & ZipFileName, DestFolder, FastZip.Overwrite.Always, Nothing, "", "", False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Shared Function IsInsideFolder(ByVal BaseFolder As String, ByVal CandidatePath As String) As Boolean
        Dim baseFull As String = Path.GetFullPath(BaseFolder)
        ' Without the trailing separator, "C:\data2\x" would match base "C:\data"; the comparison
        ' ignores case.
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFull = baseFull & Path.DirectorySeparatorChar
        End If
        Dim candidateFull As String = Path.GetFullPath(CandidatePath)
        Return candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function
    Private Shared Function EntryStaysInside(ByVal EntryName As String) As Boolean
        Dim depth As Integer = 0
        ' Tracks depth below the entry's root: "a/../../b" goes 1, 0, -1 and is rejected, while
        ' "./a/../b" never drops below zero.
        For Each part As String In EntryName.Split(New Char() {"/"c, "\"c})
            If part = ".." Then
                depth -= 1
                If depth < 0 Then
                    Return False
                End If
            ElseIf part <> "" AndAlso part <> "." Then
                depth += 1
            End If
        Next
        Return True
    End Function
End Class
