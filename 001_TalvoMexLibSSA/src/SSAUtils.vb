Imports System.Text.RegularExpressions

Public Enum BorderStyles
  None = 0
  OutlineAndDropShadow = 1
  OpaqueBox = 3
End Enum

''' <summary>
''' A style's Alignment field. ASS places it as on a numeric keypad; SSA keeps 1 to 3 for the
''' bottom, adds 4 for the top and 8 for the middle. Any other number is kept as it is.
''' </summary>
Public Enum Alignments
  BottomLeft = 1
  BottomCenter = 2
  BottomRight = 3
  MiddleLeft = 4
  MiddleCenter = 5
  MiddleRight = 6
  TopLeft = 7
  TopCenter = 8
  TopRight = 9
  SSATopLeft = 5
  SSATopCenter = 6
  SSATopRight = 7
  SSAMiddleLeft = 9
  SSAMiddleCenter = 10
  SSAMiddleRight = 11
End Enum

''' <summary>
''' A style's Encoding field: the Windows character set number. Any other byte is kept as it is.
''' </summary>
Public Enum Charsets As Byte
  ANSI = 0
  [Default] = 1
  Symbol = 2
  Mac = 77
  ShiftJIS = 128
  Hangeul = 129
  Johab = 130
  GB2312 = 134
  ChineseBig5 = 136
  Greek = 161
  Turkish = 162
  Vietnamese = 163
  Hebrew = 177
  Arabic = 178
  Baltic = 186
  Russian = 204
  Thai = 222
  EastEurope = 238
  OEM = 255
End Enum

Public Enum SubStationAlphaFileType
  SSA = 0
  ASS = 1
End Enum

Public NotInheritable Class Utils
  Private Sub New()
  End Sub

  Private Shared ReadOnly _commaSplitter As New Regex("\s*,\s*", RegexOptions.Compiled Or RegexOptions.Singleline)
  Private Shared ReadOnly _keyValueSplitter As New Regex("\:\s*", RegexOptions.Compiled Or RegexOptions.Singleline)
  Private Shared ReadOnly _blockName As New Regex("^\[[^\]]+\]\s*$", RegexOptions.Compiled Or RegexOptions.Singleline)

  Public Shared Function SplitKeyValue(ByVal str As String) As String()
    ' Splits at the first colon only and removes whitespace after it, so "Title: a: b" gives
    ' "Title" and "a: b".
    Return _keyValueSplitter.Split(str, 2)
  End Function

  Public Shared Function TimespanToTimecode(ByVal time As TimeSpan) As String
    ' Keeps only centiseconds, rounding down: 1:02:03.456 gives "1:02:03.45". Hours is the
    ' TimeSpan's hours component alone.
    Return String.Format("{0}:{1:D2}:{2:D2}.{3:D2}", time.Hours, time.Minutes, time.Seconds, CInt(Math.Floor(time.Milliseconds / 10)))
  End Function

  Public Shared Function SplitByComma(ByVal str As String) As String()
    ' A count of 0 means no limit.
    Return SplitByComma(str, 0)
  End Function

  ''' <summary>
  ''' Count limits the pieces, and the last piece keeps any further commas. Whitespace around each
  ''' comma is removed.
  ''' </summary>
  Public Shared Function SplitByComma(ByVal str As String, ByVal count As Integer) As String()
    Return _commaSplitter.Split(str, count)
  End Function

  Public Shared Function ParseColorSSA(ByVal colorStr As String, ByVal alpha As Byte) As SSAColor
    Return SSAColor.ParseSSA(colorStr, alpha)
  End Function

  Public Shared Function ParseColorASS(ByVal colorStr As String) As SSAColor
    Return SSAColor.ParseASS(colorStr)
  End Function

  Public Shared Function ToSSAColorString(ByVal c As SSAColor) As String
    Return c.ToString(SubStationAlphaFileType.SSA)
  End Function

  Public Shared Function ToASSColorString(ByVal c As SSAColor) As String
    Return c.ToString(SubStationAlphaFileType.ASS)
  End Function

End Class
