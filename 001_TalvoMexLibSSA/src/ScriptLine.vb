''' <summary>
''' Base for one script line: it keeps the raw text and the block that holds it, and reaches the
''' owning file through that block. Cloning rebuilds the line by parsing its text again.
''' </summary>
Public MustInherit Class ScriptLine
    Implements ICloneable
    Private _content As String
    Private _ownerBlock As ScriptBlock

    Public Sub New(ByVal content As String)
        Me.Content = content
    End Sub

    Protected Friend Sub New()

    End Sub

    Public Overridable Property Content() As String
        Get
            Return _content
        End Get
        Set(ByVal value As String)
            _content = value
        End Set
    End Property

    Public Property OwnerBlock() As ScriptBlock
        Get
            Return _ownerBlock
        End Get
        Friend Set(ByVal value As ScriptBlock)
            _ownerBlock = value
        End Set
    End Property

    Public ReadOnly Property OwnerFile() As SubStationAlphaFile
        Get
            If OwnerBlock Is Nothing Then Return Nothing
            Return OwnerBlock.OwnerFile
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Content
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Needs an owner file whose Type is set, since a null Type makes Value throw
        ' InvalidOperationException; the parsed copy has no owner block.
        Return ScriptParser.ParseLine(ToString(), OwnerFile.Type.Value)
    End Function
End Class
