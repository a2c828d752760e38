' A named section of a script that holds an observable list of lines. List events keep each line's
' OwnerBlock pointing at this block: added lines are claimed, removed or cleared lines are
' released, and a line that another block owns is refused. ToString writes the "[name]" header and
' then each line's content.
Imports System.Text
Imports TalvoMex.Utils.Collections

Public Class ScriptBlock
    Private _ownerFile As SubStationAlphaFile
    Public Property OwnerFile() As SubStationAlphaFile
        Get
            Return _ownerFile
        End Get
        Friend Set(ByVal value As SubStationAlphaFile)
            _ownerFile = value
        End Set
    End Property

    Private _blockName As String
    Public Property BlockName() As String
        Get
            Return _blockName
        End Get
        Set(ByVal value As String)
            _blockName = value
        End Set
    End Property

    Private WithEvents _lines As New ObservableList(Of ScriptLine)
    Public ReadOnly Property Lines() As ObservableList(Of ScriptLine)
        Get
            Return _lines
        End Get
    End Property

    Public Function GetBlockFormat() As FormatDescriptionScriptLine
        ' Returns the first format line in the block, or Nothing when there is none; formatted
        ' lines then fall back to their default format.
        Return DirectCast(_lines.Find(Function(line As ScriptLine) TypeOf line Is FormatDescriptionScriptLine), FormatDescriptionScriptLine)
    End Function

    Public Overrides Function ToString() As String
        Dim ret As New StringBuilder

        ret.AppendFormat("[{0}]{1}", BlockName, vbCrLf)

        For Each line As ScriptLine In Lines
            ret.AppendLine(line.Content)
        Next
        Return ret.ToString
    End Function

    Private Sub _lines_AfterAdd(ByVal sender As Object, ByVal e As AfterModificationEventArgs(Of ScriptLine)) Handles _lines.AfterAdd
        For Each line As ScriptLine In e.AffectedItems
            line.OwnerBlock = Me
        Next
    End Sub

    ''' <summary>
    ''' Handles both removal and clearing, so every dropped line loses its owner.
    ''' </summary>
    Private Sub _lines_AfterRemove(ByVal sender As Object, ByVal e As AfterModificationEventArgs(Of ScriptLine)) Handles _lines.AfterClear, _lines.AfterRemove
        For Each line As ScriptLine In e.AffectedItems
            line.OwnerBlock = Nothing
        Next
    End Sub

    Private Sub _lines_BeforeAdd(ByVal sender As Object, ByVal e As BeforeModificationEventArgs(Of ScriptLine)) Handles _lines.BeforeAdd
        For Each line As ScriptLine In e.AffectedItems
            If line.OwnerBlock IsNot Nothing AndAlso line.OwnerBlock IsNot Me Then
                ' Cancels the add and throws; a line that already belongs to this block may be
                ' added again.
                e.Cancel = True
                Throw New InvalidOperationException("The line belongs to another ScriptBlock")
            End If
        Next
    End Sub

    Public Sub New(ByVal name As String)
        BlockName = name
    End Sub
End Class
