''' <summary>
''' Checks that ReadUpdateFile accepts only files written the way a signing tool writes them and
''' signed with the key the Loader was built with, and that it returns a distinct StatusCode for
''' each kind of failure. WriteUpdateFile and WriteCompressed produce the good and broken files, and
''' ForeignObject records whether reading ran an unexpected type's deserialisation.
''' </summary>
Public Class LoaderTests
    Inherits TempFolderTest

    ' The publisher's key: the Loaders below trust its public half.
    Private ReadOnly Publisher As New DSASigning()

    ' Writes an update file as a signing tool would: the package's BinaryFormatter bytes signed, the structure gzip-compressed.
    Private Function WriteUpdateFile(ByVal name As String, ByVal version As Version, Optional ByVal changeAfterSigning As Boolean = False, Optional ByVal signer As DSASigning = Nothing) As String
        Dim pkg As New Package("SEL-1", "2.1")
        pkg.AddCodeFile(WriteBytes("app.bin", Counting(3000)))
        If signer Is Nothing Then signer = Publisher
        Dim packageBytes As New MemoryStream
        Call New BinaryFormatter().Serialize(packageBytes, pkg)
        Dim afu As New AFUFileStructure With {.PublicKey = signer.PublicKeyXML, .Signature = signer.SignMessage(packageBytes.ToArray()), .AFUPackage = pkg, .Version = version}
        ' afu refers to this same pkg object, so the addition is serialised into the file, while
        ' the signature still covers the bytes without it.
        If changeAfterSigning Then pkg.AddCodeFile(WriteBytes("extra.bin", Counting(10)))
        Return WriteCompressed(name, afu)
    End Function

    Private Function WriteCompressed(ByVal name As String, ByVal content As Object) As String
        Dim filePath As String = Path.Combine(Folder, name)
        Using gz As New GZipStream(File.Create(filePath), CompressionMode.Compress)
            Call New BinaryFormatter().Serialize(gz, content)
        End Using
        Return filePath
    End Function

    <Fact>
    Public Sub ReadsSignedUpdateFile()
        Dim reader As New Loader(Publisher.PublicKeyXML)
        Assert.Equal(Loader.StatusCode.Success, reader.ReadUpdateFile(WriteUpdateFile("good.afu", Loader.AssemblyVersion())))
        Assert.Equal("SEL-1", reader.Package.Model)
        Assert.Equal(3000, reader.Package.CodeFiles.Values.Single().Length)
        Assert.Equal(Loader.AssemblyVersion(), reader.AFUFileVersion)
        Assert.Contains("<DSAKeyValue>", reader.PublicKey)
    End Sub

    <Fact>
    Public Sub ReportsBadUpdateFiles()
        Dim reader As New Loader(Publisher.PublicKeyXML)
        Assert.Equal(Loader.StatusCode.File_Not_Found, reader.ReadUpdateFile(Path.Combine(Folder, "none.afu")))
        ' A valid gzip stream holding a string rather than an AFUFileStructure.
        Assert.Equal(Loader.StatusCode.File_Invalid, reader.ReadUpdateFile(WriteCompressed("other.afu", "not an update")))
        Dim plain As String = WriteBytes("plain.afu", Counting(3000))
        Assert.Equal(Loader.StatusCode.File_Invalid, reader.ReadUpdateFile(plain))
        ' An uncompressed file is rejected and left on disk unchanged.
        Assert.Equal(3000, File.ReadAllBytes(plain).Length)
        Assert.Equal(Loader.StatusCode.File_Invalid, reader.ReadUpdateFile(WriteCompressed("foreign.afu", New ForeignObject)))
        ' Built stays False, so the foreign type is refused before its OnDeserialized callback
        ' runs. Because Built is Shared, no other test may set it.
        Assert.False(ForeignObject.Built)
        Assert.Equal(Loader.StatusCode.File_Incompatible, reader.ReadUpdateFile(WriteUpdateFile("old.afu", New Version(0, 9))))
        Assert.Equal(Loader.StatusCode.InvalidSignature, reader.ReadUpdateFile(WriteUpdateFile("changed.afu", Loader.AssemblyVersion(), True)))
        ' The file is signed consistently by a fresh key whose public half it carries, yet it is
        ' rejected: the Loader checks only against the key it was given, not the one in the file.
        Assert.Equal(Loader.StatusCode.InvalidSignature, reader.ReadUpdateFile(WriteUpdateFile("other-key.afu", Loader.AssemblyVersion(), False, New DSASigning())))
        ' A Loader made without a key accepts no signature, even on a file the publisher signed.
        Assert.Equal(Loader.StatusCode.InvalidSignature, New Loader().ReadUpdateFile(WriteUpdateFile("no-key.afu", Loader.AssemblyVersion())))
    End Sub

    ' A serialisable type that no update file holds; it notes when it is deserialised.
    <Serializable>
    Private Class ForeignObject
        Public Shared Built As Boolean

        <Runtime.Serialization.OnDeserialized>
        Private Sub OnDeserialized(ByVal context As Runtime.Serialization.StreamingContext)
            Built = True
        End Sub
    End Class
End Class
