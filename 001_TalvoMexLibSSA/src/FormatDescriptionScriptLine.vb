' A "Format" line that lists a block's field names in order. Other lines look up a field's index
' here without regard to case, and the text is written back with a comma and a space between
' names.
Imports System.Text

Public Class FormatDescriptionScriptLine

    Inherits CommaSeparatedValueScriptLine
    Public Sub New(ByVal value As String)
        MyBase.New("Format", value)
    End Sub

    Public Function ContainsField(ByVal fieldName As String) As Boolean
        Dim lowerName As String = fieldName.ToLowerInvariant()
        ' The cast holds because the base class stores the names in a List(Of String).
        Return DirectCast(Values, List(Of String)).Exists(Function(s As String) s.ToLowerInvariant() = lowerName)
    End Function

    Public Function GetFieldPosition(ByVal fieldName As String) As Integer
        Dim lowerName As String = fieldName.ToLowerInvariant()
        ' Returns -1 when the name is absent; with the names Layer, Start, End, looking up "start"
        ' gives 1.
        Return DirectCast(Values, List(Of String)).FindIndex(Function(s As String) s.ToLowerInvariant() = lowerName)
    End Function

    Public Overrides Property Value() As String
        Get
            If Values.Count = 0 Then
                Return ""
            Else
                Dim sb As New StringBuilder

                For Each v As String In Values
                    sb.Append(", ")
                    sb.Append(v)
                Next
                sb.Remove(0, 2)

                Return sb.ToString
            End If
        End Get

        Set(ByVal val As String)
            MyBase.Values = Utils.SplitByComma(val)
        End Set
    End Property
End Class
