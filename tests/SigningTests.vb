''' <summary>
''' Checks the CRC calculator against fixed values, and checks that a signature verifies under the
''' public key alone but fails once the message changes.
''' </summary>
Public Class SigningTests
    ' Both figures come from an independent CRC-24 implementation.
    <Fact>
    Public Sub ComputesCrc24()
        Dim calculator As New CRC(24, &H65B)
        Dim first As UInt32 = calculator.GenerateCRC({&H1, &H25}, &H555555)
        Assert.Equal(&H96D87DUI, first)
        ' Passing the first result as the start value continues the CRC over 37 more bytes.
        Assert.Equal(&H788D5UI, calculator.GenerateCRC(Enumerable.Repeat(CByte(&HF0), 37).ToArray(), first))
    End Sub

    <Fact>
    Public Sub SignsAndVerifies()
        Dim signer As New DSASigning()
        Dim message As Byte() = Text.Encoding.ASCII.GetBytes("firmware image")
        Dim signature As Byte() = signer.SignMessage(message)
        Dim verifier As New DSASigning(signer.PublicKeyXML)
        Assert.True(verifier.VerifyMessage(message, signature))
        message(0) = 0
        Assert.False(verifier.VerifyMessage(message, signature))
    End Sub
End Class
