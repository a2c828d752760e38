''' <summary>
''' Typed accessors over named fields. Each numeric getter throws if the field text is not an
''' integer.
''' </summary>
Public MustInherit Class StyleScriptLine
    Inherits FormattedScriptLine

    ''' <summary>
    ''' The four colour properties are abstract, so each subclass decides how a colour is read from
    ''' and written to its field text.
    ''' </summary>
    Public MustOverride Property PrimaryColor() As SSAColor
    Public MustOverride Property SecondaryColor() As SSAColor
    Public MustOverride Property OutlineColor() As SSAColor
    Public MustOverride Property BackColor() As SSAColor

    ''' <summary>
    ''' Each property reads and writes a field through the default indexer inherited from
    ''' FormattedScriptLine. The field keys do not always match the property names, for example
    ''' FontName uses "Fontname" and MarginLeft uses "MarginL".
    ''' </summary>
    Public Property Name() As String
        Get
            Return Me("Name")
        End Get
        Set(ByVal value As String)
            Me("Name") = value
        End Set
    End Property

    Public Property FontName() As String
        Get
            Return Me("Fontname")
        End Get
        Set(ByVal value As String)
            Me("Fontname") = value
        End Set
    End Property

    Public Property FontSize() As Integer
        Get
            ' The setter writes value.ToString(), so a written integer reads back unchanged. Text
            ' such as "12.5" makes the getter throw a FormatException.
            Return Integer.Parse(Me("Fontsize"))
        End Get
        Set(ByVal value As Integer)
            Me("Fontsize") = value.ToString()
        End Set
    End Property

    Public Property Bold() As Boolean
        Get
            ' Any non-zero value reads as True, while True is written back as "-1".
            Return Integer.Parse(Me("Bold")) <> 0
        End Get
        Set(ByVal value As Boolean)
            Me("Bold") = If(value, "-1", "0")
        End Set
    End Property

    Public Property Italic() As Boolean
        Get
            ' Italic follows the same rule as Bold: a stored "1" reads as True, but setting True
            ' writes "-1".
            Return Integer.Parse(Me("Italic")) <> 0
        End Get
        Set(ByVal value As Boolean)
            Me("Italic") = If(value, "-1", "0")
        End Set
    End Property

    Public Property BorderStyle() As BorderStyles
        Get
            ' CType to an enum does not check membership, so a stored number with no matching
            ' BorderStyles member still converts without error.
            Return CType(Integer.Parse(Me("BorderStyle")), BorderStyles)
        End Get
        Set(ByVal value As BorderStyles)
            ' The "D" format writes the enum's number, not its name.
            Me("BorderStyle") = value.ToString("D")
        End Set
    End Property

    Public Property Outline() As Integer
        Get
            Return Integer.Parse(Me("Outline"))
        End Get
        Set(ByVal value As Integer)
            Me("Outline") = value.ToString()
        End Set
    End Property

    Public Property Shadow() As Integer
        Get
            Return Integer.Parse(Me("Shadow"))
        End Get
        Set(ByVal value As Integer)
            Me("Shadow") = value.ToString()
        End Set
    End Property

    Public Property Alignment() As Alignments
        Get
            ' As with BorderStyle, any integer converts, including one that matches no Alignments
            ' member. The setter writes the number with "D", so the getter can parse it back.
            Return CType(Integer.Parse(Me("Alignment")), Alignments)
        End Get
        Set(ByVal value As Alignments)
            Me("Alignment") = value.ToString("D")
        End Set
    End Property

    Public Property MarginLeft() As Integer
        Get
            ' The three margin properties share the integer parse-and-write pattern of FontSize,
            ' each under its own short key.
            Return Integer.Parse(Me("MarginL"))
        End Get
        Set(ByVal value As Integer)
            Me("MarginL") = value.ToString()
        End Set
    End Property

    Public Property MarginRight() As Integer
        Get
            Return Integer.Parse(Me("MarginR"))
        End Get
        Set(ByVal value As Integer)
            Me("MarginR") = value.ToString()
        End Set
    End Property

    Public Property MarginVertical() As Integer
        Get
            Return Integer.Parse(Me("MarginV"))
        End Get
        Set(ByVal value As Integer)
            Me("MarginV") = value.ToString()
        End Set
    End Property

    Public Property Charset() As Charsets
        Get
            ' CByte throws OverflowException for values outside 0–255.
            Return CType(CByte(Integer.Parse(Me("Encoding"))), Charsets)
        End Get
        Set(ByVal value As Charsets)
            ' "D" writes the numeric value, so the getter's Integer.Parse and CByte can read it
            ' back.
            Me("Encoding") = value.ToString("D")
        End Set
    End Property


    Public Sub New(ByVal content As String)
        ' This overload treats content as the value part only, never as a whole "Style: ..." line.
        Me.New(content, False)
    End Sub

    ''' <summary>
    ''' Both forms pass "Style" to the base constructor as the line's key.
    ''' </summary>
    Public Sub New(ByVal content As String, ByVal fullLine As Boolean)
        ' With fullLine True, content is a whole "Style: ..." line and the key part is dropped.
        ' Otherwise content is only the value part.
        MyBase.New("Style", If(fullLine, Utils.SplitKeyValue(content)(1), content))
    End Sub
End Class
