''' <summary>
''' Lazy filtering and mapping over any sequence, done by module functions that return small wrapper
''' enumerables. Nothing is read when Where or Select is called; each enumeration of the result asks
''' the source for a fresh enumerator and wraps it, so the predicate or converter runs only as items
''' are pulled. Disposing a wrapper enumerator disposes the source enumerator it holds.
''' </summary>
Public Module Extensions

    Public Function Where(Of T)( _
        ByVal obj As IEnumerable(Of T), _
        ByVal condition As Predicate(Of T) _
    ) As IEnumerable(Of T)

        ' Returns at once, and the source is not read until the result is enumerated.
        Return New WhereImpl(Of T)(obj, condition)
    End Function

    Public Function [Select](Of T, U)( _
        ByVal obj As IEnumerable(Of T), _
        ByVal convertor As Converter(Of T, U) _
    ) As IEnumerable(Of U)

        Return New SelectImpl(Of T, U)(obj, convertor)
    End Function

    ''' <summary>
    ''' Enumerable returned by Where; it keeps only the source and the predicate, so the result can
    ''' be enumerated any number of times.
    ''' </summary>
    Private Class WhereImpl(Of T)
        Implements IEnumerable(Of T)

        Private _inner As IEnumerable(Of T)
        Private _condition As Predicate(Of T)

        Public Sub New( _
            ByVal inner As IEnumerable(Of T), _
            ByVal condition As Predicate(Of T) _
        )
            _inner = inner
            _condition = condition
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            ' Each call starts a separate pass over the source, so two loops over the same result
            ' do not share a position.
            Return New Enumerator(_inner.GetEnumerator(), _condition)
        End Function

        ''' <summary>
        ''' Non-generic interface member for callers that use the older IEnumerable; it delegates to
        ''' the generic version.
        ''' </summary>
        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private Class Enumerator
            Implements IEnumerator(Of T)

            Private _inner As IEnumerator(Of T)
            Private _condition As Predicate(Of T)

            Public Sub New( _
                ByVal inner As IEnumerator(Of T), _
                ByVal condition As Predicate(Of T) _
            )
                _inner = inner
                _condition = condition
            End Sub

            Private ReadOnly Property IEnumerator_Current() As Object _
            Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property

            ''' <summary>
            ''' Returns the source item last accepted by MoveNext; before the first MoveNext, or
            ''' after it returns False, the result depends on the source enumerator.
            ''' </summary>
            Public ReadOnly Property Current() As T Implements IEnumerator(Of T).Current
                Get
                    Return _inner.Current()
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' Skips items until one passes the predicate: with the source 1, 2, 3, 4 and the
                ' predicate "is even", this yields 2, then 4, then False.
                Do While _inner.MoveNext()
                    If _condition(Current) Then
                        Return True
                    End If
                Loop
                Return False
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                _inner.Reset()
            End Sub

            Private disposedValue As Boolean = False
            ''' <summary>
            ''' The flag makes a second Dispose call skip disposing the source enumerator again.
            ''' </summary>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                        _inner.Dispose()
                    End If
                End If
                Me.disposedValue = True
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Enumerable returned by Select; like WhereImpl, it keeps the source and the converter and
    ''' builds a fresh enumerator for each pass.
    ''' </summary>
    Private Class SelectImpl(Of TOrg, TNew)
        Implements IEnumerable(Of TNew)

        Private _inner As IEnumerable(Of TOrg)
        Private _convertor As Converter(Of TOrg, TNew)

        Public Sub New(ByVal inner As IEnumerable(Of TOrg), ByVal convertor As Converter(Of TOrg, TNew))
            _inner = inner
            _convertor = convertor
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TNew) Implements IEnumerable(Of TNew).GetEnumerator
            Return New Enumerator(_inner.GetEnumerator(), _convertor)
        End Function

        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private Class Enumerator
            Implements IEnumerator(Of TNew)

            Private _inner As IEnumerator(Of TOrg)
            Private _convertor As Converter(Of TOrg, TNew)

            Public Sub New(ByVal inner As IEnumerator(Of TOrg), ByVal convertor As Converter(Of TOrg, TNew))
                _inner = inner
                _convertor = convertor
            End Sub

            Private ReadOnly Property IEnumerator_Current() As Object _
            Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property

            Public ReadOnly Property Current() As TNew Implements IEnumerator(Of TNew).Current
                Get
                    ' The converter runs on every read of Current, so reading it twice for one
                    ' item converts that item twice.
                    Return _convertor(_inner.Current)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' There is no filtering, so the output has the same count and order as the source.
                Return _inner.MoveNext()
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                _inner.Reset()
            End Sub

            Private disposedValue As Boolean = False
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                        _inner.Dispose()
                    End If
                End If
                Me.disposedValue = True
            End Sub
            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub
        End Class
    End Class
End Module
