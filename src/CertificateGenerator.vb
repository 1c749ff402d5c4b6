' Builds RSA certificates with Bouncy Castle and returns each, together with its private key, as
' password-protected PKCS#12 bytes. One method makes a self-signed version 1 certificate whose
' issuer and subject are the same name. The other makes a version 3 certificate for a fixed
' subject that is signed by a caller-supplied CA certificate and key. Both methods generate a
' fresh 2048-bit key pair and take the serial number from the current clock ticks. Both store the
' pair under a random hexadecimal friendly name.
Imports System.Text
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.X509.Extension
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Asn1.X509

Friend Class CertificateGenerator
	Public Shared PasswordChars() As Char = "abcdefghijklmnopqrstuvwxyz".ToCharArray

	''' <summary>
	''' The password must not be Nothing, because its characters are used to protect the saved
	''' store. The certificate is valid from midnight today until DateTime.MaxValue.
	''' </summary>
	Public Function CreateSelfSignedPfx(ByVal password As String) As Byte()

		Dim random = New SecureRandom
		Dim notBefore As DateTime = DateTime.Today
		Dim notAfter As DateTime = DateTime.MaxValue
		' Sign argument 1 keeps the serial positive even when the top tick byte is high. Two calls
		' made within the same tick get equal serials.
		Dim serialBigInteger As BigInteger = New BigInteger(1, BitConverter.GetBytes(DateTime.Now.Ticks))

		' Create a RSA keypair generator
		Dim generator As Generators.RsaKeyPairGenerator = New Generators.RsaKeyPairGenerator
		' 1. Initialisation
		generator.Init(New KeyGenerationParameters(random, 2048))

		' Generate the RSA keypair
		Dim keyPair As AsymmetricCipherKeyPair = generator.GenerateKeyPair

		' Create our certificate generator
		Dim certGen As X509V1CertificateGenerator = New X509V1CertificateGenerator
		' The same name is used for both issuer and subject, which is what makes the certificate
		' self-signed.
		Dim dnName As X509Name = New X509Name("CN=The Bishop of Much Marcle")

		certGen.SetSerialNumber(serialBigInteger)
		certGen.SetIssuerDN(dnName)
		certGen.SetNotBefore(notBefore)
		certGen.SetNotAfter(notAfter)
		certGen.SetSubjectDN(dnName)
		certGen.SetPublicKey(keyPair.Public)

		certGen.SetSignatureAlgorithm("SHA256WithRSA")

		' The certificate is signed with the issuer's private key.
		Dim cert As X509Certificate = certGen.Generate(keyPair.[Private])

		' The store is built in memory and is only serialized when Save is called with the
		' password.
		Dim store As Pkcs12Store = New Pkcs12Store
		' Create friendly name for the certificate.
		Dim friendlyName = BitConverter.ToString(BitConverter.GetBytes(random.NextLong))

		' The chain holds only this one certificate, so a reader of the store sees no separate
		' issuer.
		store.SetKeyEntry(friendlyName, New AsymmetricKeyEntry(keyPair.[Private]), New X509CertificateEntry() {New X509CertificateEntry(cert)})

		Dim s As New System.IO.MemoryStream
		' The password protects the PKCS#12 key store.
		store.Save(s, password.ToCharArray, random)
		' ToArray returns the whole buffer regardless of the stream position left by Save.
		Return s.ToArray
	End Function

	''' <summary>
	''' The cakey parameter must be the private key that matches cacert, because it signs the new
	''' certificate and the AuthorityKeyIdentifier is derived from cacert. The password must not be
	''' Nothing.
	''' </summary>
	Public Function CreateSignedPfx(
			ByVal cacert As Org.BouncyCastle.X509.X509Certificate,
			ByVal cakey As Org.BouncyCastle.Crypto.AsymmetricKeyParameter,
			ByVal password As String) As Byte()
		Const RSA_KEY_BIT_LENGTH As Int32 = 2048
		Const RSA_CERT_MASTER_NAME As String = "SignatureServer"

		Dim random = New SecureRandom
		Dim notBefore As DateTime = DateTime.Today
		Dim notAfter As DateTime = DateTime.Today.AddYears(1)
		Const nonNegative As Integer = 1
		Dim serialNumber As BigInteger =
			 New BigInteger(nonNegative, BitConverter.GetBytes(DateTime.Now.Ticks))
		Dim keyGen As RsaKeyPairGenerator = New RsaKeyPairGenerator()
		Dim keyParams As KeyGenerationParameters = New KeyGenerationParameters(random, RSA_KEY_BIT_LENGTH)
		keyGen.Init(keyParams)
		Dim keypair As AsymmetricCipherKeyPair = keyGen.GenerateKeyPair()
		Dim certGen As X509V3CertificateGenerator = New X509V3CertificateGenerator()
		Dim CN As X509Name = New X509Name("CN=" + RSA_CERT_MASTER_NAME)
		certGen.SetSerialNumber(serialNumber)
		' Issuer is copied from the CA's subject so that the chain links by name.
		certGen.SetIssuerDN(cacert.SubjectDN)
		certGen.SetNotBefore(notBefore)
		certGen.SetNotAfter(notAfter)
		certGen.SetSubjectDN(CN)
		certGen.SetPublicKey(keypair.Public)
		certGen.SetSignatureAlgorithm("SHA256WithRSA")
		' All three extensions are marked critical, so a verifier that does not understand one
		' must reject the certificate.
		certGen.AddExtension(X509Extensions.AuthorityKeyIdentifier, True,
							 New AuthorityKeyIdentifierStructure(cacert))
		certGen.AddExtension(X509Extensions.SubjectKeyIdentifier, True,
							 New SubjectKeyIdentifierStructure(keypair.Public))
		' BasicConstraints(False) marks the certificate as an end entity that cannot act as a CA.
		certGen.AddExtension(X509Extensions.BasicConstraints, True,
							 New BasicConstraints(False))
		Dim cert As X509Certificate = certGen.Generate(cakey)
		Dim store As Pkcs12Store = New Pkcs12Store()
		' Eight random bytes are rendered as hyphen-separated hex pairs, for example a
		' 23-character string such as "1A-2B-3C-4D-5E-6F-70-81".
		Dim friendlyName As String = BitConverter.ToString(BitConverter.GetBytes(random.NextLong()))
		store.SetKeyEntry(friendlyName, New AsymmetricKeyEntry(keypair.Private), New X509CertificateEntry() {
			New X509CertificateEntry(cert)})
		Dim stream As New System.IO.MemoryStream()
		store.Save(stream, password.ToCharArray(), random)
		Return stream.ToArray()
	End Function
	''' <summary>
	''' Наименование Alg[].Name
	''' </summary>
	Public SubjectText As String = "GOST3411WithECGOST3410"

	''' <summary>
	''' Размер хешировани SHA2_256Managed, SHA2_384Managed, SHA2_512Managed
	''' </summary>
	Public IssuerText As String = "SHA2_512Managed"

	''' <summary>
	''' Наименование выходного документа pfx, sig
	''' </summary>
	Public AlgorithmText As String = "SIG"

	''' <summary>
	''' Наименование контейнера ошибок
	''' </summary>
	Public EncodingText As String = "sig"
End Class
