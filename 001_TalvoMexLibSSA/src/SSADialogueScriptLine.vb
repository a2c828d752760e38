''' <summary>
''' Dialogue line for the SSA format, where the layer number is kept in the "Marked" field as text
''' such as "Marked=1".
''' </summary>
Public Class SSADialogueScriptLine
    Inherits DialogueScriptLine

    Public Overrides ReadOnly Property DefaultFormat() As FormatDescriptionScriptLine
        Get
            ' A Static local in an instance property is per instance, so each line builds its own
            ' format from the resource on first read.
            Static format As New FormatDescriptionScriptLine(My.Resources.SSADialogueDefaultFormat)
            Return format
        End Get
    End Property

    Public Overloads Overrides Property Layer() As Integer
        Get
            ' "Marked=1" yields 1, and Integer.Parse throws if what remains is not a number.
            Return Integer.Parse(Me.Item("Marked").Replace("Marked=", ""))
        End Get
        Set(ByVal value As Integer)
            Me.Item("Marked") = "Marked=" + value.ToString()
        End Set
    End Property

    Public Sub New(ByVal content As String)
        MyBase.New(content)
    End Sub

    Public Sub New(ByVal content As String, ByVal fullLine As Boolean)
        MyBase.New(content, fullLine)
    End Sub
End Class
