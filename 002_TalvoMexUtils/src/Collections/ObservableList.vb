' Wraps a private List(Of T) and raises a Before and an After event around each change that adds,
' removes or clears items, so handlers can inspect the affected items and veto the change by
' setting Cancel. Each mutating member follows the same order: build the affected items, call the
' matching OnBefore method, return early if it reports a cancel, change the inner list, then call
' the matching OnAfter method with the same items. The indexer setter counts as a remove followed
' by an add. Members of the non-generic IList and ICollection interfaces check the value's type
' and then route to the generic members, so they raise the same events. Searches, sorts, copies
' and capacity changes pass straight to the inner list and raise nothing.
Imports System.Collections.ObjectModel

Namespace Collections

    ''' <summary>
    ''' Represents a strongly typed list of objects that can be accessed by index. Provides methods to search, 
    ''' sort, and manipulate lists. Supports generating events before and after modifications (add/remove/clear) to the list.
    ''' </summary>
    Public Class ObservableList(Of T)
        Implements IList(Of T), IList

#Region "Events"

        ''' <summary>
        ''' Raised by Add, Insert, AddRange, InsertRange and the indexer setter; a handler that sets
        ''' Cancel stops the change, and the After event is then not raised.
        ''' </summary>
        Public Event BeforeAdd As EventHandler(Of BeforeModificationEventArgs(Of T))
        Public Event AfterAdd As EventHandler(Of AfterModificationEventArgs(Of T))

        ''' <summary>
        ''' Raised by Remove, RemoveAt, RemoveAll, RemoveRange and the indexer setter, with the
        ''' items that are about to go.
        ''' </summary>
        Public Event BeforeRemove As EventHandler(Of BeforeModificationEventArgs(Of T))
        Public Event AfterRemove As EventHandler(Of AfterModificationEventArgs(Of T))

        ''' <summary>
        ''' The arguments carry this list itself, so handlers see the live contents while they are
        ''' still present.
        ''' </summary>
        Public Event BeforeClear As EventHandler(Of BeforeModificationEventArgs(Of T))
        Public Event AfterClear As EventHandler(Of AfterModificationEventArgs(Of T))

#End Region

#Region "Fields / Properties"

        ''' <summary>
        ''' Holds every item; it is set once by a constructor and every member reads or changes the
        ''' list only through it.
        ''' </summary>
        Private ReadOnly _internalList As List(Of T)

#End Region

#Region "Constructors"

        Public Sub New()
            Me._internalList = New List(Of T)()
        End Sub

        Public Sub New(ByVal capacity As Integer)
            Me._internalList = New List(Of T)(capacity)
        End Sub

        ''' <summary>
        ''' The items are copied into a new inner list, so later changes to the source collection
        ''' are not seen here.
        ''' </summary>
        Public Sub New(ByVal collection As IEnumerable(Of T))
            Me._internalList = New List(Of T)(collection)
        End Sub

        ''' <summary>
        ''' Adopts the given list as storage without copying it; ConvertAll, FindAll and GetRange
        ''' pass lists they have just built, so the new wrapper is the only owner.
        ''' </summary>
        Private Sub New(ByVal list As List(Of T))
            Me._internalList = list
        End Sub

#End Region

#Region "Implementation"

        ''' <summary>
        ''' The result is whatever Cancel holds after all handlers have run; callers treat True as
        ''' "leave the list unchanged".
        ''' </summary>
        Protected Overridable Function OnBeforeAdd(ByVal items As IEnumerable(Of T)) As Boolean
            Dim args As New BeforeModificationEventArgs(Of T)(items)
            RaiseEvent BeforeAdd(Me, args)
            Return args.Cancel
        End Function

        Protected Overridable Sub OnAfterAdd(ByVal items As IEnumerable(Of T))
            RaiseEvent AfterAdd(Me, New AfterModificationEventArgs(Of T)(items))
        End Sub

        Protected Overridable Function OnBeforeRemove(ByVal items As IEnumerable(Of T)) As Boolean
            Dim args As New BeforeModificationEventArgs(Of T)(items)
            RaiseEvent BeforeRemove(Me, args)
            Return args.Cancel
        End Function

        Protected Overridable Sub OnAfterRemove(ByVal items As IEnumerable(Of T))
            RaiseEvent AfterRemove(Me, New AfterModificationEventArgs(Of T)(items))
        End Sub

        ''' <summary>
        ''' Passes Me rather than a snapshot, because nothing has been removed yet.
        ''' </summary>
        Protected Overridable Function OnBeforeClear() As Boolean
            Dim args As New BeforeModificationEventArgs(Of T)(Me)
            RaiseEvent BeforeClear(Me, args)
            Return args.Cancel
        End Function

        ''' <summary>
        ''' Receives a snapshot taken before clearing, since the list itself is already empty by
        ''' then.
        ''' </summary>
        Protected Overridable Sub OnAfterClear(ByVal items As IEnumerable(Of T))
            RaiseEvent AfterClear(Me, New AfterModificationEventArgs(Of T)(items))
        End Sub

#End Region

#Region "IList<T> Members"

        Public Overridable Sub Add(ByVal item As T) Implements IList(Of T).Add
            ' Wrapping the single item in an array lets one event argument type serve both single
            ' and range changes; the same array goes to both the Before and the After call.
            Dim a As T() = {item}
            If OnBeforeAdd(a) Then
                Return
            End If
            Me._internalList.Add(item)
            OnAfterAdd(a)
        End Sub

        Public Overridable Sub Clear() Implements IList(Of T).Clear
            If OnBeforeClear() Then
                Return
            End If
            ' Without this snapshot AfterClear handlers would only see an empty list.
            Dim l As New List(Of T)(Me)
            Me._internalList.Clear()
            OnAfterClear(l)
        End Sub

        Public Overridable Function Contains(ByVal item As T) As Boolean Implements IList(Of T).Contains
            Return Me._internalList.Contains(item)
        End Function

        Public Overridable Sub CopyTo(ByVal array As T(), ByVal arrayIndex As Integer) Implements IList(Of T).CopyTo
            Me._internalList.CopyTo(array, arrayIndex)
        End Sub

        Public Overridable ReadOnly Property Count() As Integer Implements IList(Of T).Count
            Get
                Return Me._internalList.Count
            End Get
        End Property

        Private ReadOnly Property IsReadOnly() As Boolean Implements IList(Of T).IsReadOnly, IList.IsReadOnly
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A cancelled removal returns False, just as if the item had not been found; otherwise the
        ''' result comes from the inner list's Remove.
        ''' </summary>
        Public Overridable Function Remove(ByVal item As T) As Boolean Implements IList(Of T).Remove
            Dim a As T() = {item}
            If OnBeforeRemove(a) Then
                Return False
            End If
            Dim r As Boolean = Me._internalList.Remove(item)
            OnAfterRemove(a)
            Return r
        End Function

        ''' <summary>
        ''' The inner list's enumerator is returned, so changing the list during a For Each breaks
        ''' the enumeration with an exception on the next step.
        ''' </summary>
        Public Overridable Function GetEnumerator() As IEnumerator(Of T) Implements IList(Of T).GetEnumerator
            Return Me._internalList.GetEnumerator()
        End Function

        Public Overridable Function IndexOf(ByVal item As T) As Integer Implements IList(Of T).IndexOf
            Return Me._internalList.IndexOf(item)
        End Function

        ''' <summary>
        ''' Inserting is reported through the add events; handlers are not told the index.
        ''' </summary>
        Public Overridable Sub Insert(ByVal index As Integer, ByVal item As T) Implements IList(Of T).Insert
            Dim a As T() = {item}
            If OnBeforeAdd(a) Then
                Return
            End If
            Me._internalList.Insert(index, item)
            OnAfterAdd(a)
        End Sub

        Public Overridable Default Property Item(ByVal index As Integer) As T Implements IList(Of T).Item
            Get
                Return Me._internalList(index)
            End Get
            Set(ByVal value As T)
                ' A value equal to the current one by Object.Equals changes nothing and raises no
                ' events. For example, with {1, 2, 3}, setting index 1 to 2 is silent, while
                ' setting it to 5 raises BeforeRemove {2}, then BeforeAdd {5}, writes the slot,
                ' then raises AfterRemove {2} and AfterAdd {5}.
                Dim current As T = Me._internalList(index)
                If Not Object.Equals(current, value) Then
                    Dim removed As T() = {Me._internalList(index)}
                    Dim added As T() = {value}
                    If OnBeforeRemove(removed) Then
                        Return
                    End If
                    ' BeforeRemove handlers have already run by this point, so they cannot count
                    ' on the change happening if an add handler cancels it.
                    If OnBeforeAdd(added) Then
                        Return
                    End If
                    Me._internalList(index) = value
                    OnAfterRemove(removed)
                    OnAfterAdd(added)
                End If
            End Set
        End Property

        Public Overridable Sub RemoveAt(ByVal index As Integer) Implements IList(Of T).RemoveAt, IList.RemoveAt
            ' The item is read before the events so handlers learn what will go; an index out of
            ' range throws here, before any event is raised.
            Dim a As T() = {Me._internalList(index)}
            If OnBeforeRemove(a) Then
                Return
            End If
            Me._internalList.RemoveAt(index)
            OnAfterRemove(a)
        End Sub

#End Region

#Region "IList<T> Extension methods"

        Public Overridable Sub AddRange(ByVal collection As IEnumerable(Of T))
            ' The same sequence is enumerated by every handler, by the inner AddRange and again by
            ' the After handlers, so a lazily computed sequence is evaluated more than once.
            If OnBeforeAdd(collection) Then
                Return
            End If
            Me._internalList.AddRange(collection)
            OnAfterAdd(collection)
        End Sub

        ''' <summary>
        ''' The read-only view wraps this list rather than a copy, so it reflects later changes.
        ''' </summary>
        Public Overridable Function AsReadOnly() As ReadOnlyCollection(Of T)
            Return New ReadOnlyCollection(Of T)(Me)
        End Function

        ''' <summary>
        ''' The list must already be sorted by the same ordering; a missing item gives the bitwise
        ''' complement of its insertion index, for example -3 for an item that belongs at index 2.
        ''' </summary>
        Public Overridable Function BinarySearch(ByVal item As T) As Integer
            Return Me._internalList.BinarySearch(item)
        End Function

        Public Overridable Function BinarySearch(ByVal item As T, ByVal comparer As IComparer(Of T)) As Integer
            Return Me._internalList.BinarySearch(item, comparer)
        End Function

        Public Overridable Function BinarySearch(ByVal index As Integer, ByVal count As Integer, ByVal item As T, ByVal comparer As IComparer(Of T)) As Integer
            Return Me._internalList.BinarySearch(index, count, item, comparer)
        End Function

        ''' <summary>
        ''' The result is a new, independent list with no handlers attached, and converting raises
        ''' no events here.
        ''' </summary>
        Public Overridable Function ConvertAll(Of TOutput)(ByVal converter As Converter(Of T, TOutput)) As ObservableList(Of TOutput)
            Return New ObservableList(Of TOutput)(Me._internalList.ConvertAll(converter))
        End Function

        Public Overridable Sub CopyTo(ByVal array As T())
            Me._internalList.CopyTo(array)
        End Sub

        Public Overridable Sub CopyTo(ByVal index As Integer, ByVal array As T(), ByVal arrayIndex As Integer, ByVal count As Integer)
            Me._internalList.CopyTo(index, array, arrayIndex, count)
        End Sub

        Public Overridable Function Exists(ByVal match As Predicate(Of T)) As Boolean
            Return Me._internalList.Exists(match)
        End Function

        Public Overridable Function Find(ByVal match As Predicate(Of T)) As T
            Return Me._internalList.Find(match)
        End Function

        ''' <summary>
        ''' The matches are returned in a new ObservableList that has no handlers attached.
        ''' </summary>
        Public Overridable Function FindAll(ByVal match As Predicate(Of T)) As ObservableList(Of T)
            Return New ObservableList(Of T)(Me._internalList.FindAll(match))
        End Function

        Public Overridable Function FindIndex(ByVal match As Predicate(Of T)) As Integer
            Return Me._internalList.FindIndex(match)
        End Function

        Public Overridable Function FindIndex(ByVal startIndex As Integer, ByVal match As Predicate(Of T)) As Integer
            Return Me._internalList.FindIndex(startIndex, match)
        End Function

        Public Overridable Function FindIndex(ByVal startIndex As Integer, ByVal count As Integer, ByVal match As Predicate(Of T)) As Integer
            Return Me._internalList.FindIndex(startIndex, count, match)
        End Function

        Public Overridable Function FindLast(ByVal match As Predicate(Of T)) As T
            Return Me._internalList.FindLast(match)
        End Function

        Public Overridable Function FindLastIndex(ByVal match As Predicate(Of T)) As Integer
            Return Me._internalList.FindLastIndex(match)
        End Function

        Public Overridable Function FindLastIndex(ByVal startIndex As Integer, ByVal match As Predicate(Of T)) As Integer
            Return Me._internalList.FindLastIndex(startIndex, match)
        End Function

        Public Overridable Function FindLastIndex(ByVal startIndex As Integer, ByVal count As Integer, ByVal match As Predicate(Of T)) As Integer
            Return Me._internalList.FindLastIndex(startIndex, count, match)
        End Function

        ''' <summary>
        ''' An action that changes items through the list raises no events from ForEach itself.
        ''' </summary>
        Public Overridable Sub ForEach(ByVal action As Action(Of T))
            Me._internalList.ForEach(action)
        End Sub

        ''' <summary>
        ''' The inner GetRange makes a shallow copy, which the new wrapper then owns.
        ''' </summary>
        Public Overridable Function GetRange(ByVal index As Integer, ByVal count As Integer) As ObservableList(Of T)
            Return New ObservableList(Of T)(Me._internalList.GetRange(index, count))
        End Function

        Public Overridable Function IndexOf(ByVal item As T, ByVal index As Integer) As Integer
            Return Me._internalList.IndexOf(item, index)
        End Function

        Public Overridable Function IndexOf(ByVal item As T, ByVal index As Integer, ByVal count As Integer) As Integer
            Return Me._internalList.IndexOf(item, index, count)
        End Function

        ''' <summary>
        ''' The same multiple-enumeration rule as AddRange applies to the collection passed in.
        ''' </summary>
        Public Overridable Sub InsertRange(ByVal index As Integer, ByVal collection As IEnumerable(Of T))
            If OnBeforeAdd(collection) Then
                Return
            End If
            Me._internalList.InsertRange(index, collection)
            OnAfterAdd(collection)
        End Sub

        Public Overridable Function LastIndexOf(ByVal item As T) As Integer
            Return Me._internalList.LastIndexOf(item)
        End Function

        Public Overridable Function LastIndexOf(ByVal item As T, ByVal index As Integer) As Integer
            Return Me._internalList.LastIndexOf(item, index)
        End Function

        Public Overridable Function LastIndexOf(ByVal item As T, ByVal index As Integer, ByVal count As Integer) As Integer
            Return Me._internalList.LastIndexOf(item, index, count)
        End Function

        Public Overridable Function RemoveAll(ByVal match As Predicate(Of T)) As Integer
            ' The check happens before the loop below would call a null delegate, so the error
            ' names the argument.
            If (match Is Nothing) Then
                Throw New ArgumentNullException("match", "match is null.")
            End If
            ' The matches are collected first so BeforeRemove handlers know exactly which items
            ' will go; enumerating Me walks the inner list in order.
            Dim matches As New List(Of T)()
            For Each Item As T In Me
                If match(Item) Then
                    matches.Add(Item)
                End If
            Next
            If OnBeforeRemove(matches) Then
                Return 0
            End If
            ' The predicate decides again, so an item that only equals a match is kept.
            Dim result As Integer = Me._internalList.RemoveAll(match)
            ' The After handlers receive the list collected before removal, because the removed
            ' items can no longer be read from the list.
            OnAfterRemove(matches)
            Return result
        End Function

        Public Overridable Sub RemoveRange(ByVal index As Integer, ByVal count As Integer)
            ' GetRange checks index and count and throws before any event; it also captures the
            ' items while they are still present.
            Dim a As List(Of T) = Me._internalList.GetRange(index, count)
            If OnBeforeRemove(a) Then
                Return
            End If
            Me._internalList.RemoveRange(index, count)
            OnAfterRemove(a)
        End Sub

        ''' <summary>
        ''' Reordering adds or removes nothing, so no events are raised by Reverse or by Sort.
        ''' </summary>
        Public Overridable Sub Reverse()
            Me._internalList.Reverse()
        End Sub

        Public Overridable Sub Reverse(ByVal index As Integer, ByVal count As Integer)
            Me._internalList.Reverse(index, count)
        End Sub

        Public Overridable Sub Sort()
            Me._internalList.Sort()
        End Sub

        Public Overridable Sub Sort(ByVal comparer As IComparer(Of T))
            Me._internalList.Sort(comparer)
        End Sub

        Public Overridable Sub Sort(ByVal comparison As Comparison(Of T))
            Me._internalList.Sort(comparison)
        End Sub

        Public Overridable Sub Sort(ByVal index As Integer, ByVal count As Integer, ByVal comparer As IComparer(Of T))
            Me._internalList.Sort(index, count, comparer)
        End Sub

        Public Overridable Function ToArray() As T()
            Return Me._internalList.ToArray()
        End Function

        Public Overridable Sub TrimExcess()
            Me._internalList.TrimExcess()
        End Sub

        Public Overridable Function TrueForAll(ByVal match As Predicate(Of T)) As Boolean
            Return Me._internalList.TrueForAll(match)
        End Function

#End Region

#Region "IList<T> Extension Properties"

        ''' <summary>
        ''' The inner list throws if the capacity is set below Count.
        ''' </summary>
        Public Overridable Property Capacity() As Integer
            Get
                Return Me._internalList.Capacity
            End Get
            Set(ByVal value As Integer)
                Me._internalList.Capacity = value
            End Set
        End Property

#End Region

#Region "IList implementation"

        Private Shared Sub VerifyValueType(ByVal value As Object)
            If Not IsCompatibleObject(value) Then
                ' For example, when T is String, passing the integer 5 produces a message that
                ' names both 5 and System.String.
                Throw New ArgumentException(String.Format("The value ""{0}"" is not of type ""{1}"" and cannot be used in this generic collection.", value, GetType(T)), "value")
            End If
        End Sub

        Private Shared Function IsCompatibleObject(ByVal value As Object) As Boolean
            ' A value passes if it is a T, or if it is Nothing and T is a reference type. With T =
            ' String, "a" and Nothing pass and 5 fails; with T = Integer, Nothing fails.
            Return ((TypeOf value Is T) OrElse ((value Is Nothing) AndAlso (Not (GetType(T).IsValueType))))
        End Function

        Private Sub IList_Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
            VerifyValueType(value)
            ' Routing through the generic Insert means the add events are raised for the
            ' non-generic caller as well.
            Me.Insert(index, DirectCast(value, T))
        End Sub

        Private Sub IList_Remove(ByVal value As Object) Implements IList.Remove
            ' A value of the wrong type cannot be in the list, so it is ignored instead of causing
            ' an error.
            If IsCompatibleObject(value) Then
                Me.Remove(DirectCast(value, T))
            End If
        End Sub

#End Region

#Region "IList implementation."

        Private Function IList_Add(ByVal value As Object) As Integer Implements IList.Add
            VerifyValueType(value)
            ' Count is compared before and after the add because a cancelled add changes nothing.
            ' For example, with Count 3 a successful add makes Count 4 and returns index 3, while
            ' a cancelled add returns -1.
            Dim c As Integer = Me.Count
            Me.Add(DirectCast(value, T))
            If (Me.Count <> c) Then
                Return (Me.Count - 1)
            End If
            Return -1
        End Function

        Private Function IList_Contains(ByVal value As Object) As Boolean Implements IList.Contains
            ' A value of the wrong type is reported as absent rather than raising an error, and
            ' IList_IndexOf below returns -1 for the same reason.
            If Not (IsCompatibleObject(value)) Then
                Return False
            End If
            Return Contains(DirectCast(value, T))
        End Function

        Private Sub IList_Clear() Implements IList.Clear
            Me.Clear()
        End Sub

        Private Function IList_IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
            If Not (IsCompatibleObject(value)) Then
                Return -1
            End If
            Return IndexOf(DirectCast(value, T))
        End Function

        Private ReadOnly Property IList_IsFixedSize() As Boolean Implements IList.IsFixedSize
            Get
                Return False
            End Get
        End Property

        Private Property IList_Item(ByVal index As Integer) As Object Implements IList.Item
            Get
                Return Me(index)
            End Get
            Set(ByVal value As Object)
                ' The setter delegates to the generic indexer, so the equality skip and the
                ' remove-then-add events apply here too.
                VerifyValueType(value)
                Me(index) = DirectCast(value, T)
            End Set
        End Property

#End Region

#Region "ICollection implementation"

        Private Sub ICollection_CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            ' The array must be castable to T(); an array of any other element type fails this
            ' cast.
            Me.CopyTo(DirectCast(array, T()), index)
        End Sub

        Private ReadOnly Property ICollection_Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return Me.Count
            End Get
        End Property

        Private ReadOnly Property ICollection_IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                ' Synchronization is delegated to the inner list, so locking SyncRoot locks the
                ' same object the inner list exposes.
                Return CType(Me._internalList, ICollection).IsSynchronized
            End Get
        End Property

        Private ReadOnly Property ICollection_SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return CType(Me._internalList, ICollection).SyncRoot
            End Get
        End Property

#End Region

#Region "IEnumerable implementation"

        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' The non-generic enumerator is the same inner-list enumerator that the generic
            ' GetEnumerator returns.
            Return Me.GetEnumerator()
        End Function

#End Region

    End Class
End Namespace
