' Supplies module methods that forward the writing and reading of a generic object to
' ObjectWriter(Of T) and ObjectReader(Of T), and declares an exception type for an invalid key
' mapping file.
#Region "Imports"

Imports System.IO
Imports TalvoMex.Utils.IO

#End Region

#Region "GenericObjectSerialization"

Namespace Extensions

Public Module IO

	''' <summary>
	''' The argument order flips on the call: the writer comes first here, while ObjectWriter.Write
	''' takes the object first.
	''' </summary>
	Public Sub Write(Of T As New)(ByVal bw As BinaryWriter, ByVal o As T)
		ObjectWriter(Of T).Write(o, bw)
	End Sub

	Public Function ReadObject(Of T As New)(ByVal br As BinaryReader) As T
		Return ObjectReader(Of T).Read(br)
	End Function

End Module

End Namespace 'Namespace TalvoMex.Utils.Extensions

#End Region 'GenericObjectSerialization

<Serializable()> _
Public Class InvalidKeyMappingFileException
	Inherits ApplicationException
	
	Public Sub New()
		MyBase.New("Invalid key mapping file")
	End Sub
	
	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub
	
	''' <summary>
	''' This protected constructor lets the Serializable exception be rebuilt during
	''' deserialization.
	''' </summary>
	Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub
	
	Public Sub New(ByVal message As String, ByVal innerException As Exception)
		MyBase.New(message, innerException)
	End Sub
End Class
