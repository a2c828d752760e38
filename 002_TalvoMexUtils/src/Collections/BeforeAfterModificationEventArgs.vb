' Defines event argument types that carry the items involved in a collection change, one for after
' the change and one for before it. The before-change type adds a Cancel flag that starts False
' and that a handler can set to True for the code raising the event to read back.
Namespace Collections

    Public Class AfterModificationEventArgs(Of T)
        Inherits EventArgs

        Private _affectedItems As System.Collections.Generic.IEnumerable(Of T)

        Public ReadOnly Property AffectedItems() As System.Collections.Generic.IEnumerable(Of T)
            Get
                Return _affectedItems
            End Get
        End Property

        Public Sub New(ByVal affectedItems As System.Collections.Generic.IEnumerable(Of T))
            _affectedItems = affectedItems
        End Sub
        ''' <summary>
        ''' The parameterless constructor chains with Nothing, so AffectedItems can be Nothing and
        ''' handlers must check for it before enumerating.
        ''' </summary>
        Public Sub New()
            Me.New(Nothing)
        End Sub
    End Class

    Public Class BeforeModificationEventArgs(Of T)
        Inherits EventArgs

        Private _affectedItems As System.Collections.Generic.IEnumerable(Of T)
        ''' <summary>
        ''' This flag is only ever changed through the Cancel setter, so it stays False unless some
        ''' handler sets it.
        ''' </summary>
        Private _cancel As Boolean = False

        Public Sub New(ByVal affectedItems As System.Collections.Generic.IEnumerable(Of T))
            _affectedItems = affectedItems
        End Sub
        Public Sub New()
            Me.New(Nothing)
        End Sub

        Public ReadOnly Property AffectedItems() As System.Collections.Generic.IEnumerable(Of T)
            Get
                Return _affectedItems
            End Get
        End Property
        Public Property Cancel() As Boolean
            Get
                Return _cancel
            End Get
            Set(ByVal Value As Boolean)
                _cancel = Value
            End Set
        End Property
    End Class

End Namespace
