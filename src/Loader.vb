Imports System.IO


Public Class Loader
    Public Enum StatusCode
        Success
        File_Not_Found
        File_Invalid
        File_Incompatible
        Data_Corrupt
        File_Failed_CRC
        Missing_Files
        InvalidSignature
    End Enum

    Private mVerbose As Boolean = False

    ' Main structure holding the AFU file
    Private mAFUFile As AFUFileStructure

    ' The signer's public key (DSA XML) that the caller trusts; a package is verified with it, not with the key in the file
    Private mTrustedPublicKey As String

    Public Shared Function AssemblyVersion() As Version
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
    End Function

    ' ===== Constructors ===== '
    Public Sub New()
    End Sub
    Public Sub New(ByVal TrustedPublicKey As String)
        mTrustedPublicKey = TrustedPublicKey
    End Sub
    ' ===== End Constructors ===== '

    ' ===== Accessor for Verbose property ===== '
    Public Property Verbose() As Boolean
        Get
            Return mVerbose
        End Get
        Set(ByVal value As Boolean)
            mVerbose = value
        End Set
    End Property
    ' ===== End Accessor for Verbose property ===== '

    ' ====== Public Accessors ===== '
    Public ReadOnly Property Package() As Package
        Get
            Return mAFUFile.AFUPackage
        End Get
    End Property
    Public ReadOnly Property AFUFileVersion() As Version
        Get
            Return mAFUFile.Version
        End Get
    End Property
    Public ReadOnly Property PublicKey() As String
        Get
            Return mAFUFile.PublicKey
        End Get
    End Property
    ' ====== End Public Accessors ===== '

    Public Function ReadUpdateFile(ByVal filename As String) As StatusCode
        Dim ms As MemoryStream
        Dim status As StatusCode = StatusCode.Success
        Dim Compatible As Boolean

        If File.Exists(filename) = False Then Return StatusCode.File_Not_Found

        ms = ReadCompressedAFUFile(filename)
        status = CheckAFUVersion(ms, mAFUFile, Compatible) 'get the AFUFile as a version-independent mAFUFile

        If status <> StatusCode.Success Then
            Return status
        End If

        If Compatible Then
            ' Check the signature of the package
            Dim SignatureValid As Boolean = False

            ' Perform signature verification.
            ms = New MemoryStream()
            Dim serialiser As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            serialiser.Serialize(ms, mAFUFile.AFUPackage)

            If mTrustedPublicKey Is Nothing Then Return StatusCode.InvalidSignature
            Dim Validator As New DSASigning(mTrustedPublicKey)
            SignatureValid = Validator.VerifyMessage(ms.ToArray(), mAFUFile.Signature)

            If (Verbose) Then Console.WriteLine("Buffer Signature: {0}", IIf(SignatureValid = True, "Valid", "Invalid!"))

            If SignatureValid Then
                Return StatusCode.Success
            Else
                Return StatusCode.InvalidSignature
            End If
        Else
            Return StatusCode.File_Incompatible
        End If


    End Function

    Private Function CheckAFUVersion(ByVal ms As System.IO.MemoryStream, ByRef AFUFile As AFUFileStructure, ByRef Compatible As Boolean) As StatusCode

        Dim AFUVersionObject As Object = Nothing
        Dim AFUVersion As IAFUVersion = Nothing
        ' first, try to load an IAFUVersion, to see what the version is.
        Dim status As StatusCode = DeserialiseAFUFile(ms, AFUVersionObject)
        If status = StatusCode.Success Then
            Try
                AFUVersion = DirectCast(AFUVersionObject, IAFUVersion)
            Catch ex As Exception
                Return StatusCode.File_Invalid
            End Try

            Compatible = False
            If (Not AFUVersion Is Nothing) AndAlso (AFUVersion.Version.CompareTo(AssemblyVersion()) = 0) Then
                ' version is compatible.  Continue to deserialise the AFU file format.
                Compatible = True
            End If

            ' Version might not be compatible. We'll try loading it anyway.
            Try
                AFUFile = DirectCast(AFUVersionObject, AFUFileStructure)
            Catch ex As Exception
                Return StatusCode.File_Invalid
            End Try
        End If
        Return status
    End Function

    Private Function DeserialiseAFUFile(ByVal ms As System.IO.MemoryStream, ByRef AFUFile As Object) As StatusCode
        Try
            Dim deserialiser As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter With {.Binder = New AFUFileBinder}
            AFUFile = deserialiser.Deserialize(ms)

        Catch ex As Exception
            Return StatusCode.File_Invalid
        End Try

        Return StatusCode.Success
    End Function

    Private Function ReadCompressedAFUFile(ByVal filename As String) As MemoryStream
        Dim FS As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.None)

        Dim DS As New Compression.GZipStream(FS, Compression.CompressionMode.Decompress)

        ' Read all bytes
        Dim buff(&HFFF) As Byte
        Dim bytes As Integer
        Dim MS As New MemoryStream


        Do
            Try
                bytes = DS.Read(buff, 0, &H1000)
            Catch ex As Exception When TypeOf ex Is System.IO.InvalidDataException OrElse TypeOf ex Is System.IO.IOException
                'data is not compressed (Mono says so with an IOException), or can't be read - this is bad
                DS.Close()
                Return Nothing
            End Try
            If bytes = 0 Then Exit Do

            MS.Write(buff, 0, bytes)
        Loop
        MS.Flush()
        DS.Close()
        FS.Close()

        MS.Position = 0
        Return MS
    End Function

    ' Lets the BinaryFormatter build only what an update file holds, as it runs before the signature can be checked:
    ' this library's own types and the framework types that a Package's code file dictionary is made of.
    Private Class AFUFileBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        Private Shared ReadOnly FrameworkTypes As Type() = {GetType(Version), GetType(Dictionary(Of String, CodeFile)), GetType(KeyValuePair(Of String, CodeFile)),
            StringComparer.CurrentCultureIgnoreCase.GetType(), GetType(Globalization.CompareInfo), GetType(Globalization.CompareOptions), GetType(Globalization.SortVersion), GetType(Guid)}

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim found As Type = Type.GetType(typeName & ", " & assemblyName)
            If found IsNot Nothing AndAlso (found.Assembly Is GetType(Loader).Assembly OrElse FrameworkTypes.Contains(found)) Then Return found
            Throw New System.Runtime.Serialization.SerializationException(String.Format("An update file can not hold a {0}.", typeName))
        End Function
    End Class

End Class
