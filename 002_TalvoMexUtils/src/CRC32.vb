Imports System
Imports System.Security.Cryptography

''' <summary>
''' Implements a 32-bit CRC hash algorithm compatible with Zip etc.
''' </summary>
''' <remarks>
''' Crc32 should only be used for backward compatibility with older file formats
''' and algorithms. It is not secure enough for new applications.
''' </remarks>
Public NotInheritable Class CRC32
	Inherits HashAlgorithm

	Private Shared crc32Table() As Integer
	Private hashVal As Integer

	Shared Sub New()
		Dim crc, poly As Integer
		crc32Table = New Integer(255) {}
		' Reflected form of the CRC-32 polynomial used by Zip, so bits are processed low bit
		' first.
		poly = &HEDB88320
		For i As Integer = 0 To 255
			crc = i
			For j As Integer = 8 To 1 Step -1
				If (crc And 1) > 0 Then
					' Clearing bit 0 makes the division exact, and the mask drops the sign,
					' giving an unsigned one-bit right shift.
					crc = CInt(((crc And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)
					crc = crc Xor poly
				Else
					crc = CInt(((crc And &HFFFFFFFE) \ 2L) And &H7FFFFFFFL)
				End If

			Next
			crc32Table(i) = crc
		Next
	End Sub

	Public Sub New()
		hashVal = -1
		HashSizeValue = 32
	End Sub

	Protected Overrides Sub HashCore(ByVal array() As Byte, ByVal ibStart As Integer, ByVal cbSize As Integer)
		For i As Integer = 0 To cbSize - 1
			Dim b As Byte = CType((hashVal And &HFF) Xor array(ibStart + i), Byte)
			' Integer >> is arithmetic, so the mask clears the copied sign bits.
			hashVal = (hashVal >> 8) And &HFFFFFF
			hashVal = hashVal Xor crc32Table(b)
		Next
	End Sub

	Protected Overrides Function HashFinal() As Byte()
		' For the ASCII bytes "123456789" the inverted value is &HCBF43926, returned in the
		' platform's byte order.
		Return BitConverter.GetBytes(Not hashVal)
	End Function

	Public Overrides Sub Initialize()
		hashVal = -1
	End Sub
End Class
