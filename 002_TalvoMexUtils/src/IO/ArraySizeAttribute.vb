' Declares an attribute that attaches a single integer size to a field or property, at most once
' per member.
Namespace IO
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False)> _
Public Class ArraySizeAttribute
	Inherits Attribute
	Private _size As Integer
	Public ReadOnly Property Size() As Integer
		Get
			Return _size
		End Get
	End Property

	Public Sub New(ByVal size As Integer)
		_size = size
	End Sub
End Class
End Namespace 'Namespace TalvoMex.Utils.IO
