' Turns subtitle script text into a SubStationAlphaFile made of named blocks of typed lines. Every
' ParseFile overload reduces to a TextReader and calls FillFileContents. That method splits the
' text at "[Name]" headers and hands each other line to ParseLine. ParseLine picks a line class
' from a table keyed by file type and line key, and FillFileContents sets the file's type from the
' first ScriptType line it meets.
Imports System.Text
Imports TalvoMex.Utils.DelegateStubs
Imports System.IO

Public NotInheritable Class ScriptParser
    ''' <summary>
    ''' For each file type, maps a line key such as "Style" to a function that builds the line from
    ''' the text after the key.
    ''' </summary>
    Private Shared _creators As New Dictionary(Of SubStationAlphaFileType, Dictionary(Of String, [Function](Of ScriptLine, String)))
    Shared Sub New()
        Dim ssa As New Dictionary(Of String, [Function](Of ScriptLine, String))
        ssa.Add("Style", Function(value As String) New SSAStyleScriptLine(value))
        ssa.Add("Dialogue", Function(value As String) New SSADialogueScriptLine(value))
        ssa.Add("Format", Function(value As String) New FormatDescriptionScriptLine(value))
        _creators.Add(SubStationAlphaFileType.SSA, ssa)

        Dim ass As New Dictionary(Of String, [Function](Of ScriptLine, String))
        ass.Add("Style", Function(value As String) New ASSStyleScriptLine(value))
        ass.Add("Dialogue", Function(value As String) New ASSDialogueScriptLine(value))
        ass.Add("Format", Function(value As String) New FormatDescriptionScriptLine(value))
        _creators.Add(SubStationAlphaFileType.ASS, ass)
    End Sub

    Public Shared Function ParseLine(ByVal content As String, ByVal type As SubStationAlphaFileType) As ScriptLine
        ' Lines starting with ";" are kept as JunkScriptLine, as is any line that does not split
        ' into key and value.
        If content.StartsWith(";") Then Return New JunkScriptLine(content)
        Dim kv = Utils.SplitKeyValue(content)
        If kv.Length < 2 Then Return New JunkScriptLine(content)
        ' The key lookup is case-sensitive, so "style" falls through to a plain
        ' KeyValueScriptLine.
        If _creators(type).ContainsKey(kv(0)) Then
            Return _creators(type)(kv(0))(kv(1))
        Else
            Return New KeyValueScriptLine(kv(0), kv(1))
        End If
    End Function

    Public Shared Function ParseFile(ByVal reader As TextReader) As SubStationAlphaFile
        Dim file As New SubStationAlphaFile()
        FillFileContents(reader, file)
        Return file
    End Function

    Public Shared Function ParseFile(ByVal content As String) As SubStationAlphaFile
        ' This string is the script text itself, not a file name.
        Using sr As New StringReader(content)
            Return ParseFile(sr)
        End Using
    End Function

    Public Shared Function ParseFile(ByVal s As Stream, ByVal enc As Encoding) As SubStationAlphaFile
        ' Disposing the StreamReader also closes the caller's stream.
        Using sr As New StreamReader(s, enc)
            Return ParseFile(sr)
        End Using
    End Function

    Public Shared Function ParseFile(ByVal s As Stream) As SubStationAlphaFile
        ' Reads the rest of the stream, from its current position, into memory to detect the
        ' encoding.
        Dim rest As New MemoryStream()
        ' Only the in-memory copy is closed afterwards; s stays open, positioned at its end.
        s.CopyTo(rest)
        Dim bytes As Byte() = rest.ToArray()
        Dim enc As Encoding = TalvoMex.Utils.Utils.DetectEncoding(bytes)
        Using ms As New MemoryStream(bytes)
            Return ParseFile(ms, enc)
        End Using
    End Function

    Public Shared Function ParseFile(ByVal fileName As String, ByVal enc As Encoding) As SubStationAlphaFile
        Using sr As New StreamReader(fileName, enc)
            Return ParseFile(sr)
        End Using
    End Function

    Public Shared Sub FillFileContents(ByVal reader As TextReader, ByVal file As SubStationAlphaFile)
        If reader Is Nothing Then Throw New ArgumentNullException("reader", "reader is null.")
        If file Is Nothing Then Throw New ArgumentNullException("file", "file is null.")
        Dim script As ScriptBlock = Nothing
        Dim line As String = reader.ReadLine()
        While line IsNot Nothing
            ' A header must start with "[" in the first column, but trailing spaces after "]" are
            ' allowed; the name is the text between the first character and the last "]".
            If line.StartsWith("[") AndAlso line.TrimEnd().EndsWith("]") Then
                ' The ScriptType line must appear in the first block, because reaching a second
                ' header without it throws.
                If script IsNot Nothing AndAlso file.Type Is Nothing Then Throw New ApplicationException("Unknown script type")
                script = New ScriptBlock(line.Substring(1, line.LastIndexOf("]") - 1))
                file.Blocks.Add(script)
            Else
                ' Lines before the first header have no block and are dropped.
                If script IsNot Nothing Then
                    ' Until the type is known, lines are built with the ASS table.
                    Dim parsedLine = ParseLine(line, If(file.Type, SubStationAlphaFileType.ASS))
                    script.Lines.Add(parsedLine)
                    If file.Type Is Nothing AndAlso TypeOf parsedLine Is KeyValueScriptLine Then
                        Dim kvsl = CType(parsedLine, KeyValueScriptLine)
                        If kvsl.Key = "ScriptType" Then
                            ' The match is exact and case-sensitive, and any other value throws;
                            ' once the type is set, later ScriptType lines are not checked.
                            Select Case kvsl.Value
                                Case "v4.00"
                                    file.Type = SubStationAlphaFileType.SSA
                                Case "v4.00+"
                                    file.Type = SubStationAlphaFileType.ASS
                                Case Else
                                    Throw New NotSupportedException("Unsupported script type")
                            End Select
                        End If
                    End If
                End If
            End If

            line = reader.ReadLine()
        End While
    End Sub

    ''' <summary>
    ''' Private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()

    End Sub
End Class
