Imports System.Text.RegularExpressions

Public Enum BorderStyles
  None = 0
  OutlineAndDropShadow = 1
  OpaqueBox = 3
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
