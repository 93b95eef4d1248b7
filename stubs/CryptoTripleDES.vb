' STAND-IN for the type library CRYPTOTOOLSLib, which can't be had. Encrypt hands the work to the
' framework's Triple DES: the Key's 24 characters (ASCII) are the key, CBC mode with an IV of eight
' zero bytes and PKCS7 padding. A non-zero Compressed deflates the input's UTF-8 bytes first (raw
' Deflate, no header). Result is the cipher text in upper-case hex.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Namespace CRYPTOTOOLSLib

	Public Enum OutputFormat_t
		vbxHex = 0
	End Enum

	Public Class CryptoTripleDES

		Public Key As String
		Public OutputFormat As OutputFormat_t
		Public Compressed As Integer
		Public Result As String

		Public Sub Encrypt(ByVal Input As String)
			Dim data As Byte() = Encoding.UTF8.GetBytes(Input)
			If Compressed <> 0 Then
				Dim packed As New MemoryStream
				Using deflater As New DeflateStream(packed, CompressionMode.Compress)
					deflater.Write(data, 0, data.Length)
				End Using
				data = packed.ToArray
			End If

			Using des As TripleDES = TripleDES.Create
				des.Mode = CipherMode.CBC
				des.Padding = PaddingMode.PKCS7
				des.Key = Encoding.ASCII.GetBytes(Key)
				des.IV = New Byte(7) {}
				data = des.CreateEncryptor.TransformFinalBlock(data, 0, data.Length)
			End Using
			Result = BitConverter.ToString(data).Replace("-", "")
		End Sub

	End Class

End Namespace
