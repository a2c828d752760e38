' Represents a whole subtitle script as an ordered list of blocks plus its script type, and writes
' it back out block by block. Handlers on the block list keep each block's OwnerFile pointing at
' this file while the block is in the list, and refuse blocks held by another file. StyleBlock and
' DialogueBlock find blocks by name, and the style and dialogue helpers filter those blocks' lines
' by class. Instances come from ScriptParser or from Create, which builds a minimal script.
Imports System.Text
Imports System.IO
Imports TalvoMex.Utils.Collections

Public Class SubStationAlphaFile
    ''' <summary>
    ''' Stays Nothing until the parser meets the ScriptType line; Create sets it at once.
    ''' </summary>
    Private _type As SubStationAlphaFileType?
    Private WithEvents _blocks As New ObservableList(Of ScriptBlock)

#Region "Properties"
    Public ReadOnly Property Blocks() As ObservableList(Of ScriptBlock)
        Get
            Return _blocks
        End Get
    End Property

    Public Property Type() As SubStationAlphaFileType?
        Get
            Return _type
        End Get
        Friend Set(ByVal value As SubStationAlphaFileType?)
            _type = value
        End Set
    End Property

    Public ReadOnly Property StyleBlock() As ScriptBlock
        Get
            ' Names are compared lower-cased, so "V4+ Styles" matches. While Type is Nothing the
            ' comparison yields Nothing, which If treats as false, so the ASS name is used.
            Return _blocks.Find(Function(block As ScriptBlock) block.BlockName.ToLowerInvariant() = If(Type = SubStationAlphaFileType.SSA, "v4 styles", "v4+ styles"))
        End Get
    End Property

    Public ReadOnly Property DialogueBlock() As ScriptBlock
        Get
            Return _blocks.Find(Function(block As ScriptBlock) block.BlockName.ToLowerInvariant() = "events")
        End Get
    End Property
#End Region

    Public Function GetStyles() As IEnumerable(Of StyleScriptLine)
        ' Keeps only the StyleScriptLine entries of the style block, skipping format and other
        ' lines, and casts each one.
        Return Extensions.Select(Of ScriptLine, StyleScriptLine)(Extensions.Where(Of ScriptLine)(StyleBlock.Lines, Function(line As ScriptLine) TypeOf line Is StyleScriptLine), Function(line As ScriptLine) DirectCast(line, StyleScriptLine))
    End Function

    Public Function GetDialogues() As IEnumerable(Of DialogueScriptLine)
        Return Extensions.Select(Of ScriptLine, DialogueScriptLine)(Extensions.Where(Of ScriptLine)(DialogueBlock.Lines, Function(line As ScriptLine) TypeOf line Is DialogueScriptLine), Function(line As ScriptLine) DirectCast(line, DialogueScriptLine))
    End Function

    Public Sub Save(ByVal fileName As String)
        ' Encoding.Unicode is UTF-16 little-endian.
        Save(fileName, Encoding.Unicode)
    End Sub

    Public Sub Save(ByVal fileName As String, ByVal encoding As Encoding)
        ' FileMode.Create replaces any existing file, and the stream is closed when the writer is
        ' disposed.
        Save(New FileStream(fileName, FileMode.Create), encoding)
    End Sub

    Public Sub Save(ByVal s As Stream)
        Save(s, Encoding.Unicode)
    End Sub

    Public Sub Save(ByVal s As Stream, ByVal encoding As Encoding)
        If s Is Nothing Then Throw New ArgumentNullException("s", "s is null.")
        If encoding Is Nothing Then Throw New ArgumentNullException("encoding", "encoding is null.")
        ' Disposing the writer closes s as well, so the caller cannot keep using the stream.
        Using writer As New StreamWriter(s, encoding)
            For Each block As ScriptBlock In Blocks
                writer.WriteLine(block.ToString())
            Next
        End Using
    End Sub

    Public Function GetStyleByName(ByVal styleName As String) As StyleScriptLine
        ' Both sides are lower-cased with the invariant culture, so "Default" finds "default", and
        ' the first match wins; a null name throws.
        styleName = styleName.ToLowerInvariant()

        Return CType(StyleBlock.Lines.Find(Function(line As ScriptLine) TypeOf line Is StyleScriptLine AndAlso CType(line, StyleScriptLine).Name.ToLowerInvariant() = styleName), StyleScriptLine)
    End Function

#Region "Handlers"
    Private Sub _blocks_AfterAdd(ByVal sender As System.Object, ByVal e As AfterModificationEventArgs(Of ScriptBlock)) Handles _blocks.AfterAdd
        For Each block As ScriptBlock In e.AffectedItems
            ' This backlink lets each line reach its file through OwnerBlock.OwnerFile.
            block.OwnerFile = Me
        Next
    End Sub

    ''' <summary>
    ''' Handles both clear and remove, so a block taken out either way loses its owner.
    ''' </summary>
    Private Sub _blocks_AfterRemove(ByVal sender As Object, ByVal e As AfterModificationEventArgs(Of ScriptBlock)) Handles _blocks.AfterClear, _blocks.AfterRemove
        For Each block As ScriptBlock In e.AffectedItems
            block.OwnerFile = Nothing
        Next
    End Sub

    Private Sub _blocks_BeforeAdd(ByVal sender As Object, ByVal e As BeforeModificationEventArgs(Of ScriptBlock)) Handles _blocks.BeforeAdd
        For Each block As ScriptBlock In e.AffectedItems
            ' A block already owned by this file passes, so only blocks of another file are
            ' refused.
            If Not (block.OwnerFile Is Nothing OrElse block.OwnerFile Is Me) Then
                e.Cancel = True
                ' The exception propagates out of the Add call.
                Throw New InvalidOperationException("The block belongs to another file")
            End If
        Next
    End Sub
#End Region

    Public Shared Function Create(ByVal type As SubStationAlphaFileType, ByVal playResX As Integer, ByVal playResY As Integer) As SubStationAlphaFile
        Dim file As New SubStationAlphaFile With {.Type = type}

        Dim scriptInfo = New ScriptBlock("Script Info")
        ' This is the value ScriptParser maps back to the same type when the file is read again.
        scriptInfo.Lines.Add(New KeyValueScriptLine("ScriptType", If(type = SubStationAlphaFileType.ASS, "v4.00+", "v4.00")))
        scriptInfo.Lines.Add(New KeyValueScriptLine("Collisions", "Normal"))
        scriptInfo.Lines.Add(New KeyValueScriptLine("PlayResX", playResX.ToString()))
        scriptInfo.Lines.Add(New KeyValueScriptLine("PlayResY", playResY.ToString()))
        scriptInfo.Lines.Add(New KeyValueScriptLine("Timer", "100.0000"))
        file.Blocks.Add(scriptInfo)

        Dim styles = New ScriptBlock(If(type = SubStationAlphaFileType.ASS, "V4+ Styles", "V4 Styles"))
        ' The style and events blocks each start with only the format line for this type, taken
        ' from the resources.
        styles.Lines.Add(New FormatDescriptionScriptLine(If(type = SubStationAlphaFileType.ASS, My.Resources.ASSStyleDefaultFormat, My.Resources.SSAStyleDefaultFormat)))
        file.Blocks.Add(styles)

        Dim events = New ScriptBlock("Events")
        events.Lines.Add(New FormatDescriptionScriptLine(If(type = SubStationAlphaFileType.ASS, My.Resources.ASSDialogueDefaultFormat, My.Resources.SSADialogueDefaultFormat)))
        file.Blocks.Add(events)

        Return file
    End Function

    ''' <summary>
    ''' Friend, so outside code obtains files only through ScriptParser or Create.
    ''' </summary>
    Friend Sub New()

    End Sub
End Class
