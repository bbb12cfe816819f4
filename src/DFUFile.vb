Imports System.Runtime.InteropServices
Imports System.IO

''' <summary>
''' Reads a DFU file header from a path or a byte array, and both constructors end in Load. Load
''' marshals the first 100 bytes into fileHeader, then rereads from offset 0 the number of bytes
''' given by the header's len field into VendorSpecific. Load closes the reader and its stream, so
''' the object keeps only the parsed header and that byte copy.
''' </summary>
Public Class DFUFile
    Public Enum HeaderLengths
        ''' <summary>
        ''' Char counts of the fixed id and desc arrays, used as SizeConst when marshaling
        ''' fileHeader.
        ''' </summary>
        id = 8
        desc = 64
    End Enum
    Public Enum HeaderVersionLengths
        ''' <summary>
        ''' Header sizes in bytes; only Version1 is read here, matching the 100-byte fileHeader
        ''' layout.
        ''' </summary>
        Version1 = 100
        Version2 = 968
        Version3 = 1224
    End Enum

    Private mfilename As String
    Private mHeader As fileHeader
    Private mVendorSpecific As Byte()

    Sub New(ByVal Filename As String)
        If File.Exists(Filename) Then
            mfilename = Filename
            LoadFile()
        Else
            Throw New FileNotFoundException(String.Format("The file '{0}' can not be found.", Filename))
        End If
    End Sub

    Sub New(ByVal byteArray() As Byte)
        Dim MemStream As New MemoryStream(byteArray)
        Dim br As New BinaryReader(MemStream)
        Load(br)
    End Sub


    Public ReadOnly Property file_id() As String
        Get
            ' The 8-char array becomes an 8-character string with nothing trimmed.
            Return New String(mHeader.id)
        End Get
    End Property

    Public ReadOnly Property file_desc() As String
        Get
            Return New String(mHeader.desc)
        End Get
    End Property

    Public ReadOnly Property VendorSpecific() As Byte()
        Get
            Return mVendorSpecific
        End Get
    End Property

    Private Sub LoadFile()
        Dim fs As FileStream = File.Open(mfilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim br As New BinaryReader(fs)

        Try
            Load(br)
        Finally
            fs.Close()
        End Try
    End Sub

    Private Sub Load(ByVal br As BinaryReader)
        LoadHeader(br)

        Select Case mHeader.version
            Case 1
            Case 2
            Case 3
        End Select

        GetVendorSpecificBytes(br)

        ' Closing the reader also closes its stream; for a file, the later fs.Close in LoadFile on
        ' that same stream has no further effect.
        br.Close()
    End Sub

    Private Sub GetVendorSpecificBytes(ByVal br As BinaryReader)
        ' Because the stream is rewound, the vendor-specific bytes start at offset 0 and include
        ' the header; a shorter stream yields fewer than len bytes.
        br.BaseStream.Position = 0

        mVendorSpecific = br.ReadBytes(mHeader.len)
    End Sub

    Private Sub LoadHeader(ByVal br As BinaryReader)
        br.BaseStream.Position = 0
        ' If the input holds fewer than 100 bytes, this array is shorter and the Marshal.Copy
        ' below throws.
        Dim header_buff() As Byte = br.ReadBytes(HeaderVersionLengths.Version1)
        Dim pheader_buff As IntPtr

        mHeader = New fileHeader()
        mHeader.id = New Char(7) {}
        mHeader.desc = New Char(63) {}

        ' Unmanaged scratch buffer of header size, freed in Finally even when copying or
        ' marshaling throws.
        pheader_buff = Marshal.AllocHGlobal(HeaderVersionLengths.Version1)
        Try
            Marshal.Copy(header_buff, 0, pheader_buff, HeaderVersionLengths.Version1)

            mHeader = CType(Marshal.PtrToStructure(pheader_buff, GetType(fileHeader)), fileHeader)
        Finally
            Marshal.FreeHGlobal(pheader_buff)
        End Try
    End Sub

#Region "Structure Definitions"
    ''' <summary>
    ''' Pack 1 removes alignment padding; with one byte per Char, the trailing numbers are running
    ''' byte offsets that end at 100.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure fileHeader
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=HeaderLengths.id)> Public id() As Char        ' 8
        Public version As UInt16                  ' 10
        Public len As UInt32                     ' 14
        Public hdr_len As UInt16                 ' 16
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=HeaderLengths.desc)> Public desc() As Char ' 80
        Public stack_len As UInt32               ' 84
        Public application_len As UInt32         ' 88
        Public pskey_len As UInt32               ' 92
        Public stack_pskey_len As UInt32         ' 96
        Public applicaton_pskey_len As UInt32    ' 100
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure stack
        Public bc As ULong
        Public fg As ULong
        Public len As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure application
        Public vm As UInt16
        Public ts As ULong
        Public len As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure pskey
        Public bc As ULong
        Public len As UInt32
        Public stack_pskey_len As UInt32
        Public application_pskey_len As UInt32
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure fs
        Public len As UInt32
        Public a As UInt16
        Public vm As UInt16
        Public ts As ULong

    End Structure
#End Region

End Class
