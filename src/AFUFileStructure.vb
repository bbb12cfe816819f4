''' <summary>
''' Serializable record that bundles a Package with a public key string, signature bytes and a
''' System.Version kept in a private field behind IAFUVersion.
''' </summary>
<Serializable()> Public Class AFUFileStructure
    Implements IAFUVersion
    Public PublicKey As String
    Public Signature As Byte()

    Public AFUPackage As Package
    Private mVersion As System.Version

    Public Property Version() As System.Version Implements IAFUVersion.Version
        Get
            Return mVersion
        End Get
        Set(ByVal value As System.Version)
            mVersion = value
        End Set
    End Property
End Class
