''' <summary>
''' Plain line with no key or fields; it defaults to empty text.
''' </summary>
Public Class JunkScriptLine
    Inherits ScriptLine

    Public Sub New(ByVal content As String)
        MyBase.New(content)
    End Sub

    Public Sub New()
        MyBase.New("")
    End Sub

End Class
