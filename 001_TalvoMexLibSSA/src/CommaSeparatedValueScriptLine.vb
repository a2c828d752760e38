' A key/value line whose value is held as a list of strings, split on commas when set and joined
' with commas when read. The list object is created on the first assignment and later refilled in
' place.
Imports System.Text

Public Class CommaSeparatedValueScriptLine
    Inherits KeyValueScriptLine

    Public Sub New(ByVal key As String, ByVal value As String)
        Me.New(key, Utils.SplitByComma(value))
    End Sub

    Public Sub New(ByVal key As String, ByVal values As IList(Of String))
        MyBase.New(key, "")
        Me.Values = values
    End Sub

    Protected Friend Sub New(ByVal key As String)
        MyBase.New(key, "")
    End Sub

    Protected Friend Sub New()
        MyBase.New()
    End Sub

    Public Overrides Property Value() As String
        Get
            If Values.Count = 0 Then
                Return ""
            Else
                Dim sb As New StringBuilder

                For Each v As String In Values
                    sb.Append(",")
                    sb.Append(v)
                Next
                ' Every value was preceded by a comma, so dropping the first character gives
                ' "a,b,c" for the values a, b and c.
                sb.Remove(0, 1)

                Return sb.ToString
            End If
        End Get

        Set(ByVal val As String)
            Values = Utils.SplitByComma(val)
        End Set
    End Property

    Private _values As List(Of String)
    Public Overridable Property Values() As IList(Of String)
        Get
            Return _values
        End Get
        Set(ByVal value As IList(Of String))
            ' The first assignment copies the given list, and later ones clear and refill that
            ' same list, so a reference obtained from Values keeps seeing the current contents.
            If _values Is Nothing Then
                _values = New List(Of String)(value)
            Else
                _values.Clear()
                _values.AddRange(value)
            End If

        End Set
    End Property
End Class
