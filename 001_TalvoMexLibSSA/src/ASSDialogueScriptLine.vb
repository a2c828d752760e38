''' <summary>
''' Dialogue line in the ASS flavour: it adds the numeric Layer field, read and written as text
''' through the inherited name indexer, and supplies a default field layout built from a bundled
''' resource.
''' </summary>
Public Class ASSDialogueScriptLine
    Inherits DialogueScriptLine
    Public Overrides Property Layer() As Integer
        Get
            Return Integer.Parse(Me("Layer"))
        End Get
        Set(ByVal value As Integer)
            Me("Layer") = value.ToString
        End Set
    End Property

    Public Sub New(ByVal content As String)
        MyBase.New(content)
    End Sub

    Public Sub New(ByVal content As String, ByVal fullLine As Boolean)
        MyBase.New(content, fullLine)
    End Sub

    Public Overrides ReadOnly Property DefaultFormat() As FormatDescriptionScriptLine
        Get
            ' A Static local in an instance member, so each object builds its own default format
            ' on first access and reuses it afterwards.
            Static ret As FormatDescriptionScriptLine = New FormatDescriptionScriptLine(My.Resources.ASSDialogueDefaultFormat)
            Return ret
        End Get
    End Property
End Class
