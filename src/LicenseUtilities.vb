Imports System.Security.Cryptography
Imports System.Xml


'''<summary>Key and signature helpers shared by the licence parameter classes.</summary>
Friend Class LicenseUtilities

    '''<summary>Returns a provider with a new random key pair.</summary>
    Public Shared Function CreateRSACryptoServiceProvider() As RSACryptoServiceProvider
        Return New RSACryptoServiceProvider()
    End Function

    '''<summary>Writes the key of provider as the RSAKeyValue XML of the framework inside an
    ''' element named elementName; the private part only when includePrivate.</summary>
    Public Shared Sub WriteRSAParameters(ByVal provider As RSACryptoServiceProvider, _
            ByVal writer As XmlWriter, ByVal elementName As String, _
            ByVal includePrivate As Boolean)
        writer.WriteStartElement(elementName)
        writer.WriteRaw(provider.ToXmlString(includePrivate))
        writer.WriteEndElement()
        Return
    End Sub

    '''<summary>Reads an element written by WriteRSAParameters and loads its key into
    ''' provider.</summary>
    Public Shared Sub ReadRSAParameters(ByVal provider As RSACryptoServiceProvider, _
            ByVal reader As XmlReader, ByVal elementName As String)
        reader.ReadStartElement(elementName)
        reader.MoveToContent()
        provider.FromXmlString(reader.ReadOuterXml())
        reader.ReadEndElement()
        Return
    End Sub

    '''<summary>Signs data with the private key of provider (SHA-256, PKCS #1).</summary>
    Public Shared Function SignData(ByVal provider As RSACryptoServiceProvider, _
            ByVal data As Byte()) As Byte()
        Return provider.SignData(data, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
    End Function

    '''<summary>Checks a signature made by SignData with the public key of provider.</summary>
    Public Shared Function VerifyData(ByVal provider As RSACryptoServiceProvider, _
            ByVal data As Byte(), ByVal signature As Byte()) As Boolean
        Return provider.VerifyData(data, signature, HashAlgorithmName.SHA256, _
                RSASignaturePadding.Pkcs1)
    End Function

End Class
