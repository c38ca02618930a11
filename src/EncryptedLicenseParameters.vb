Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml


'''<summary>The parameters of a licensed product: its name and the key pair that signs
''' its licences. AuthenticatedLicenseParameters writes them nested in its own element.</summary>
Friend Class EncryptedLicenseParameters

    Private _productName As String
    Private _rsaProvider As RSACryptoServiceProvider

    ' Each instance starts with its own random key pair.
    Sub New()
        _rsaProvider = LicenseUtilities.CreateRSACryptoServiceProvider()
        Return
    End Sub

    '''<summary>Name of the licensed product</summary>
    Public Property ProductName() As String
        Get
            Return _productName
        End Get
        Set
            _productName = value
        End Set
    End Property

    '''<summary>Key pair of the product</summary>
    Public ReadOnly Property RSAProvider() As RSACryptoServiceProvider
        Get
            Return _rsaProvider
        End Get
    End Property

    '''<summary>Writes the parameters to an XmlWriter; the private key only when
    ''' includeGenerationParameters.</summary>
    Public Overridable Sub Write(ByVal writer As XmlWriter, _
            ByVal includeGenerationParameters As Boolean)
        writer.WriteStartElement("EncryptedLicenseParameters")
        writer.WriteElementString("ProductName", ProductName)
        LicenseUtilities.WriteRSAParameters(RSAProvider, writer, "RSAKeyValue", _
                includeGenerationParameters)
        writer.WriteEndElement()
        Return
    End Sub

    '''<summary>Reads the parameters written by Write from an XmlReader.</summary>
    Public Overridable Sub Read(ByVal reader As XmlReader)
        reader.ReadStartElement("EncryptedLicenseParameters")
        While reader.IsStartElement()
            Select Case reader.Name
                Case "ProductName"
                    _productName = reader.ReadElementString()
                Case "RSAKeyValue"
                    LicenseUtilities.ReadRSAParameters(_rsaProvider, reader, "RSAKeyValue")
                Case Else
                    Throw New XmlSyntaxException(String.Format( _
                            "Unexpected XML Element: {0}", reader.Name))
            End Select
        End While
        reader.ReadEndElement()
        Return
    End Sub

End Class
