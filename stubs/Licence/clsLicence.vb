' Stand-in for the licence component's COM class Ray_SubscribSOLBENIA.clsLicence, of which the library uses only
' EncryptStrToBlowFish and DecryptBlowFishToString: Blowfish (BouncyCastle) with a key of this stand-in's own,
' Base64 text out and in. It checks no licence.
Namespace Ray_SubscribSOLBENIA
    Public Class clsLicence
        Private Function Blowfish(ByVal forEncryption As Boolean, ByVal data As Byte()) As Byte()
            Dim cipher As New Org.BouncyCastle.Crypto.Paddings.PaddedBufferedBlockCipher(New Org.BouncyCastle.Crypto.Modes.EcbBlockCipher(New Org.BouncyCastle.Crypto.Engines.BlowfishEngine()))
            cipher.Init(forEncryption, New Org.BouncyCastle.Crypto.Parameters.KeyParameter(System.Text.Encoding.UTF8.GetBytes("notify stand-in key")))
            Return cipher.DoFinal(data)
        End Function

        Public Function EncryptStrToBlowFish(ByVal text As String) As String
            Return Convert.ToBase64String(Blowfish(True, System.Text.Encoding.UTF8.GetBytes(text)))
        End Function

        Public Function DecryptBlowFishToString(ByVal text As String) As String
            Return System.Text.Encoding.UTF8.GetString(Blowfish(False, Convert.FromBase64String(text)))
        End Function
    End Class
End Namespace
