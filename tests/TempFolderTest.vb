' Gives each test a temp folder for the files it writes, deleted when the test ends.
Public MustInherit Class TempFolderTest
    Implements IDisposable

    Protected ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    Protected Function WriteBytes(ByVal name As String, ByVal bytes As Byte()) As String
        Dim filePath As String = Path.Combine(Folder, name)
        File.WriteAllBytes(filePath, bytes)
        Return filePath
    End Function

    Protected Shared Function Counting(ByVal count As Integer) As Byte()
        Return Enumerable.Range(0, count).Select(Function(i) CByte(i Mod 251)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
