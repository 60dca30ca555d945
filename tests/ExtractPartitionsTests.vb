' Both tests start the built extractpartitions.exe as a user does; they share its result folder, so they stay in one class.
Public Class ExtractPartitionsTests
    Private ReadOnly exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "extractpartitions.exe")
    Private ReadOnly result As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "result")

    Private Function Start(ByVal arguments As String) As Process
        If Directory.Exists(result) Then Directory.Delete(result, True)
        ' The exe path is quoted because the temp folder in the extraction test contains spaces.
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        ' Mono's path mapping is switched on for every path the program opens.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub ExtractWritesEachAlignedBootSectorToTheEndOfTheImage()
        ' A fresh GUID folder keeps runs apart, and its name contains spaces on purpose.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "extract partitions " & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' 16 * 300 + 9 bytes: the scan must stop before comparing bytes past the image.
        Dim image(16 * 300 + 8) As Byte
        For i As Integer = 0 To image.Length - 1
            ' Bytes cycle modulo 251, so content shifted by any sector multiple differs and a
            ' wrong start offset fails the comparison.
            image(i) = CByte(i Mod 251)
        Next
        Dim oemId As Byte() = Text.Encoding.ASCII.GetBytes("MSWIN4.1")
        ' The ID goes at offset 3 of the sectors at &H200 and &H600; &H905 is not at offset 3 of
        ' any 512-byte boundary, so it must be ignored.
        For Each at As Integer In {&H200 + 3, &H600 + 3, &H905}
            oemId.CopyTo(image, at)
        Next
        Dim rom As String = Path.Combine(folder, "rom.bin")
        File.WriteAllBytes(rom, image)

        Dim p As Process = Start("""" & rom & """")
        Assert.True(p.WaitForExit(60000))
        Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
        Assert.Equal(0, p.ExitCode)
        Assert.DoesNotContain("Exception", output)
        ' Sorting makes the order of the file names fixed.
        Dim names As String() = Directory.GetFiles(result).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n).ToArray()
        Assert.Equal({"msdos16bitfat0.bin", "msdos16bitfat1.bin"}, names)
        ' Each output holds everything from its boot sector to the image's end.
        Assert.Equal(image.Skip(&H200).ToArray(), File.ReadAllBytes(Path.Combine(result, names(0))))
        Assert.Equal(image.Skip(&H600).ToArray(), File.ReadAllBytes(Path.Combine(result, names(1))))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub UsageShowsItsBoxAndExitsWithoutAPath()
        Dim p As Process = Start("")
        Try
            ' xdotool waits for the usage box's window and presses Return in it, with timeout
            ' capping the wait at 30 seconds.
            Dim dismiss As Process = Process.Start("timeout", "30 xdotool search --sync --name ""ExtractPartitions by belranix"" key --window %1 Return")
            Assert.True(dismiss.WaitForExit(40000))
            Assert.Equal(0, dismiss.ExitCode)
            Assert.True(p.WaitForExit(30000))
            ' Start deleted the result folder, so its absence shows nothing was extracted.
            Assert.False(Directory.Exists(result))
        Finally
            If Not p.HasExited Then p.Kill()
        End Try
    End Sub
End Class
