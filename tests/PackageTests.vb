''' <summary>
''' Checks building a Package and loading a CodeFile, its CRC and writing it back. For a missing
''' file, AddCodeFile returns False, but the CodeFile constructor throws.
''' </summary>
Public Class PackageTests
    Inherits TempFolderTest

    <Fact>
    Public Sub BuildsPackage()
        Dim pkg As New Package("SEL-1", "2.1")
        Dim appPath As String = WriteBytes("app.bin", Counting(5))
        Assert.True(pkg.AddCodeFile(appPath))
        Assert.True(pkg.AddCodeFile(New CodeFile(WriteBytes("boot.bin", Counting(3)))))
        Assert.False(pkg.AddCodeFile(Path.Combine(Folder, "missing.bin")))
        Assert.Equal(2, pkg.NumberOfCodeFiles)
        ' The indexer finds a file by its full path in upper case or by its bare name.
        Assert.Equal(5, pkg(appPath.ToUpperInvariant()).Length)
        Assert.Equal(3, pkg("BOOT.BIN").Length)
    End Sub

    <Fact>
    Public Sub LoadsCodeFile()
        Dim code As New CodeFile(WriteBytes("code.bin", {&H1, &H25}))
        Assert.Equal(New Byte() {&H1, &H25}, code.ToByteArray)
        Assert.Equal(2, code.Length)
        ' This is the same value SigningTests computes for these two bytes.
        Assert.Equal(&H96D87DUI, code.CRC)
        Assert.Throws(Of FileNotFoundException)(Function() New CodeFile(Path.Combine(Folder, "none.bin")))
    End Sub

    <Fact>
    Public Sub WritesCodeFile()
        Dim code As New CodeFile(WriteBytes("code.bin", Counting(3000)))
        Dim target As String = Path.Combine(Folder, "new.bin")
        code.ToFile(target)
        Assert.Equal(Counting(3000), File.ReadAllBytes(target))
        Dim shorter As New CodeFile(WriteBytes("short.bin", Counting(2)))
        ' Two bytes written over the 3000-byte file must leave exactly two, so ToFile replaces the
        ' old content.
        shorter.ToFile(target)
        Assert.Equal(Counting(2), File.ReadAllBytes(target))
    End Sub
End Class
