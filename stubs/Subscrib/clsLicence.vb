' Stand-in for the outside licence component's two COM classes, which CreateObject finds by ProgId.

Namespace Ray_SubscribSOLBENIA
    ' Its encryption helper: Blowfish under a key of this stand-in's own, the ciphertext as hex text.
    <ProgId("Ray_SubscribSOLBENIA.clsLicence")>
    Public Class clsLicence
        Private Shared ReadOnly key As Byte() = Text.Encoding.UTF8.GetBytes("stand-in key")

        Private Function Blowfish(ByVal encrypt As Boolean, ByVal data As Byte()) As Byte()
            Dim cipher As New PaddedBufferedBlockCipher(New EcbBlockCipher(New BlowfishEngine()))
            cipher.Init(encrypt, New KeyParameter(key))
            Return cipher.DoFinal(data)
        End Function

        Public Function EncryptStrToBlowFish(ByVal str As String) As String
            Return Hex.ToHexString(Blowfish(True, Text.Encoding.UTF8.GetBytes(str)))
        End Function

        Public Function DecryptBlowFishToString(ByVal str As String) As String
            Return Text.Encoding.UTF8.GetString(Blowfish(False, Hex.Decode(str)))
        End Function
    End Class
End Namespace

Namespace Ray_SubscribGFT
    ' Its provisioning call stands in for the licence server, so it always refuses, and shows what it was given.
    <ProgId("Ray_SubscribGFT.clsLicence")>
    Public Class clsLicence
        Public pSAMserverPath, pStoreServerPath, PVersion, POrderNo, pFamilyCode, pProductGroup, pProdCode, pSkuCode,
               pApplicationPath, pCheckSkewOnACTivation, pCustomerID, pProductName, pShopName, pASAsts, pVertical,
               pSQLUserName, psqlPassword, pUKeyType, pSqlInstance, pSqlPwd, pdataBaseName, pProductLicSts,
               pAddonSkewCode_Provision, pSilentCall As Object

        Public Function InvokeSubscrib(ByVal callName As String) As Boolean
            Console.WriteLine("refused: " & callName)
            For Each field In Me.GetType().GetFields()
                Console.WriteLine(field.Name & " = " & Convert.ToString(field.GetValue(Me)))
            Next
            Return False
        End Function
    End Class
End Namespace
