' Each test starts the built Krypternet.exe under mono in a fresh temporary folder,
' types commands on its standard input and reads what it printed and the files it made.
Public Class KrypterTests
    Implements IDisposable

    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private EndOfInput As Boolean

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Function InFolder(name As String) As String
        Return IO.Path.Combine(Folder, name)
    End Function

    Private Function Run(arguments As String, ParamArray typed() As String) As String
        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Krypternet.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments) With {
            .WorkingDirectory = Folder, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEndAsync()
            p.StandardInput.Write(String.Join(vbLf, typed) & vbLf)
            If EndOfInput Then p.StandardInput.Close() Else p.StandardInput.Flush() ' left open: a run that misses exit waits on input
            Dim exited = p.WaitForExit(20000)
            If Not exited Then p.Kill()
            Assert.True(exited, "Krypternet did not end: " & output.Result)
            Return output.Result
        End Using
    End Function

    Private Shared Function Count(text As String, part As String) As Integer
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

    Private Shared Function AllBytes() As Byte()
        Return Enumerable.Range(0, 512).Select(Function(i) CByte(i Mod 256)).ToArray()
    End Function

    <Fact>
    Public Sub TypedHelpDirUnknownAndQuit()
        IO.File.WriteAllText(InFolder("a.txt"), "12345")
        Dim output = Run("", "?", "dir", "bogus", "quit", "never", "exit")
        Assert.Contains("Welcome in Krypter.net", output)
        Assert.Contains("No file has selected! ? -> list of commands.", output)
        Assert.Contains("   Krypt [filename]   - to Krypt a file", output)
        Assert.Contains("   quit/exit          - exit Krypter.", output)
        Assert.Matches("a\.txt {35} - \S+ 5 bytes", output)
        Assert.Contains("Invalid command: bogus try ?", output)
        Assert.DoesNotContain("never", output)
    End Sub

    <Fact>
    Public Sub TypedKryptThenDeKryptGivesTheFileBack()
        Dim original = AllBytes()
        IO.File.WriteAllBytes(InFolder("a.txt"), original)
        Run("", "Krypt a.txt", "exit")
        Dim krypted = IO.File.ReadAllBytes(InFolder("a.txt.Kry"))
        Assert.Equal(original.Length, krypted.Length)
        Assert.NotEqual(original, krypted)
        Dim key = IO.File.ReadAllText(InFolder("a.txt.Kry.Key"))
        Assert.Matches("^\d{768}$", key)
        Dim values = Enumerable.Range(0, 256).Select(Function(i) CInt(key.Substring(3 * i, 3))).OrderBy(Function(v) v)
        Assert.Equal(Enumerable.Range(0, 256), values)
        Assert.False(IO.File.Exists(InFolder("Chiave.key")))

        IO.File.Delete(InFolder("a.txt"))
        Dim output = Run("", "DeKrypt a.txt.Kry", "DeKrypt a.txt", "exit")
        Assert.Equal(original, IO.File.ReadAllBytes(InFolder("a.txt")))
        Assert.Contains("File not Krypted or not Kry ext.", output)
        Assert.False(IO.File.Exists(InFolder("a")))

        IO.File.WriteAllText(InFolder("a.txt"), "kept")
        IO.File.Delete(InFolder("a.txt.Kry.Key"))
        Assert.Contains("Error", Run("", "DeKrypt a.txt.Kry", "exit"))
        Assert.Equal("kept", IO.File.ReadAllText(InFolder("a.txt")))
    End Sub

    <Fact>
    Public Sub TypedKryptAgainAfterDeKryptAndAfterRefusal()
        IO.File.WriteAllBytes(InFolder("a.txt"), AllBytes())
        IO.File.WriteAllText(InFolder("n.txt"), "not krypted")
        Dim output = Run("", "Krypt a.txt", "DeKrypt a.txt.Kry", "Krypt a.txt", "DeKrypt n.txt", "Krypt n.txt", "exit")
        Assert.DoesNotContain("Error", output)
        IO.File.Delete(InFolder("a.txt"))
        IO.File.Delete(InFolder("n.txt"))
        Run("", "DeKrypt a.txt.Kry", "DeKrypt n.txt.Kry", "exit")
        Assert.Equal(AllBytes(), IO.File.ReadAllBytes(InFolder("a.txt")))
        Assert.Equal("not krypted", IO.File.ReadAllText(InFolder("n.txt")))
    End Sub

    <Fact>
    Public Sub CommandLineAsksEachFile()
        IO.File.WriteAllText(InFolder("c file.txt"), "first file")
        IO.File.WriteAllBytes(InFolder("d.bin"), AllBytes())
        Run("""c file.txt"" d.bin", "K", "k", "exit")
        Assert.NotEqual("first file", IO.File.ReadAllText(InFolder("c file.txt.Kry")))
        Assert.NotEqual(AllBytes(), IO.File.ReadAllBytes(InFolder("d.bin.Kry")))
        IO.File.Delete(InFolder("c file.txt"))
        IO.File.Delete(InFolder("d.bin"))
        Run("""c file.txt.Kry"" d.bin.Kry", "D", "d", "exit")
        Assert.Equal("first file", IO.File.ReadAllText(InFolder("c file.txt")))
        Assert.Equal(AllBytes(), IO.File.ReadAllBytes(InFolder("d.bin")))
    End Sub

    <Fact>
    Public Sub CommandLineAllKryptAndAllDeKryptAskOnce()
        Dim names = {"e.txt", "f.txt", "g.bin"}
        For Each name In names
            IO.File.WriteAllText(InFolder(name), "content of " & name)
        Next
        Dim output = Run(String.Join(" ", names), "AK", "dir", "exit")
        Assert.Equal(1, Count(output, "Select [K]"))
        Assert.Contains("Path: ", output)
        For Each name In names
            Assert.NotEqual("content of " & name, IO.File.ReadAllText(InFolder(name & ".Kry")))
            IO.File.Delete(InFolder(name))
        Next
        output = Run(String.Join(".Kry ", names) & ".Kry", "ad", "exit")
        Assert.Equal(1, Count(output, "Select [K]"))
        For Each name In names
            Assert.Equal("content of " & name, IO.File.ReadAllText(InFolder(name)))
        Next
    End Sub

    <Fact>
    Public Sub EndOfInputEndsPromptAndQuestion()
        IO.File.WriteAllText(InFolder("h.txt"), "h")
        EndOfInput = True
        Assert.Contains("Path: ", Run("", "dir"))
        Run("h.txt h.txt.Kry", "K")
        Assert.True(IO.File.Exists(InFolder("h.txt.Kry")))
    End Sub
End Class
