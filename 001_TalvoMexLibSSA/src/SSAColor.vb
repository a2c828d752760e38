' Holds one subtitle colour as four immutable bytes and converts it between the two hex text forms
' and System.Drawing.Color. The regexes read text through ParseSSA and ParseASS, and ToString
' writes it back. Both forms list blue, green and red from left to right, and the ASS form puts
' alpha first. Alpha runs the other way from Drawing.Color, so the conversion operators invert it.
Imports System.Text.RegularExpressions
Imports System.Globalization

Public Structure SSAColor
    ''' <summary>
    ''' Matches "&amp;H", three hex pairs and an optional trailing "&amp;" in either letter case;
    ''' "&amp;H563412" is blue 56, green 34, red 12.
    ''' </summary>
    Private Shared ReadOnly _ssaColor As New Regex("^\&H([0-9A-F][0-9A-F])([0-9A-F][0-9A-F])([0-9A-F][0-9A-F])\&?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)
    ''' <summary>
    ''' Same as the SSA pattern with a leading alpha pair: "&amp;H80563412" gives alpha 80, blue 56,
    ''' green 34, red 12.
    ''' </summary>
    Private Shared ReadOnly _assColor As New Regex("^\&H([0-9A-F][0-9A-F])([0-9A-F][0-9A-F])([0-9A-F][0-9A-F])([0-9A-F][0-9A-F])\&?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline)

    Private ReadOnly _r As Byte
    Public ReadOnly Property R() As Byte
        Get
            Return _r
        End Get
    End Property

    Private ReadOnly _g As Byte
    Public ReadOnly Property G() As Byte
        Get
            Return _g
        End Get
    End Property

    Private ReadOnly _b As Byte
    Public ReadOnly Property B() As Byte
        Get
            Return _b
        End Get
    End Property

    Private ReadOnly _a As Byte
    Public ReadOnly Property A() As Byte
        Get
            Return _a
        End Get
    End Property


    Public Sub New(ByVal a As Byte, ByVal r As Byte, ByVal g As Byte, ByVal b As Byte)
        Me._a = a
        Me._r = r
        Me._g = g
        Me._b = b
    End Sub

    Public Sub New(ByVal a As Byte, ByVal baseColor As SSAColor)
        Me._a = a
        Me._r = baseColor.R
        Me._g = baseColor.G
        Me._b = baseColor.B
    End Sub


    Public Shared Narrowing Operator CType(ByVal o As SSAColor) As Drawing.Color
        ' Byte Not gives 255 minus alpha, so alpha 0 becomes opaque 255 and alpha 64 becomes 191.
        Return Drawing.Color.FromArgb(Not o.A, o.R, o.G, o.B)
    End Operator

    Public Shared Narrowing Operator CType(ByVal obj As Drawing.Color) As SSAColor
        Return New SSAColor(Not obj.A, obj.R, obj.G, obj.B)
    End Operator


    Public Overrides Function ToString() As String
        Return ToString(SubStationAlphaFileType.ASS)
    End Function

    Public Overloads Function ToString(ByVal type As SubStationAlphaFileType) As String
        Const ToStringFormat As String = "&H{0}{1:X2}{2:X2}{3:X2}"
        ' With A=80, R=12, G=34, B=56 this gives "&H80563412" for ASS and "&H563412" for SSA, and
        ' the matching parser reads either one back.
        Return String.Format(ToStringFormat, If(type = SubStationAlphaFileType.ASS, A.ToString("X2"), ""), B, G, R)
    End Function

    ''' <summary>
    ''' SSA text carries no alpha, so the caller supplies it.
    ''' </summary>
    Public Shared Function ParseSSA(ByVal colorStr As String, ByVal alpha As Byte) As SSAColor
        Dim match As Match = _ssaColor.Match(colorStr)

        If Not match.Success Then
            Throw New ArgumentException("Invalid color string", "colorStr")
        Else
            Return New SSAColor(alpha, ParseHexByte(match.Groups(3).Value), ParseHexByte(match.Groups(2).Value), ParseHexByte(match.Groups(1).Value))
        End If
    End Function

    Public Shared Function ParseASS(ByVal colorStr As String) As SSAColor
        Dim match As Match = _assColor.Match(colorStr)

        If Not match.Success Then
            Throw New ArgumentException("Invalid color string", "colorStr")
        Else
            Return New SSAColor(ParseHexByte(match.Groups(1).Value), ParseHexByte(match.Groups(4).Value), ParseHexByte(match.Groups(3).Value), ParseHexByte(match.Groups(2).Value))
        End If
    End Function

    Private Shared Function ParseHexByte(ByVal s As String) As Byte
        ' Each group is exactly two hex digits, so the value always fits in a byte.
        Return Byte.Parse(s, NumberStyles.HexNumber)
    End Function

End Structure
