''' <summary>
''' Style line in the ASS flavour: each property reads or writes one named field through the
''' inherited name indexer, converting between the stored text and a typed value. Colours go through
''' the ASS colour helpers in Utils, flags are stored as "-1" or "0", scales and spacing as plain
''' integers, and the angle with invariant culture. The field count of 23 fixes how many values a
''' line must hold, and the default format is used when the owning block has no format line of its
''' own.
''' </summary>
Public Class ASSStyleScriptLine
    Inherits StyleScriptLine

    ''' <summary>
    ''' Field names use the spelling "Colour"; the format line must contain that spelling, although
    ''' the lookup ignores case.
    ''' </summary>
    Public Overrides Property BackColor() As SSAColor
        Get
            Return Utils.ParseColorASS(Me("BackColour"))
        End Get
        Set(ByVal value As SSAColor)
            Me("BackColour") = Utils.ToASSColorString(value)
        End Set
    End Property

    Public Overrides Property OutlineColor() As SSAColor
        Get
            Return Utils.ParseColorASS(Me("OutlineColour"))
        End Get
        Set(ByVal value As SSAColor)
            Me("OutlineColour") = Utils.ToASSColorString(value)
        End Set
    End Property

    Public Overrides Property PrimaryColor() As SSAColor
        Get
            Return Utils.ParseColorASS(Me("PrimaryColour"))
        End Get
        Set(ByVal value As SSAColor)
            Me("PrimaryColour") = Utils.ToASSColorString(value)
        End Set
    End Property

    Public Overrides Property SecondaryColor() As SSAColor
        Get
            Return Utils.ParseColorASS(Me("SecondaryColour"))
        End Get
        Set(ByVal value As SSAColor)
            Me("SecondaryColour") = Utils.ToASSColorString(value)
        End Set
    End Property

    ''' <summary>
    ''' Any non-zero integer reads as True, while writes store "-1" for True and "0" for False; a
    ''' non-numeric field makes Integer.Parse throw.
    ''' </summary>
    Public Overloads Property Underline() As Boolean
        Get
            Return Integer.Parse(Me("Underline")) <> 0
        End Get
        Set(ByVal value As Boolean)
            Me("Underline") = If(value, "-1", "0")
        End Set
    End Property


    Public Overloads Property StrikeOut() As Boolean
        Get
            Return Integer.Parse(Me("StrikeOut")) <> 0
        End Get
        Set(ByVal value As Boolean)
            Me("StrikeOut") = If(value, "-1", "0")
        End Set
    End Property

    ''' <summary>
    ''' Parsed as a whole integer, so a stored value such as "100.5" throws FormatException.
    ''' </summary>
    Public Overloads Property ScaleX() As Integer
        Get
            Return Integer.Parse(Me("ScaleX"))
        End Get
        Set(ByVal value As Integer)
            Me("ScaleX") = value.ToString
        End Set
    End Property

    Public Overloads Property ScaleY() As Integer
        Get
            Return Integer.Parse(Me("ScaleY"))
        End Get
        Set(ByVal value As Integer)
            Me("ScaleY") = value.ToString
        End Set
    End Property

    Public Overloads Property Spacing() As Integer
        Get
            Return Integer.Parse(Me("Spacing"))
        End Get
        Set(ByVal value As Integer)
            Me("Spacing") = value.ToString
        End Set
    End Property

    Public Overloads Property Angle() As Single
        Get
            Return Single.Parse(Me("Angle"), Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal value As Single)
            ' Two decimals, e.g. 12.345 is stored as "12.35". Both parse and format use a point
            ' as the decimal separator, whatever the current culture.
            Me("Angle") = value.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        End Set
    End Property

    ''' <summary>
    ''' Must equal the number of values a style line carries, because the base class rejects any
    ''' value list of a different size.
    ''' </summary>
    Protected Overrides ReadOnly Property FieldCount() As Integer
        Get
            Return 23
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultFormat() As FormatDescriptionScriptLine
        Get
            ' Built once per instance on first access, from a resource string passed to the format
            ' line's parser.
            Static ret As FormatDescriptionScriptLine = New FormatDescriptionScriptLine(My.Resources.ASSStyleDefaultFormat)
            Return ret
        End Get
    End Property

    Public Sub New(ByVal content As String)
        MyBase.New(content)
    End Sub

    Public Sub New(ByVal content As String, ByVal fullLine As Boolean)
        MyBase.New(content, fullLine)
    End Sub
End Class
