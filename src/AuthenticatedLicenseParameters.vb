Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml


''' <summary>
''' The parameters used to query a license server for authentication services.
''' In order to support authentication these parameters must also contain a public/private
''' key pair used to sign transaction IDs
''' </summary>
Friend Class AuthenticatedLicenseParameters : Inherits EncryptedLicenseParameters

#Region "Data"

    'Parameters used to query the authentication server about authenticating this system
    Private _authenticationPassword As String
    Private _authenticationServerUrl As String

    'on the client side we keep track of the servers private key
    Private _serverRsaProvider As RSACryptoServiceProvider

    Private _maxAuthentications As Integer

#End Region

    ' Sets up the CryptoServiceProvider for the client and gives it a random key
    ' strength by default. With the exception of the public parameters, the values
    ' will initially be random and will need to be set before the parameters can
    ' be used for licensing.
    Sub New()
        'this provider does not contain the private key and is used to verify
        '(but not sign) responses from the server--for verification the private
        'key is not required
        _serverRsaProvider = LicenseUtilities.CreateRSACryptoServiceProvider()
        ' This default stays unless Read finds a MaxAuthentications element or the property is
        ' set.
        _maxAuthentications = 2
        Return
    End Sub

    '''<summary>Password used to identify this license for generating 
    ''' authentications. Only the server and clients with access to the password
    ''' will be able to query the server for authentications.</summary>
    Public Property AuthenticationPassword() As String
        Get
            Return _authenticationPassword
        End Get
        Set
            ' Changing the password discards the server key pair and starts a fresh provider.
            ' Setting the same value keeps the current key.
            If value <> _authenticationPassword Then
                _authenticationPassword = value
                'reset rsa provider because public key is generated from password
                _serverRsaProvider = LicenseUtilities.CreateRSACryptoServiceProvider()
            End If
        End Set
    End Property

    '''<summary>Url of the license server to query for authentication of this system</summary>
    Public Property AuthenticationServerURL() As String
        Get
            Return _authenticationServerUrl
        End Get
        Set
            _authenticationServerUrl = value
        End Set
    End Property

    '''<summary>Maximum number of locked authentications for a given license</summary>
    Public Property MaxAuthentications() As Integer
        Get
            Return _maxAuthentications
        End Get
        Set
            _maxAuthentications = value
        End Set
    End Property

    '''<summary>Writes AuthenticatedLicensed parameters to an XmlWriter.</summary>
    Public Overrides Sub Write(ByVal writer As XmlWriter, _
            ByVal includeGenerationParameters As Boolean)
        ' The one flag controls both the authentication values and the base generation
        ' parameters.
        Write(writer, includeGenerationParameters, includeGenerationParameters)
        Return
    End Sub

    '''<summary>Reads AuthenticatedLicensed parameters from an XmlReader.</summary>
    Public Overrides Sub Read(ByVal reader As XmlReader)
        'Read the root element "AuthenticatedLicenseParameters"
        reader.ReadStartElement("AuthenticatedLicenseParameters")
        'loop until we encounter an EndElement (</AuthenticatedLicenseParameters>),
        'parsing out each of the fields
        While reader.IsStartElement()
            ' Child elements may come in any order. Any other element name throws, so a new
            ' element needs a case here before files containing it can be read.
            Select Case reader.Name
                Case "AuthenticationPassword"
                    ' Read sets the field directly, not the property, so a ServerRSAKeyValue
                    ' read in the same pass is not discarded by the password reset.
                    _authenticationPassword = reader.ReadElementString()
                Case "AuthenticationServerURL"
                    _authenticationServerUrl = reader.ReadElementString()
                Case "MaxAuthentications"
                    ' Throws if the content is not an integer.
                    _maxAuthentications = reader.ReadElementContentAsInt()
                Case "ServerRSAKeyValue"
                    LicenseUtilities.ReadRSAParameters(_serverRsaProvider, reader, _
                            "ServerRSAKeyValue")
                Case "EncryptedLicenseParameters"
                    Call MyBase.Read(reader)
                Case Else
                    Throw New XmlSyntaxException(String.Format( _
                            "Unexpected XML Element: {0}", reader.Name))
            End Select
        End While
        reader.ReadEndElement()
        Return
    End Sub

    '''<summary>Used by the User DLL to configure the server settings contained in 
    ''' settingsFile. The User DLL typically uses this to populate settings the first time
    ''' it encounters a product that it doesn't know about. Because of the size of the
    ''' key used to sign the authentication ID, this is preferable to having the
    ''' end user type in all of the settings themselves</summary>
    Public Sub ConfigureServerSettings(ByVal settingsFile As String)
        Dim serverParams As New XmlDocument()
        ' With no resolver, Load does not fetch external DTDs or entities named in the
        ' settings file.
        serverParams.XmlResolver = Nothing
        Call serverParams.Load(settingsFile)
        Dim rootElement As XmlNode = serverParams.SelectSingleNode( _
                "AuthenticationServerSettings")
        If rootElement Is Nothing Then
            Throw New XmlException("Not a valid AuthenticationServerSettings file")
        End If

        Dim productElement As XmlNode
        Dim query As String = "Product[AuthenticatedLicenseParameters/" &
                "EncryptedLicenseParameters/ProductName='{0}']"
        query = String.Format(query, ProductName)
        ' Matches the product by ProductName under the nested path that Write produces. A
        ' missing product gets a new empty Product element.
        productElement = rootElement.SelectSingleNode(query)
        If productElement Is Nothing Then
            productElement = serverParams.CreateElement("Product")
            rootElement.AppendChild(productElement)
        End If

        ' With True, False the stored entry holds the password, the limit and the server
        ' private key, but not the base class's private parameters.
        Dim xmlStr As String = WriteToString(True, False)
        ' Replaces the whole content of this product's entry; other products in the file are
        ' kept.
        productElement.InnerXml = xmlStr
        Call serverParams.Save(settingsFile)
        Return
    End Sub

    '''<summary>Sign a string with the private key. Signature is returned as
    ''' a base64-encoded string. Used to sign transaction IDs passed back to the
    ''' server requesting lock or validation services.</summary>
    Public Function SignText(ByVal text As String) As String
        ' VerifyText also encodes with UTF-8, so a string signed here verifies there.
        Dim data As Byte() = Encoding.UTF8.GetBytes(text)
        Dim signature As Byte() = LicenseUtilities.SignData(ServerRSAProvider, data)
        Return Convert.ToBase64String(signature)
    End Function

    '''<summary>Verify a string with the public key.</summary>
    Public Function VerifyText(ByVal text As String, ByVal signature As String) As Boolean
        Dim data As Byte() = Encoding.UTF8.GetBytes(text)
        ' An invalid Base64 signature throws FormatException rather than returning False.
        Dim bytesig As Byte() = Convert.FromBase64String(signature)
        Return VerifyData(data, bytesig)
    End Function

    '''<summary>Sign a byte array with the private key.</summary>
    Public Function SignData(ByVal data As Byte()) As Byte()
        Return LicenseUtilities.SignData(ServerRSAProvider, data)
    End Function

    '''<summary>Verify a byte array with the public key.</summary>
    Public Function VerifyData(ByVal data As Byte(), ByVal signature As Byte()) As Boolean
        Dim result As Boolean = LicenseUtilities.VerifyData(ServerRSAProvider, _
                data, signature)
        ' Falls back to the base class key pair when the server key does not verify the
        ' signature.
        If Not result Then 'the server may have been returning transaction IDs with the old keys
            result = LicenseUtilities.VerifyData(RSAProvider, data, signature)
        End If

        Return result
    End Function

    Public ReadOnly Property ServerRSAProvider() As RSACryptoServiceProvider
        Get
            Return _serverRsaProvider
        End Get
    End Property

#Region "WriteToString functions"
    '''<summary>Writes AuthenticatedLicensed parameters to an XmlWriter with 
    ''' optional inclusion of authentication and generation parameters.</summary>
    Protected Overridable Overloads Sub Write(ByVal writer As XmlWriter, _
            ByVal includeAuthenticationParameters As Boolean, _
            ByVal includeGenerationParameters As Boolean)
        writer.WriteStartElement("AuthenticatedLicenseParameters")

        ' The base parameters are written nested inside this element, which is why Read hands
        ' "EncryptedLicenseParameters" to MyBase.Read.
        MyBase.Write(writer, includeGenerationParameters)

        If includeAuthenticationParameters Then
            writer.WriteElementString("AuthenticationPassword", AuthenticationPassword)
            writer.WriteElementString("MaxAuthentications", MaxAuthentications.ToString())
        End If

        writer.WriteElementString("AuthenticationServerURL", AuthenticationServerURL)
        ' The private part of the server key is written only together with the password and
        ' the limit.
        LicenseUtilities.WriteRSAParameters(ServerRSAProvider, writer, _
                "ServerRSAKeyValue", includeAuthenticationParameters)

        writer.WriteEndElement()
        Return
    End Sub

    '''<summary>Returns string representation of object (useful for deserialization</summary>
    Public Overridable Overloads Function WriteToString( _
            ByVal includeAuthenticationPrivateParameters As Boolean, _
            ByVal includeEncryptedLicensePrivateParameters As Boolean) As String
        Dim sw As New StringWriter()
        Dim xmlTW As New XmlTextWriter(sw)
        Write(xmlTW, includeAuthenticationPrivateParameters, _
                includeEncryptedLicensePrivateParameters)
        ' Closing the writer flushes it before the text is taken from sw.
        xmlTW.Close()
        Dim xmlString As String = sw.ToString()
        sw.Close()
        Return xmlString
    End Function
#End Region

End Class


'''<summary>Exception thrown when a license cannot get an authentication ID</summary>
Public Class AuthenticationsExceededException : Inherits ApplicationException

    '''<summary>Default constructor</summary>
    Public Sub New()
        Return
    End Sub

    '''<summary>Exception thrown when an authentication ID cannot be obtained</summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Return
    End Sub

End Class
