''' <summary>
''' Base for lines whose comma-separated values are read and written by field name. The indexer
''' finds a name's position in the format line of the owning block, or in the subclass's default
''' format when the line has no block or the block has no format line, and then reads or writes that
''' slot. Setting the value list, or the text it is split from, must produce exactly FieldCount
''' entries.
''' </summary>
Public MustInherit Class FormattedScriptLine
    Inherits CommaSeparatedValueScriptLine

    Protected MustOverride ReadOnly Property FieldCount() As Integer
    Public MustOverride ReadOnly Property DefaultFormat() As FormatDescriptionScriptLine


    Public Sub New(ByVal key As String, ByVal value As String)
        MyBase.Key = key
        ' FieldCount is overridable and is called here, inside the constructor, so subclasses must
        ' return a constant that does not depend on their own fields.
        Values = Utils.SplitByComma(value, FieldCount)
    End Sub

    Public ReadOnly Property Format() As FormatDescriptionScriptLine
        Get
            Dim ret As FormatDescriptionScriptLine = Nothing
            If OwnerBlock IsNot Nothing Then
                ret = OwnerBlock.GetBlockFormat()
            End If

            If ret Is Nothing Then
                Return DefaultFormat
            Else
                Return ret
            End If
        End Get
    End Property

    Default Public Overloads Property Item(ByVal name As String) As String

        Set(ByVal value As String)
            Dim i As Integer = Format.GetFieldPosition(name)

            ' An unknown field name throws instead of returning an empty string.
            If i = -1 Then
                Throw New ArgumentException(String.Format("There is no field named ""{0}""", name), "name")
            Else
                Values(i) = value
            End If
        End Set

        Get
            Dim i As Integer = Format.GetFieldPosition(name)

            If i = -1 Then
                Throw New ArgumentException(String.Format("There is no field named ""{0}""", name), "name")
            Else
                Return Values(i)
            End If
        End Get

    End Property

    Public Overrides Property Values() As IList(Of String)
        Get
            Return MyBase.Values
        End Get
        Set(ByVal value As IList(Of String))
            If value.Count <> FieldCount Then
                Throw New ArgumentException("Element count of the new list is incorrect", "value")
            Else
                MyBase.Values = value
            End If
        End Set
    End Property

    Public Overrides Property Value() As String
        Get
            Return MyBase.Value
        End Get
        Set(ByVal val As String)
            Values = Utils.SplitByComma(val, FieldCount)
        End Set
    End Property
End Class
