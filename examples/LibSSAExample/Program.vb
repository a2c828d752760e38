Imports System.IO
Imports TalvoMex.LibSSA

''' <summary>
''' Parses a script, prints its styles and dialogues, and saves it again.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: LibSSAExample <script.ass|script.ssa> <output path>")
            Return 1
        End If

        Dim file As SubStationAlphaFile
        ' A file stream lets the parser detect the text encoding.
        Using s As New FileStream(args(0), FileMode.Open, FileAccess.Read)
            file = ScriptParser.ParseFile(s)
        End Using

        Console.WriteLine("Type: {0}", file.Type)
        For Each style As StyleScriptLine In file.GetStyles()
            Console.WriteLine("Style {0}: {1} {2}, primary colour {3}", style.Name, style.FontName, style.FontSize, style.PrimaryColor.ToString(file.Type.Value))
        Next
        For Each dialogue As DialogueScriptLine In file.GetDialogues()
            Console.WriteLine("{0} -> {1} [{2}] {3}", Utils.TimespanToTimecode(dialogue.Start), Utils.TimespanToTimecode(dialogue.End), dialogue.StyleName, dialogue.Text)
        Next

        file.Save(args(1))
        Console.WriteLine("Saved to {0}", args(1))
        Return 0
    End Function

End Module
