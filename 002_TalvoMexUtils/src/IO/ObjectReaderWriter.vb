Imports System.IO
Imports System.Reflection

Namespace IO

''' <summary>
''' Lists what ObjectWriter and ObjectReader store for a type: its public instance fields, then its
''' public read/write properties without parameters, each group in declaration order.
''' </summary>
Friend Module ObjectMembers

	Public Function GetFields(ByVal type As Type) As FieldInfo()
		Dim fields As FieldInfo() = type.GetFields(BindingFlags.Public Or BindingFlags.Instance)
		' Metadata tokens follow declaration order.
		Array.Sort(fields, Function(x As FieldInfo, y As FieldInfo) x.MetadataToken.CompareTo(y.MetadataToken))
		Return fields
	End Function

	Public Function GetProperties(ByVal type As Type) As PropertyInfo()
		Dim properties As New List(Of PropertyInfo)
		For Each p As PropertyInfo In type.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
			If p.GetGetMethod() IsNot Nothing AndAlso p.GetSetMethod() IsNot Nothing AndAlso p.GetIndexParameters().Length = 0 Then
				properties.Add(p)
			End If
		Next
		properties.Sort(Function(x As PropertyInfo, y As PropertyInfo) x.MetadataToken.CompareTo(y.MetadataToken))
		Return properties.ToArray()
	End Function

	''' <summary>
	''' Primitives, Decimal and String have their own Write/ReadXxx on BinaryWriter/BinaryReader.
	''' </summary>
	Public Function IsSimple(ByVal type As Type) As Boolean
		Return type.IsPrimitive OrElse type Is GetType(Decimal) OrElse type Is GetType(String)
	End Function

	Public Function GetArraySize(ByVal member As MemberInfo) As ArraySizeAttribute
		Return DirectCast(Attribute.GetCustomAttribute(member, GetType(ArraySizeAttribute)), ArraySizeAttribute)
	End Function

End Module

''' <summary>
''' Writes an object as its members (see ObjectMembers) through a BinaryWriter. Enums are written as
''' their underlying type. An array marked ArraySize(n) must hold exactly n elements and is written
''' without a count; any other array is preceded by its Int32 count, Nothing counting as empty.
''' Members of other types are written the same way, member by member.
''' </summary>
Public NotInheritable Class ObjectWriter(Of T)

	Public Shared Sub Write(ByVal o As T, ByVal bw As BinaryWriter)
		WriteValue(GetType(T), o, Nothing, bw)
	End Sub

	Private Shared Sub WriteValue(ByVal type As Type, ByVal value As Object, ByVal size As ArraySizeAttribute, ByVal bw As BinaryWriter)
		If type Is GetType(String) Then
			' A Nothing string is written as "".
			bw.Write(CStr(value))
		ElseIf IsSimple(type) Then
			' Late bound, so the Write overload of the value's own type is chosen.
			bw.Write(value)
		ElseIf type.IsEnum Then
			WriteValue([Enum].GetUnderlyingType(type), Convert.ChangeType(value, [Enum].GetUnderlyingType(type)), Nothing, bw)
		ElseIf type.IsArray Then
			Dim items As Array = DirectCast(value, Array)
			Dim count As Integer = If(items Is Nothing, 0, items.Length)
			If size Is Nothing Then
				bw.Write(count)
			ElseIf count <> size.Size Then
				Throw New ArgumentException(String.Format("The array holds {0} elements, but its ArraySize is {1}", count, size.Size))
			End If
			For i As Integer = 0 To count - 1
				WriteValue(type.GetElementType(), items.GetValue(i), Nothing, bw)
			Next
		Else
			For Each f As FieldInfo In GetFields(type)
				WriteValue(f.FieldType, f.GetValue(value), GetArraySize(f), bw)
			Next
			For Each p As PropertyInfo In GetProperties(type)
				WriteValue(p.PropertyType, p.GetValue(value, Nothing), GetArraySize(p), bw)
			Next
		End If
	End Sub

	Private Sub New()

	End Sub
End Class

''' <summary>
''' Reads back what ObjectWriter wrote for the same type: a new object whose members equal the
''' written ones.
''' </summary>
Public NotInheritable Class ObjectReader(Of T)

	Public Shared Function Read(ByVal br As BinaryReader) As T
		Return CType(ReadValue(GetType(T), Nothing, br), T)
	End Function

	Private Shared Function ReadValue(ByVal type As Type, ByVal size As ArraySizeAttribute, ByVal br As BinaryReader) As Object
		If IsSimple(type) Then
			' BinaryReader names each method after the type: ReadInt32, ReadString, ReadDecimal...
			Return CallByName(br, "Read" & type.Name, CallType.Method)
		ElseIf type.IsEnum Then
			Return [Enum].ToObject(type, ReadValue([Enum].GetUnderlyingType(type), Nothing, br))
		ElseIf type.IsArray Then
			Dim count As Integer = If(size Is Nothing, br.ReadInt32(), size.Size)
			Dim items As Array = Array.CreateInstance(type.GetElementType(), count)
			For i As Integer = 0 To count - 1
				items.SetValue(ReadValue(type.GetElementType(), Nothing, br), i)
			Next
			Return items
		Else
			Dim o As Object = Activator.CreateInstance(type)
			' A structure is filled inside its box through a ValueType reference: passed as Object,
			' Visual Basic would hand SetValue a copy of the box.
			Dim box As ValueType = TryCast(o, ValueType)
			For Each f As FieldInfo In GetFields(type)
				Dim value As Object = ReadValue(f.FieldType, GetArraySize(f), br)
				If box Is Nothing Then f.SetValue(o, value) Else f.SetValue(box, value)
			Next
			For Each p As PropertyInfo In GetProperties(type)
				Dim value As Object = ReadValue(p.PropertyType, GetArraySize(p), br)
				If box Is Nothing Then p.SetValue(o, value, Nothing) Else p.SetValue(box, value, Nothing)
			Next
			Return o
		End If
	End Function

	Private Sub New()

	End Sub
End Class

End Namespace 'Namespace TalvoMex.Utils.IO
