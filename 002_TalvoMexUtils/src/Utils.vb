Imports System.Text

''' <summary>
''' Text helpers shared by the TalvoMex libraries. Only shared members are used, so no instances
''' are needed.
''' </summary>
Public NotInheritable Class Utils

	''' <summary>
	''' A byte-order mark gives UTF-8, UTF-16 LE or UTF-16 BE. Without one, the bytes give UTF-8
	''' when they are valid UTF-8, and the system's ANSI code page (Encoding.Default) otherwise.
	''' </summary>
	Public Shared Function DetectEncoding(ByVal bytes As Byte()) As Encoding
		If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then Return Encoding.UTF8
		If bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then Return Encoding.Unicode
		If bytes.Length >= 2 AndAlso bytes(0) = &HFE AndAlso bytes(1) = &HFF Then Return Encoding.BigEndianUnicode
		Try
			' Throws on the first byte sequence that is not valid UTF-8.
			Call New UTF8Encoding(False, True).GetCharCount(bytes)
			Return Encoding.UTF8
		Catch ex As DecoderFallbackException
			Return Encoding.Default
		End Try
	End Function

	Private Sub New()

	End Sub
End Class
