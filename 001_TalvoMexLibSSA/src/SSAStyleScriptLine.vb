''' <summary>
''' Style line for the SSA format with 18 fields. Its colour properties read and write the colour
''' fields as SSA hex text, and all four colours share the single "AlphaLevel" field as their alpha.
''' </summary>
Public Class SSAStyleScriptLine
    Inherits StyleScriptLine

    Public Overrides ReadOnly Property DefaultFormat() As FormatDescriptionScriptLine
        Get
            ' As a per-instance Static local, the format is built from the resource once per line,
            ' on first read.
            Static format As New FormatDescriptionScriptLine(My.Resources.SSAStyleDefaultFormat)
            Return format
        End Get
    End Property

    Protected Overrides ReadOnly Property FieldCount() As Integer
        Get
            Return 18
        End Get
    End Property

    Public Overrides Property PrimaryColor() As SSAColor
        Get
            ' AlphaLevel is decimal text, so Byte.Parse throws on anything that is not a number
            ' from 0 to 255.
            Return Utils.ParseColorSSA(Me("PrimaryColour"), Byte.Parse(Me("AlphaLevel")))
        End Get
        Set(ByVal value As SSAColor)
            Me("PrimaryColour") = Utils.ToSSAColorString(value)
            ' Only this setter stores alpha, and because AlphaLevel is shared, it also changes the
            ' alpha that the other three colours read back.
            Me("AlphaLevel") = value.A.ToString()
        End Set
    End Property

    Public Overrides Property SecondaryColor() As SSAColor
        Get
            Return Utils.ParseColorSSA(Me("SecondaryColour"), Byte.Parse(Me("AlphaLevel")))
        End Get
        Set(ByVal value As SSAColor)
            ' value.A is not stored, so reading this colour back returns the current AlphaLevel
            ' instead.
            Me("SecondaryColour") = Utils.ToSSAColorString(value)
        End Set
    End Property

    Public Overrides Property OutlineColor() As SSAColor
        Get
            ' The outline colour is kept in the "TertiaryColour" field.
            Return Utils.ParseColorSSA(Me("TertiaryColour"), Byte.Parse(Me("AlphaLevel")))
        End Get
        Set(ByVal value As SSAColor)
            Me("TertiaryColour") = Utils.ToSSAColorString(value)
        End Set
    End Property

    Public Overrides Property BackColor() As SSAColor
        Get
            Return Utils.ParseColorSSA(Me("BackColour"), Byte.Parse(Me("AlphaLevel")))
        End Get
        Set(ByVal value As SSAColor)
            Me("BackColour") = Utils.ToSSAColorString(value)
        End Set
    End Property

    Public Sub New(ByVal content As String)
        MyBase.New(content)
    End Sub

    Public Sub New(ByVal content As String, ByVal fullLine As Boolean)
        MyBase.New(content, fullLine)
    End Sub
End Class
