' Builds a signed update file from code files, then reads it back and verifies it.
' Usage: Example.exe OUTPUT.afu MODEL VERSION FILE...
Module Example
    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: Example.exe OUTPUT.afu MODEL VERSION FILE...")
            Return 2
        End If

        Dim pkg As New Package(args(1), args(2))
        For Each name As String In args.Skip(3)
            If Not pkg.AddCodeFile(name) Then Console.WriteLine("Not found, left out: {0}", name)
        Next

        ' Sign the package's BinaryFormatter bytes, then write the whole structure gzip-compressed.
        Dim signer As New DSASigning()
        Dim formatter As New BinaryFormatter
        Dim packageBytes As New MemoryStream
        formatter.Serialize(packageBytes, pkg)
        Dim afu As New AFUFileStructure With {.PublicKey = signer.PublicKeyXML, .Signature = signer.SignMessage(packageBytes.ToArray()), .AFUPackage = pkg, .Version = Loader.AssemblyVersion()}
        Using gz As New GZipStream(File.Create(args(0)), CompressionMode.Compress)
            formatter.Serialize(gz, afu)
        End Using

        Dim reader As New Loader(signer.PublicKeyXML) With {.Verbose = True}
        Dim status As Loader.StatusCode = reader.ReadUpdateFile(args(0))
        Console.WriteLine("Status: {0}", status)
        If status <> Loader.StatusCode.Success Then Return 1

        Console.WriteLine("Model: {0}  Version: {1}", reader.Package.Model, reader.Package.Version)
        For Each code As CodeFile In reader.Package.CodeFiles.Values
            Console.WriteLine("  {0}  {1} bytes  CRC {2:X6}", code.FileName, code.Length, code.CRC)
        Next
        Return 0
    End Function
End Module
