''' <summary>
''' A "key: value" line: Content is rebuilt from Key and Value on every read, and setting it splits
''' the text into those two parts through Utils.SplitKeyValue. Value is overridable, so a subclass
''' can store it in another form, and the constructor's assignment already goes through that
''' override.
''' </summary>
Public Class KeyValueScriptLine
    Inherits ScriptLine

    Public Sub New(ByVal key As String, ByVal value As String)
        MyBase.New(String.Format("{0}: {1}", key, value))
        Me.Key = key
        Me.Value = value
    End Sub

    Protected Friend Sub New()
        MyBase.New()
    End Sub

    Private _key As String
    Public Property Key() As String
        Get
            Return _key
        End Get
        Set(ByVal value As String)
            _key = value
        End Set
    End Property

    Private _value As String
    Public Overridable Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            _value = value
        End Set
    End Property

    Public Overrides Property Content() As String
        Get
            Return String.Format("{0}: {1}", Key, Value)
        End Get
        Set(ByVal value As String)
            Dim parts As String() = Utils.SplitKeyValue(value)
            Key = parts(0)
            Me.Value = parts(1)
        End Set
    End Property
End Class
