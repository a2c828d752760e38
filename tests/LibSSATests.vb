Imports System.Drawing
Imports System.IO
Imports System.Text
Imports TalvoMex.LibSSA
Imports Xunit

''' <summary>
''' Fixtures shared by the test classes below: the style and event format lines, a whole ASS and a
''' whole SSA script, one bare ASS dialogue value, and Shape, which flattens a parsed file into one
''' string so that two parses can be compared with a single Assert.Equal.
''' </summary>
Public Module Scripts
    ''' <summary>
    ''' Twenty-three field names. An ASS Style line must carry the same number of values, and
    ''' ParseLinePicksTheLineClassByKeyAndType builds one from 23 zeros.
    ''' </summary>
    Public Const ASSStyleFormat As String = "Name, Fontname, Fontsize, PrimaryColour, SecondaryColour, OutlineColour, BackColour, Bold, Italic, Underline, StrikeOut, ScaleX, ScaleY, Spacing, Angle, BorderStyle, Outline, Shadow, Alignment, MarginL, MarginR, MarginV, Encoding"
    ''' <summary>
    ''' Eighteen field names, with TertiaryColour and AlphaLevel in place of the ASS-only fields.
    ''' SSA style lines carry 18 values.
    ''' </summary>
    Public Const SSAStyleFormat As String = "Name, Fontname, Fontsize, PrimaryColour, SecondaryColour, TertiaryColour, BackColour, Bold, Italic, BorderStyle, Outline, Shadow, Alignment, MarginL, MarginR, MarginV, AlphaLevel, Encoding"
    ''' <summary>
    ''' Ten fields. The SSA events block that Create builds uses the same list with Marked in place
    ''' of Layer.
    ''' </summary>
    Public Const ASSEventFormat As String = "Layer, Start, End, Style, Name, MarginL, MarginR, MarginV, Effect, Text"

    ''' <summary>
    ''' This script covers the cases the parser must handle: a ";" comment, a non-ASCII "día" for
    ''' the encoding tests, blank lines between blocks, zero-padded margins, a style name with a
    ''' leading "*", and a Text value that itself holds commas.
    ''' </summary>
    Public Const ASS As String = "[Script Info]" & vbCrLf & _
        "; made by hand" & vbCrLf & _
        "Title: Sample día" & vbCrLf & _
        "ScriptType: v4.00+" & vbCrLf & _
        "" & vbCrLf & _
        "[V4+ Styles]" & vbCrLf & _
        "Format: " & ASSStyleFormat & vbCrLf & _
        "Style: Default,Arial,20,&H00FFFFFF,&H000000FF,&H40000000,&H80102030,-1,0,1,0,100,90,2,5.50,1,2,3,2,10,11,12,0" & vbCrLf & _
        "" & vbCrLf & _
        "[Events]" & vbCrLf & _
        "Format: " & ASSEventFormat & vbCrLf & _
        "Dialogue: 1,0:00:01.00,0:00:03.50,*default,Bob,0001,0002,0003,Karaoke,Hello, world, again" & vbCrLf

    ''' <summary>
    ''' This SSA script has no blank lines and six-digit colours, with the alpha given once as
    ''' AlphaLevel 64. Its event format names the first and fifth fields Marked and Actor rather
    ''' than Layer and Name.
    ''' </summary>
    Public Const SSA As String = "[Script Info]" & vbCrLf & _
        "ScriptType: v4.00" & vbCrLf & _
        "[V4 Styles]" & vbCrLf & _
        "Format: " & SSAStyleFormat & vbCrLf & _
        "Style: Default,Tahoma,24,&H00FFFF,&H0000FF,&H000000,&H102030,0,-1,3,1,0,6,20,20,15,64,128" & vbCrLf & _
        "[Events]" & vbCrLf & _
        "Format: Marked, Start, End, Style, Actor, MarginL, MarginR, MarginV, Effect, Text" & vbCrLf & _
        "Dialogue: Marked=1,0:00:02.00,0:00:04.00,Default,Ann,0000,0000,0000,,Hi" & vbCrLf

    ''' <summary>
    ''' These are the ten dialogue values without the "Dialogue: " key. Tests prepend the key when a
    ''' whole line is needed.
    ''' </summary>
    Public Const ASSDialogue As String = "0,0:00:00.00,0:00:01.00,Default,,0,0,0,,x"

    ''' <summary>
    ''' Gives "Type|[Block]|LineClass=Content|...", for example "ASS|[Script Info]|JunkScriptLine=;
    ''' made by hand|...". The class name in each entry shows which line type the parser picked.
    ''' </summary>
    Public Function Shape(ByVal file As SubStationAlphaFile) As String
        Dim sb As New StringBuilder(file.Type.ToString())
        For Each block As ScriptBlock In file.Blocks
            sb.AppendFormat("|[{0}]", block.BlockName)
            For Each line As ScriptLine In block.Lines
                ' Lines whose Content is "" are left out, so blank lines never appear in the
                ' shape.
                If line.Content <> "" Then sb.AppendFormat("|{0}={1}", line.GetType().Name, line.Content)
            Next
        Next
        Return sb.ToString()
    End Function
End Module

''' <summary>
''' A stream whose Read hands back at most seven bytes at a time.
''' </summary>
Public Class TrickleStream
    Inherits MemoryStream

    ''' <summary>
    ''' This is a MemoryStream over the given bytes. Its Position can be moved before parsing to
    ''' start it partway in.
    ''' </summary>
    Public Sub New(ByVal bytes As Byte())
        MyBase.New(bytes)
    End Sub

    ''' <summary>
    ''' A request for 4096 bytes gets back 7. Anything that reads the stream must keep calling Read
    ''' until it returns 0 to get the whole script.
    ''' </summary>
    Public Overrides Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) As Integer
        Return MyBase.Read(buffer, offset, Math.Min(count, 7))
    End Function
End Class

Public Class ParserTests
    <Fact>
    Public Sub ParsesWholeScriptsFromEverySource()
        ' The expected shape shows how each line is classified. The ";" line becomes
        ' JunkScriptLine, Script Info entries become KeyValueScriptLine, Format lines become
        ' FormatDescriptionScriptLine, and Style and Dialogue lines get the ASS-specific classes.
        Dim expected As String = Shape(ScriptParser.ParseFile(ASS))
        Assert.Equal("ASS|[Script Info]|JunkScriptLine=; made by hand|KeyValueScriptLine=Title: Sample día|KeyValueScriptLine=ScriptType: v4.00+" & _
                     "|[V4+ Styles]|FormatDescriptionScriptLine=Format: " & ASSStyleFormat & _
                     "|ASSStyleScriptLine=Style: Default,Arial,20,&H00FFFFFF,&H000000FF,&H40000000,&H80102030,-1,0,1,0,100,90,2,5.50,1,2,3,2,10,11,12,0" & _
                     "|[Events]|FormatDescriptionScriptLine=Format: " & ASSEventFormat & _
                     "|ASSDialogueScriptLine=Dialogue: 1,0:00:01.00,0:00:03.50,*default,Bob,0001,0002,0003,Karaoke,Hello, world, again", expected)
        ' The same text must give the same shape from every source: a string, a TextReader,
        ' streams in several encodings, a file, and a stream read in small pieces.
        Assert.Equal(expected, Shape(ScriptParser.ParseFile(New StringReader(ASS))))
        ' This is UTF-8 without a byte-order mark, so the "í" in "día" must be recognised from the
        ' bytes alone.
        Assert.Equal(expected, Shape(ScriptParser.ParseFile(New MemoryStream(New UTF8Encoding(False).GetBytes(ASS)))))
        ' GetPreamble gives the UTF-16 little-endian byte-order mark, which is put in front of the
        ' encoded text.
        Assert.Equal(expected, Shape(ScriptParser.ParseFile(New MemoryStream(Encoding.Unicode.GetPreamble().Concat(Encoding.Unicode.GetBytes(ASS)).ToArray()))))
        Dim path As String = IO.Path.GetTempFileName()
        ' Code page 1252 stores "í" as a single byte that is not valid UTF-8 on its own, so the
        ' encoding is passed explicitly when parsing.
        IO.File.WriteAllText(path, ASS, Encoding.GetEncoding(1252))
        Assert.Equal(expected, Shape(ScriptParser.ParseFile(path, Encoding.GetEncoding(1252))))
        IO.File.Delete(path)
        ' The four "junk" bytes come first and Position skips them. The matching shape shows that
        ' parsing starts at the stream's current position and copes with 7-byte reads.
        Dim offset As New TrickleStream(Encoding.UTF8.GetBytes("junk" & ASS))
        offset.Position = 4
        Assert.Equal(expected, Shape(ScriptParser.ParseFile(offset)))

        Dim ssaFile As SubStationAlphaFile = ScriptParser.ParseFile(SSA)
        Assert.Equal(SubStationAlphaFileType.SSA, ssaFile.Type)
        ' Lines(0) is the Format line, so the first style is at index 1.
        Assert.IsType(Of SSAStyleScriptLine)(ssaFile.StyleBlock.Lines(1))
        Assert.IsType(Of SSADialogueScriptLine)(ssaFile.DialogueBlock.Lines(1))
    End Sub

    <Fact>
    Public Sub RefusesUnknownOrLateScriptType()
        ' An unrecognised ScriptType value is expected to fail with NotSupportedException.
        Assert.Throws(Of NotSupportedException)(Function() ScriptParser.ParseFile("[Script Info]" & vbLf & "ScriptType: v5.00"))
        ' Here [Events] begins before any ScriptType has been seen, which the test expects to fail
        ' with ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() ScriptParser.ParseFile("[Script Info]" & vbLf & "Title: x" & vbLf & "[Events]"))
    End Sub

    <Fact>
    Public Sub ParseLinePicksTheLineClassByKeyAndType()
        ' The counts 23 and 18 match the ASS and SSA style formats, so each line is valid only for
        ' its own file type.
        Dim assStyle As String = "Style: " & String.Join(",", Enumerable.Repeat("0", 23))
        Dim ssaStyle As String = "Style: " & String.Join(",", Enumerable.Repeat("0", 18))
        ' A leading ";" makes the line a comment even though "Style:" follows.
        Assert.IsType(Of JunkScriptLine)(ScriptParser.ParseLine("; Style: x", SubStationAlphaFileType.ASS))
        Assert.IsType(Of JunkScriptLine)(ScriptParser.ParseLine("no key", SubStationAlphaFileType.ASS))
        ' The lower-case key gives a plain key/value line rather than a style line. The value is
        ' split at the first colon only, so it keeps "a: b".
        Dim kv = Assert.IsType(Of KeyValueScriptLine)(ScriptParser.ParseLine("style: a: b", SubStationAlphaFileType.ASS))
        Assert.Equal("style|a: b", kv.Key & "|" & kv.Value)
        Assert.IsType(Of FormatDescriptionScriptLine)(ScriptParser.ParseLine("Format: a, b", SubStationAlphaFileType.SSA))
        Assert.IsType(Of ASSStyleScriptLine)(ScriptParser.ParseLine(assStyle, SubStationAlphaFileType.ASS))
        Assert.IsType(Of SSAStyleScriptLine)(ScriptParser.ParseLine(ssaStyle, SubStationAlphaFileType.SSA))
        Assert.IsType(Of ASSDialogueScriptLine)(ScriptParser.ParseLine("Dialogue: " & ASSDialogue, SubStationAlphaFileType.ASS))
        ' The same dialogue text gives a different class under SSA, so the file type, not the
        ' values, picks the class.
        Assert.IsType(Of SSADialogueScriptLine)(ScriptParser.ParseLine("Dialogue: " & ASSDialogue, SubStationAlphaFileType.SSA))
        ' An 18-value style under ASS is refused with ArgumentException rather than kept as a junk
        ' line.
        Assert.Throws(Of ArgumentException)(Function() ScriptParser.ParseLine(ssaStyle, SubStationAlphaFileType.ASS))
    End Sub
End Class

Public Class FileTests
    <Fact>
    Public Sub CreateBuildsTheRequiredBlocks()
        ' For ASS, Create gives five Script Info entries, with PlayResX and PlayResY taken from
        ' the arguments, then style and event blocks holding only their Format lines.
        Assert.Equal("ASS|[Script Info]|KeyValueScriptLine=ScriptType: v4.00+|KeyValueScriptLine=Collisions: Normal|KeyValueScriptLine=PlayResX: 640|KeyValueScriptLine=PlayResY: 480|KeyValueScriptLine=Timer: 100.0000" & _
                     "|[V4+ Styles]|FormatDescriptionScriptLine=Format: " & ASSStyleFormat & _
                     "|[Events]|FormatDescriptionScriptLine=Format: " & ASSEventFormat, _
                     Shape(SubStationAlphaFile.Create(SubStationAlphaFileType.ASS, 640, 480)))
        ' For SSA the style block is headed [V4 Styles] and the event format starts with Marked.
        Assert.Equal("SSA|[Script Info]|KeyValueScriptLine=ScriptType: v4.00|KeyValueScriptLine=Collisions: Normal|KeyValueScriptLine=PlayResX: 320|KeyValueScriptLine=PlayResY: 240|KeyValueScriptLine=Timer: 100.0000" & _
                     "|[V4 Styles]|FormatDescriptionScriptLine=Format: " & SSAStyleFormat & _
                     "|[Events]|FormatDescriptionScriptLine=Format: " & ASSEventFormat.Replace("Layer", "Marked"), _
                     Shape(SubStationAlphaFile.Create(SubStationAlphaFileType.SSA, 320, 240)))
    End Sub

    <Fact>
    Public Sub SaveThenParseKeepsBlocksLinesAndFields()
        Dim file As SubStationAlphaFile = ScriptParser.ParseFile(ASS)
        Dim ms As New MemoryStream()
        file.Save(ms)
        Dim bytes As Byte() = ms.ToArray()
        ' With no encoding given, Save writes the UTF-16 little-endian byte-order mark FF FE,
        ' followed by "[" as two bytes.
        Assert.Equal(New Byte() {&HFF, &HFE, Asc("["), 0}, bytes.Take(4).ToArray())
        Assert.Equal(Shape(file), Shape(ScriptParser.ParseFile(New MemoryStream(bytes))))

        Dim path As String = IO.Path.GetTempFileName()
        file.Save(path, Encoding.UTF8)
        Assert.Equal(Shape(file), Shape(ScriptParser.ParseFile(path, Encoding.UTF8)))
        file.Save(path)
        ' The file saved without an encoding is read back as Encoding.Unicode, the same default
        ' seen in the stream case above.
        Assert.Equal(Shape(file), Shape(ScriptParser.ParseFile(path, Encoding.Unicode)))
        IO.File.Delete(path)
    End Sub

    <Fact>
    Public Sub OwnershipIsSingleAndFollowsMembership()
        Dim a As SubStationAlphaFile = ScriptParser.ParseFile(ASS)
        Dim b As SubStationAlphaFile = SubStationAlphaFile.Create(SubStationAlphaFileType.ASS, 1, 1)
        Dim events As ScriptBlock = a.DialogueBlock
        Dim dialogue As ScriptLine = events.Lines(1)
        ' A block or line already owned by file a cannot be added to file b. Each attempt throws
        ' InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() b.Blocks.Add(events))
        Assert.Throws(Of InvalidOperationException)(Sub() b.DialogueBlock.Lines.Add(dialogue))
        ' The line reaches its file through its block.
        Assert.Same(a, dialogue.OwnerFile)

        ' A clone keeps the class and content but belongs to no block.
        Dim copy = Assert.IsType(Of ASSDialogueScriptLine)(dialogue.Clone())
        Assert.Equal(dialogue.Content, copy.Content)
        Assert.Null(copy.OwnerBlock)

        ' Removing a block clears the owner file of the block and, through it, of its lines.
        a.Blocks.Remove(events)
        Assert.Null(events.OwnerFile)
        Assert.Null(dialogue.OwnerFile)
        ' Adding the block to b makes b the owner of its lines too. Clearing the collections below
        ' releases owners the same way Remove does.
        b.Blocks.Add(events)
        Assert.Same(b, dialogue.OwnerFile)
        b.Blocks.Clear()
        Assert.Null(events.OwnerFile)
        events.Lines.Clear()
        Assert.Null(dialogue.OwnerBlock)
        ' The test expects Clone of a line that was never in a block to throw
        ' NullReferenceException.
        Assert.Throws(Of NullReferenceException)(Function() New ASSDialogueScriptLine(ASSDialogue).Clone())
    End Sub
End Class

Public Class StyleTests
    <Fact>
    Public Sub ReadsAndWritesASSStyleFields()
        Dim file As SubStationAlphaFile = ScriptParser.ParseFile(ASS)
        Assert.Single(file.GetStyles())
        ' Style lookup ignores case and gives Nothing for an unknown name.
        Dim s = Assert.IsType(Of ASSStyleScriptLine)(file.GetStyleByName("DEFAULT"))
        Assert.Null(file.GetStyleByName("other"))
        ' Bold -1 and Underline 1 both read as True. Angle "5.50" reads as 5.5. BorderStyle 1,
        ' Alignment 2 and Encoding 0 map to the enum members shown.
        Assert.Equal(New Object() {"Default", "Arial", 20, True, False, True, False, 100, 90, 2, 5.5F, BorderStyles.OutlineAndDropShadow, 2, 3, Alignments.BottomCenter, 10, 11, 12, Charsets.ANSI}, _
                     New Object() {s.Name, s.FontName, s.FontSize, s.Bold, s.Italic, s.Underline, s.StrikeOut, s.ScaleX, s.ScaleY, s.Spacing, s.Angle, s.BorderStyle, s.Outline, s.Shadow, s.Alignment, s.MarginLeft, s.MarginRight, s.MarginVertical, s.Charset})
        Assert.Equal("&H40000000", s.OutlineColor.ToString())
        ' &H80102030 is alpha, then blue, green, red, so alpha is &H80 and red is &H30. The
        ' constructor takes alpha, red, green, blue.
        Assert.Equal(New SSAColor(&H80, &H30, &H20, &H10), s.BackColor)

        s.Name = "Main" : s.FontName = "Verdana" : s.FontSize = 30 : s.Bold = False : s.Italic = True
        s.Underline = False : s.StrikeOut = True : s.ScaleX = 50 : s.ScaleY = 60 : s.Spacing = -1 : s.Angle = 12.345F
        s.BorderStyle = BorderStyles.OpaqueBox : s.Outline = 4 : s.Shadow = 0 : s.Alignment = CType(12, Alignments)
        s.MarginLeft = 1 : s.MarginRight = 2 : s.MarginVertical = 3 : s.Charset = Charsets.ShiftJIS
        s.PrimaryColor = New SSAColor(1, 2, 3, 4) : s.SecondaryColor = New SSAColor(5, 6, 7, 8)
        s.OutlineColor = New SSAColor(0, 255, 0, 0) : s.BackColor = New SSAColor(255, 0, 0, 255)
        ' Booleans are written as 0 and -1, and the angle with two decimals (12.345 becomes
        ' "12.35"). SSAColor(1, 2, 3, 4) becomes &H01040302 by reversing red, green and blue.
        Assert.Equal("Style: Main,Verdana,30,&H01040302,&H05080706,&H000000FF,&HFFFF0000,0,-1,0,-1,50,60,-1,12.35,3,4,0,12,1,2,3,128", s.Content)
        ' After renaming, the new name finds the same instance.
        Assert.Same(s, file.GetStyleByName("main"))
    End Sub

    <Fact>
    Public Sub AngleUsesAPointInEveryCulture()
        Dim s As ASSStyleScriptLine = CType(ScriptParser.ParseFile(ASS).GetStyleByName("Default"), ASSStyleScriptLine)
        Dim before As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a decimal comma. Angle must still read "5.50" and write "1.50".
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(5.5F, s.Angle)
            s.Angle = 1.5F
            Assert.Equal("1.50", s("Angle"))
        Finally
            ' The culture is restored in Finally so that later tests on this thread are
            ' unaffected.
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub SSAColoursShareTheAlphaLevel()
        Dim s As StyleScriptLine = ScriptParser.ParseFile(SSA).GetStyleByName("Default")
        Assert.Equal(New Object() {"Tahoma", False, True, BorderStyles.OpaqueBox, Alignments.SSATopCenter, Charsets.ShiftJIS}, _
                     New Object() {s.FontName, s.Bold, s.Italic, s.BorderStyle, s.Alignment, s.Charset})
        ' Six-digit SSA colours are blue, green, red, and every colour takes its alpha from
        ' AlphaLevel 64.
        Assert.Equal(New SSAColor(64, &HFF, &HFF, 0), s.PrimaryColor)
        Assert.Equal(New SSAColor(64, &H30, &H20, &H10), s.BackColor)
        ' Setting the secondary or outline colour leaves the shared alpha at 64. Only the primary
        ' colour's alpha changes it, which the next lines show.
        s.SecondaryColor = New SSAColor(200, 1, 2, 3)
        s.OutlineColor = New SSAColor(200, 4, 5, 6)
        Assert.Equal(64, s.SecondaryColor.A)
        s.PrimaryColor = New SSAColor(32, 0, 0, 0)
        Assert.Equal(New SSAColor(32, 4, 5, 6), s.OutlineColor)
        ' The alpha written back is 32. SecondaryColor red 1, green 2, blue 3 is written as
        ' &H030201.
        Assert.Equal("Style: Default,Tahoma,24,&H000000,&H030201,&H060504,&H102030,0,-1,3,1,0,6,20,20,15,32,128", s.Content)
    End Sub
End Class

Public Class DialogueTests
    <Fact>
    Public Sub ReadsAndWritesDialogueFields()
        Dim file As SubStationAlphaFile = ScriptParser.ParseFile(ASS)
        Dim d As DialogueScriptLine = file.GetDialogues().Single()
        ' "0001" reads as 1, Text keeps its commas, and StyleName keeps the raw "*default".
        Assert.Equal(New Object() {1, TimeSpan.FromSeconds(1), TimeSpan.FromSeconds(3.5), "Bob", 1, 2, 3, "Karaoke", "Hello, world, again", "*default"}, _
                     New Object() {d.Layer, d.Start, d.End, d.Name, d.MarginLeft, d.MarginRight, d.MarginVertical, d.Effect, d.Text, d.StyleName})
        ' Style resolves "*default" to the style named Default.
        Assert.Same(file.GetStyleByName("Default"), d.Style)

        ' 3.456 seconds is written as "03.45" and 4.009 as "04.00", so the extra digits are cut
        ' rather than rounded. Margins are padded to four digits, including "-0015". Assigning
        ' Style writes its name.
        d.Layer = 2 : d.Start = New TimeSpan(0, 1, 2, 3, 456) : d.End = New TimeSpan(0, 1, 2, 4, 9) : d.Name = "Al"
        d.MarginLeft = 15 : d.MarginRight = -15 : d.MarginVertical = 0 : d.Effect = "" : d.Text = "a, b"
        d.Style = file.GetStyleByName("default")
        Assert.Equal("Dialogue: 2,1:02:03.45,1:02:04.00,Default,Al,0015,-0015,0000,,a, b", d.Content)

        Dim line As DialogueScriptLine = ScriptParser.ParseFile(SSA).GetDialogues().Single()
        Assert.Equal(New Object() {1, "Ann", "Hi"}, New Object() {line.Layer, line.Name, line.Text})
        ' Layer and Name write to the Marked and Actor fields, and Layer keeps the "Marked="
        ' prefix.
        line.Layer = 3 : line.Name = "Bo"
        Assert.Equal("Dialogue: Marked=3,0:00:02.00,0:00:04.00,Default,Bo,0000,0000,0000,,Hi", line.Content)
    End Sub

    <Fact>
    Public Sub LineOutsideAnyBlockUsesItsDefaultFormat()
        ' A line outside any block parses with a default SSA format that accepts "Marked=0" and
        ' keeps the comma in Text.
        Dim d As New SSADialogueScriptLine("Marked=0,0:00:00.00,0:00:01.00,Default,,0,0,0,,x, y")
        Assert.Equal(New Object() {0, "x, y"}, New Object() {d.Layer, d.Text})
        Assert.Equal("Default", New ASSDialogueScriptLine("Dialogue: " & ASSDialogue, True).StyleName)
        ' d belongs to no file, and reading Style is expected to throw InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() d.Style)
    End Sub
End Class

Public Class FieldLineTests
    <Fact>
    Public Sub FormatLinesFindFieldsIgnoringCase()
        ' Spaces around the names are trimmed, and the names are written back joined with ", ".
        Dim f As New FormatDescriptionScriptLine("Layer ,Start,  Text")
        Assert.Equal("Format: Layer, Start, Text", f.Content)
        ' Field names match regardless of case. A missing field gives -1.
        Assert.True(f.ContainsField("TEXT"))
        Assert.False(f.ContainsField("Name"))
        Assert.Equal(1, f.GetFieldPosition("start"))
        Assert.Equal(-1, f.GetFieldPosition("End"))
    End Sub

    <Fact>
    Public Sub FormattedLinesRefuseUnknownFieldsAndWrongCounts()
        Dim d As New ASSDialogueScriptLine(ASSDialogue)
        ' Actor is not in the ASS format, so both reading and writing it throw.
        Assert.Throws(Of ArgumentException)(Function() d("Actor"))
        Assert.Throws(Of ArgumentException)(Sub() d("Actor") = "x")
        Assert.Throws(Of ArgumentException)(Function() New ASSDialogueScriptLine("0,0:00:00.00"))
        Assert.Throws(Of ArgumentException)(Sub() d.Values = New String() {"1"})
        ' Eleven comma-separated parts are accepted because the last field, Text, takes everything
        ' after the ninth comma.
        d.Value = "9,0:00:00.00,0:00:01.00,Default,,0,0,0,,y,z"
        Assert.Equal("y,z", d("TEXT"))
        Assert.Equal(9, d.Layer)
    End Sub

    <Fact>
    Public Sub CommaSeparatedLinesKeepValues()
        ' Each value is trimmed, and the values are rejoined with "," and no spaces.
        Dim l As New CommaSeparatedValueScriptLine("Key", "a , b,c")
        Assert.Equal(New String() {"a", "b", "c"}, l.Values)
        Assert.Equal("Key: a,b,c", l.Content)
        l.Values = New List(Of String)
        Assert.Equal("", l.Value)
        l.Value = "x,y"
        Assert.Equal(2, l.Values.Count)
    End Sub
End Class

Public Class ColorTests
    <Fact>
    Public Sub ParsesFormatsAndConvertsColours()
        ' A lower-case "h" and a trailing "&" are accepted. The digits are alpha, blue, green,
        ' red.
        Dim c As SSAColor = SSAColor.ParseASS("&h80ff0010&")
        Assert.Equal(New Byte() {&H80, &H10, 0, &HFF}, New Byte() {c.A, c.R, c.G, c.B})
        Assert.Equal("&H80FF0010", c.ToString())
        ' The SSA form drops the alpha and keeps six digits.
        Assert.Equal("&HFF0010", c.ToString(SubStationAlphaFileType.SSA))
        Assert.Equal(New SSAColor(5, c), SSAColor.ParseSSA("&HFF0010", 5))
        ' ParseASS needs eight digits, and both parsers need the "&H" prefix.
        Assert.Throws(Of ArgumentException)(Function() SSAColor.ParseASS("&HFF0010"))
        Assert.Throws(Of ArgumentException)(Function() SSAColor.ParseSSA("16777215", 0))
        ' Converting to Color inverts the alpha: 255 - &H80 = &H7F. Likewise an opaque 255 becomes
        ' 0 on the way back.
        Assert.Equal(Color.FromArgb(&H7F, &H10, 0, &HFF), CType(c, Color))
        Assert.Equal(New SSAColor(0, 1, 2, 3), CType(Color.FromArgb(255, 1, 2, 3), SSAColor))
    End Sub
End Class

Public Class TextHelperTests
    <Fact>
    Public Sub SplitsAndFormatsText()
        ' The text is split at the first colon only, and the space after it is dropped.
        Assert.Equal(New String() {"Title", "a: b"}, LibSSA.Utils.SplitKeyValue("Title:  a: b"))
        ' With a limit of 3, the first two parts are trimmed and the rest is kept whole, inner
        ' spaces and all.
        Assert.Equal(New String() {"a", "b", "c , d"}, LibSSA.Utils.SplitByComma("a, b ,c , d", 3))
        Assert.Equal("1:02:03.45", LibSSA.Utils.TimespanToTimecode(New TimeSpan(0, 1, 2, 3, 459)))
    End Sub

    <Fact>
    Public Sub WhereAndSelectAreLazyAndRepeatable()
        Dim calls As Integer = 0
        ' Nothing runs until the result is enumerated.
        Dim result = Extensions.Select(Of Integer, String)(Extensions.Where(Of Integer)({1, 2, 3, 4}, Function(i)
                                                                                                        calls += 1
                                                                                                        Return i Mod 2 = 0
                                                                                                    End Function), Function(i) "n" & i)
        Assert.Equal(0, calls)
        Assert.Equal(New String() {"n2", "n4"}, result.ToArray())
        Assert.Equal(New String() {"n2", "n4"}, result.ToArray())
        ' Each ToArray runs the predicate again over all four items, so 2 × 4 = 8 calls.
        Assert.Equal(8, calls)
    End Sub
End Class
