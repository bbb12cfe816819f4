Imports System.Security.Cryptography

Public Class DSASigning
    Public Const DSA_SIGNATURE_LENGTH As Integer = 40

    Private mCSPParams As CspParameters
    Private mDSA As DSACryptoServiceProvider
    Private mPrivateKey As String
    Private mPublicKey As String

    Public ReadOnly Property PrivateKeyXML() As String
        Get
            Return mPrivateKey
        End Get
    End Property

    Public ReadOnly Property PublicKeyXML() As String
        Get
            Return mPublicKey
        End Get
    End Property


    Sub New()
        ' This version will generate its own Public/Private key
        mCSPParams = New CspParameters
        mCSPParams.ProviderType = 13
        mCSPParams.KeyNumber = KeyNumber.Signature
        mDSA = New DSACryptoServiceProvider(1024, mCSPParams)
        mPrivateKey = mDSA.ToXmlString(True)
        mPublicKey = mDSA.ToXmlString(False)
    End Sub


    Sub New(ByVal PublicPrivateKeyXML As String)
        ' This version will load a pre-generated private key for signing
        ' -or- a valid public key for verification
        mDSA = New DSACryptoServiceProvider
        mDSA.FromXmlString(PublicPrivateKeyXML)
    End Sub


    Function SignMessage(ByVal Message() As Byte) As Byte()
        Dim HashOfMessage() As Byte
        Dim SHA1 As SHA1

        Dim DSASignFormat As New DSASignatureFormatter(mDSA)
        DSASignFormat.SetHashAlgorithm("SHA1")

        ' Create a SHA1 hash of the message
        SHA1 = New SHA1CryptoServiceProvider
        HashOfMessage = SHA1.ComputeHash(Message)

        ' Derive the Signature information
        Dim SignatureBytes() As Byte
        SignatureBytes = DSASignFormat.CreateSignature(HashOfMessage)

        Return SignatureBytes
    End Function

    Function VerifyMessage(ByVal Message() As Byte, ByVal Signature() As Byte) As Boolean
        ' Verify the Message integrity based on its signature byte array
        Dim HashOfMessage() As Byte
        Dim SHA1 As SHA1

        Dim DSADeformatter As New DSASignatureDeformatter(mDSA)
        DSADeformatter.SetHashAlgorithm("SHA1")


        SHA1 = New SHA1CryptoServiceProvider
        HashOfMessage = SHA1.ComputeHash(Message)


        Dim VerifyOK As Boolean

        VerifyOK = DSADeformatter.VerifySignature(HashOfMessage, Signature)

        Return VerifyOK
    End Function

End Class
