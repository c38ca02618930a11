Imports System.IO
Imports System.Xml

Public Class LicenseParameterTests

    <Fact>
    Public Sub SignTextIsVerifiedOnlyForTheSameText()
        Dim lParameters As New AuthenticatedLicenseParameters
        ' The signature comes back as a string; the test needs only that it verifies for the same
        ' text and fails for another.
        Dim lSignature As String = lParameters.SignText("ID-42")
        Assert.True(lParameters.VerifyText("ID-42", lSignature))
        Assert.False(lParameters.VerifyText("ID-43", lSignature))
    End Sub

    <Fact>
    Public Sub WriteToStringIsReadBackByRead()
        Dim lParameters As New AuthenticatedLicenseParameters
        lParameters.ProductName = "Product A"
        lParameters.AuthenticationPassword = "secret"
        lParameters.AuthenticationServerURL = "http://localhost/auth"
        lParameters.MaxAuthentications = 5
        Dim lSignature As String = lParameters.SignText("ID-42")

        Dim lCopy As New AuthenticatedLicenseParameters
        ' The copy starts with its own random key. Verifying the earlier signature and matching
        ' the private-key XML below show that the key pair itself was written and read back.
        lCopy.Read(XmlReader.Create(New StringReader(lParameters.WriteToString(True, True))))

        Assert.Equal("Product A", lCopy.ProductName)
        Assert.Equal("secret", lCopy.AuthenticationPassword)
        Assert.Equal("http://localhost/auth", lCopy.AuthenticationServerURL)
        Assert.Equal(5, lCopy.MaxAuthentications)
        Assert.True(lCopy.VerifyText("ID-42", lSignature))
        Assert.Equal(lParameters.RSAProvider.ToXmlString(True), lCopy.RSAProvider.ToXmlString(True))
        ' An element that Read does not know raises XmlSyntaxException, as
        ' EncryptedLicenseParameters.Read does for its own children.
        Assert.Throws(Of Security.XmlSyntaxException)(Sub() lCopy.Read(XmlReader.Create(New StringReader( _
            "<AuthenticatedLicenseParameters><Other /></AuthenticatedLicenseParameters>"))))
    End Sub

    <Fact>
    Public Sub ConfigureServerSettingsAddsAProductThenReplacesIt()
        Dim lFile As String = Path.GetTempFileName()
        ' The file starts with one Product entry that is not this product's. After two calls there
        ' are exactly two entries, so the second call replaced the first call's entry instead of
        ' adding another, and it left the other entry in place.
        File.WriteAllText(lFile, "<AuthenticationServerSettings><Product><Kept /></Product></AuthenticationServerSettings>")
        Dim lParameters As New AuthenticatedLicenseParameters
        lParameters.ProductName = "Product A"
        lParameters.AuthenticationServerURL = "http://localhost/one"
        lParameters.ConfigureServerSettings(lFile)
        lParameters.AuthenticationServerURL = "http://localhost/two"
        lParameters.ConfigureServerSettings(lFile)

        Dim lSettings As XElement = XElement.Load(lFile)
        File.Delete(lFile)
        Assert.Equal(2, lSettings.Elements("Product").Count)
        ' The last Product is this product's entry and carries the second URL.
        Dim lProduct As XElement = lSettings.Elements("Product").Last.Element("AuthenticatedLicenseParameters")
        Assert.Equal("Product A", lProduct.Element("EncryptedLicenseParameters").Element("ProductName").Value)
        Assert.Equal("http://localhost/two", lProduct.Element("AuthenticationServerURL").Value)
        ' The stored entry has the server's private key but not the product's.
        Assert.NotNull(lProduct.Element("ServerRSAKeyValue").Descendants("D").FirstOrDefault)
        Assert.Null(lProduct.Element("EncryptedLicenseParameters").Descendants("D").FirstOrDefault)
    End Sub

End Class
