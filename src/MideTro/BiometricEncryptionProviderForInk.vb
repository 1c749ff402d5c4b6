' Replaces a signature's raw ink with an RSA-encrypted XML copy of the whole record. Encrypt
' stamps the start time and machine name and stores a flattened copy of the strokes. It then
' serializes the object to XML, encrypts it block by block with OAEP, and finally clears the
' original ink.
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Security.AccessControl
Namespace MideTro
Public Class BiometricEncryptionProviderForInk


	''' <summary>
	''' Зашифровывает неподписанную бимометрию
	''' </summary>
	''' <param name="signatureData"></param>
	Public Sub Encrypt(ByVal signatureData As InkSecureSignatureData)

		Try
			' With a 128-byte key and OAEP SHA-1 padding the largest plaintext is 128 − 2·20 − 2 =
			' 86 bytes, and each block yields 128 bytes of ciphertext.
			Dim groupOfPackets As Byte() = New Byte(85) {}
			Dim bioFromInk As New Microsoft.Ink.Ink()
			Dim washedBio As New Microsoft.Ink.Ink()
			Dim xmlStream As New MemoryStream()
			Dim encryptedBioStream As New MemoryStream()
			signatureData.BiometricEncryptionSubmittedOn = DateTime.Now
			signatureData.HardwareInfo = Environment.MachineName
			bioFromInk.Load(signatureData.InkSecureSignature)
			For Each s As Microsoft.Ink.Stroke In bioFromInk.Strokes
				' Each stroke is rebuilt from its flattened Bezier points rather than copied.
				washedBio.CreateStroke(s.GetFlattenedBezierPoints(500))
			Next
			signatureData.InkWashedSignature = washedBio.Save(Microsoft.Ink.PersistenceFormat.InkSerializedFormat, Microsoft.Ink.CompressionMode.Default)
			' 128-byte RSA public key modulus goes here
			Dim bModulus As Byte() = New Byte(127) {}
			Dim iExpInd As Integer = 50

			Dim bModulusZeroFiled As Byte() = BitConverter.GetBytes(-128)
			bModulus(iExpInd) = bModulusZeroFiled(0)
			Dim bExponent As Byte() = {&H1, &H0, &H1}

			Dim rsaParam As New RSAParameters()
			rsaParam.Modulus = bModulus
			rsaParam.Exponent = bExponent

			Dim RSA As New RSACryptoServiceProvider()
			RSA.ImportParameters(rsaParam)

			Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(InkSecureSignatureData))
			' Serialization runs after the timestamps and washed ink are set, so they are
			' included. It runs before InkSecureSignature is cleared, so the raw ink is encrypted
			' too.
			xs.Serialize(xmlStream, signatureData)
			xmlStream.Position = 0
			' A full block is encrypted here only when more data follows, so the last block is
			' always left in the buffer for the tail step. For example, 200 bytes give two blocks
			' here plus a 28-byte tail, 384 bytes in all.
			While xmlStream.Read(groupOfPackets, 0, 86) >= 86
				If xmlStream.Position < xmlStream.Length Then encryptedBioStream.Write(RSA.Encrypt(groupOfPackets, True), 0, 128)
			End While
			Dim lastGroup As Integer = CInt(xmlStream.Length Mod 86)
			' When the length is an exact multiple of 86, the final block is a full one, for
			' example 172 gives 86 rather than 0.
			If lastGroup = 0 AndAlso xmlStream.Length > 0 Then lastGroup = 86
			Dim lastGroupIsPart As Byte() = New Byte(lastGroup - 1) {}
			Array.Copy(groupOfPackets, lastGroupIsPart, lastGroup)
			encryptedBioStream.Write(RSA.Encrypt(lastGroupIsPart, True), 0, 128)
			signatureData.EncryptedBiometricData = encryptedBioStream.ToArray()
			signatureData.BiometricEncryptionCompletedOn = DateTime.Now

			' The raw ink is cleared only after encryption succeeds. An exception leaves it in
			' place, but the earlier stamps may already be set.
			signatureData.InkSecureSignature = Nothing
		Catch ex As Exception
			Throw ex
		End Try

	End Sub

End Class
End Namespace
