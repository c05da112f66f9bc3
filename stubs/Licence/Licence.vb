' Stand-in for the COM licensing component that getBlowFishValue creates by ProgID, which can't be
' had here. It holds no key of its own: the key is keyTag's UTF-8 bytes, so an empty keyTag fails.
' Blowfish in ECB mode with PKCS7 padding, handed on to BouncyCastle; the ciphertext is Base64.
Imports System.Runtime.InteropServices
Imports System.Text
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters

<ProgId("Ray_SubscribSOLBENIA.clsLicence")>
Public Class clsLicence
    Public Function EncryptStrToBlowFish(ByVal encStr As String, ByVal keyTag As String) As String
        Return Convert.ToBase64String(BlowFish(True, Encoding.UTF8.GetBytes(encStr), keyTag))
    End Function

    Public Function DecryptBlowFishToString(ByVal encStr As String, ByVal keyTag As String) As String
        Return Encoding.UTF8.GetString(BlowFish(False, Convert.FromBase64String(encStr), keyTag))
    End Function

    Private Function BlowFish(ByVal forEncryption As Boolean, ByVal input As Byte(), ByVal keyTag As String) As Byte()
        Dim cipher As New PaddedBufferedBlockCipher(New EcbBlockCipher(New BlowfishEngine()), New Pkcs7Padding())
        cipher.Init(forEncryption, New KeyParameter(Encoding.UTF8.GetBytes(keyTag)))
        Return cipher.DoFinal(input)
    End Function
End Class
