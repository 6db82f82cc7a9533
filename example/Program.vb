''' <summary>
''' Main zips the folder given first into the zip path given second and prints the byte count, or
''' Nothing. It then unzips those bytes into the third folder and prints the result.
''' </summary>
Module Program
    Sub Main(args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: dotnet run --project example -- FOLDER ZIPFILE DESTFOLDER")
            Return
        End If
        Dim zipper As New NETZipLib.NETZip
        Dim bytes = zipper.GetZipFile(args(0), args(1))
        Console.WriteLine(If(bytes Is Nothing, "GetZipFile returned Nothing", $"GetZipFile returned {bytes.Length} bytes"))
        ' Only the file name of the zip path is passed on, not its folder.
        Console.WriteLine($"UnzipFile returned {zipper.UnzipFile(bytes, args(2), IO.Path.GetFileName(args(1)))}")
    End Sub
End Module
