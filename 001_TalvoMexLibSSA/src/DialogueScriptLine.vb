''' <summary>
''' Base for dialogue lines: typed properties map to named fields through the inherited indexer,
''' which finds each field's position in the block's format line or in the subclass's default
''' format. Times are read with TimeSpan.Parse and written with a Utils timecode helper, margins are
''' written as four-digit numbers, and the style is resolved by name through the owning file.
''' Subclasses supply Layer and the default format.
''' </summary>
Public MustInherit Class DialogueScriptLine
    Inherits FormattedScriptLine

    Public MustOverride Overloads Property Layer() As Integer

    Public Overloads Property Start() As TimeSpan
        Get
            Return TimeSpan.Parse(Me("Start"))
        End Get
        Set(ByVal value As TimeSpan)
            Me("Start") = Utils.TimespanToTimecode(value)
        End Set
    End Property

    Public Overloads Property [End]() As TimeSpan
        Get
            Return TimeSpan.Parse(Me("End"))
        End Get
        Set(ByVal value As TimeSpan)
            Me("End") = Utils.TimespanToTimecode(value)
        End Set
    End Property

    Public Overloads Property Name() As String
        Get
            ' Uses "Name" when the current format has that field and "Actor" otherwise, so one
            ' property serves both layouts.
            Return Me(If(Me.Format.ContainsField("Name"), "Name", "Actor"))
        End Get
        Set(ByVal value As String)
            Me(If(Me.Format.ContainsField("Name"), "Name", "Actor")) = value
        End Set
    End Property

    Public Overloads Property MarginLeft() As Integer
        Get
            Return Integer.Parse(Me("MarginL"))
        End Get
        Set(ByVal value As Integer)
            ' Zero-padded to four digits, so 15 is stored as "0015".
            Me("MarginL") = value.ToString("D4")
        End Set
    End Property

    Public Overloads Property MarginRight() As Integer
        Get
            Return Integer.Parse(Me("MarginR"))
        End Get
        Set(ByVal value As Integer)
            Me("MarginR") = value.ToString("D4")
        End Set
    End Property

    Public Overloads Property MarginVertical() As Integer
        Get
            Return Integer.Parse(Me("MarginV"))
        End Get
        Set(ByVal value As Integer)
            Me("MarginV") = value.ToString("D4")
        End Set
    End Property

    Public Overloads Property Effect() As String
        Get
            Return Me("Effect")
        End Get
        Set(ByVal value As String)
            Me("Effect") = value
        End Set
    End Property

    Public Overloads Property Text() As String
        Get
            Return Me("Text")
        End Get
        Set(ByVal value As String)
            Me("Text") = value
        End Set
    End Property

    Public Property Style() As StyleScriptLine
        Get
            If OwnerFile Is Nothing Then
                Throw New InvalidOperationException("This line is not assosiated with a file")
            Else
                ' Leading asterisks are stripped before the lookup, so a stored "*Default" finds
                ' the style named "Default".
                Return OwnerFile.GetStyleByName(Me("Style").TrimStart("*"c))
            End If
        End Get
        Set(ByVal value As StyleScriptLine)
            ' Only the style's name is stored, and unlike the getter this needs no owning file.
            Me("Style") = value.Name
        End Set
    End Property

    Public Property StyleName() As String
        Get
            Return Me("Style")
        End Get
        Set(ByVal value As String)
            Me("Style") = value
        End Set
    End Property

    Public Sub New(ByVal content As String)
        Me.New(content, False)
    End Sub

    Public Sub New(ByVal content As String, ByVal fullLine As Boolean)
        ' With fullLine the content still carries its key, so only the second part from
        ' Utils.SplitKeyValue is kept; the key is set to "Dialogue" in both cases.
        MyBase.New("Dialogue", If(fullLine, Utils.SplitKeyValue(content)(1), content))
    End Sub

    Protected Overrides ReadOnly Property FieldCount() As Integer
        Get
            ' Ten values per line: the base passes this count to Utils.SplitByComma and rejects
            ' value lists of any other size.
            Return 10
        End Get
    End Property

End Class
