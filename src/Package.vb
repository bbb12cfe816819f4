''' <summary>
''' Serializable bundle of CodeFile objects tagged with a model and a version string, plus the local
''' time, Windows account name and host name captured at construction. Files sit in a dictionary
''' whose keys ignore case and are reached through CodeFiles, ContainsFile or the default property.
''' The two AddCodeFile overloads key entries differently: the path overload uses the string as
''' passed, and the CodeFile overload uses the name without its directory.
''' </summary>
<Serializable()> _
Public Class Package
    Private Const PackageFileVersion As Integer = 1

    Private mPackageVersion As Integer = PackageFileVersion
    Private mModel As String
    Private mVersion As String
    Private mCreationDate As DateTime
    Private mUserName As String
    Private mComputerName As String
    Private mCodeFiles As Dictionary(Of String, CodeFile)

    Public ReadOnly Property CodeFiles() As Dictionary(Of String, CodeFile)
        Get
            Return mCodeFiles
        End Get
    End Property
    Default Public ReadOnly Property CodeFile(ByVal filename As String) As CodeFile
        Get
            ' A missing key yields Nothing instead of a KeyNotFoundException.
            If mCodeFiles.ContainsKey(filename) Then Return mCodeFiles.Item(filename)
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ContainsFile(ByVal filename As String) As Boolean
        Get
            Return mCodeFiles.ContainsKey(filename)
        End Get
    End Property
    Public ReadOnly Property PackageVersion() As Integer
        Get
            Return mPackageVersion
        End Get
    End Property
    Public ReadOnly Property Model() As String
        Get
            Return mModel
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return mVersion
        End Get
    End Property
    Public ReadOnly Property CreationDate() As DateTime
        Get
            Return mCreationDate
        End Get
    End Property
    Public ReadOnly Property UserName() As String
        Get
            Return mUserName
        End Get
    End Property
    Public ReadOnly Property ComputerName() As String
        Get
            Return mComputerName
        End Get
    End Property
    Public ReadOnly Property NumberOfCodeFiles() As Integer
        Get
            If mCodeFiles Is Nothing Then
                Return 0
            Else
                Return mCodeFiles.Count
            End If
        End Get
    End Property

    ' ===== Public functions ===== '
    Public Sub New(ByVal Model As String, ByVal Version As String)
        mModel = Model
        mVersion = Version
        mCreationDate = DateTime.Now
        mUserName = System.Security.Principal.WindowsIdentity.GetCurrent.Name
        mComputerName = System.Net.Dns.GetHostName()
        ' Keys compare ignoring case under the current culture, so "A.BIN" and "a.bin" are one
        ' key.
        mCodeFiles = New Dictionary(Of String, CodeFile)(System.StringComparer.CurrentCultureIgnoreCase)
    End Sub
    Public Function AddCodeFile(ByVal filename As String) As Boolean
        If System.IO.File.Exists(filename) Then
            ' File exists, let's add it to the list
            mCodeFiles.Add(filename, New CodeFile(filename))
        Else
            ' Couldn't find specified file
            Return False
        End If

        Return True
    End Function
    Public Function AddCodeFile(ByVal file As CodeFile) As Boolean
        ' Keying on the bare file name means two files with the same name in different folders
        ' collide here, and Add throws.
        mCodeFiles.Add(file.FileName, file)
        Return True
    End Function
    ' ===== End Public functions ===== '

End Class
