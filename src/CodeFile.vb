Imports System.IO

''' <summary>
''' Reads a whole file into memory at construction, keeps its absolute path and a 24-bit CRC over
''' its bytes, and can write those bytes out to another path. The CRC uses the same width,
''' polynomial and seed as CRC's example. It is computed only once, so later changes to the public
''' mBytes field are not reflected in mCRC.
''' </summary>
<Serializable()> _
Public Class CodeFile
    Const RendalorFileCRCSize As UInt32 = 24
    Const RendalorFileCRCSeed As UInt32 = &H555555
    Const RendalorFileCRCPoly As UInt32 = &H65B

    Const AFUCodeFileVersion As Integer = 1
    ''' <summary>
    ''' Set from the constant at construction and carried along when the object is serialized.
    ''' </summary>
    Private mCodeFileVersion As Integer = AFUCodeFileVersion

    Public mFileName As String
    Public mCRC As UInt32
    Public mBytes() As Byte
    Private mCRCFailed As Boolean = False


    ' Accessors
    Public ReadOnly Property CodeFileVersion() As Integer
        Get
            Return mCodeFileVersion
        End Get
    End Property
    Public ReadOnly Property CRCFailed() As Boolean
        Get
            Return mCRCFailed
        End Get
    End Property
    Public ReadOnly Property ToByteArray() As Byte()
        Get
            Return mBytes
        End Get
    End Property
    Public ReadOnly Property Length() As Integer
        Get
            ' With no bytes the length is 0 rather than an exception.
            If mBytes Is Nothing Then Return 0
            Return mBytes.Length
        End Get
    End Property
    Public ReadOnly Property CRC() As UInt32
        Get
            Return mCRC
        End Get
    End Property
    Public ReadOnly Property FullName() As String
        Get
            Return mFileName
        End Get
    End Property
    Public ReadOnly Property FileName() As String
        Get
            Return IO.Path.GetFileName(mFileName)
        End Get
    End Property
    Public ReadOnly Property FilePath() As String
        Get
            Return IO.Path.GetDirectoryName(mFileName)
        End Get
    End Property

    ' Constructor
    Public Sub New(ByVal filename As String)
        If IO.File.Exists(filename) = False Then Throw New FileNotFoundException(String.Format("{0} is not found.", filename))
        ' The stored path is absolute, so FileName and FilePath come from it however the caller
        ' wrote the file name.
        mFileName = System.IO.Path.GetFullPath(filename)
        mBytes = File.ReadAllBytes(filename)

        'Calculate CRC
        Dim aCrc As New CRC(RendalorFileCRCSize, RendalorFileCRCPoly)
        mCRC = aCrc.GenerateCRC(mBytes, RendalorFileCRCSeed)
        mCRCFailed = False
    End Sub


    Public Sub ToFile(ByVal filename As String)
        ' FileMode.Create replaces any existing file at that path.
        Dim fs As New FileStream(filename, FileMode.Create, FileAccess.Write, FileShare.None)
        fs.Write(ToByteArray, 0, ToByteArray.Length)
        fs.Close()
    End Sub

End Class
