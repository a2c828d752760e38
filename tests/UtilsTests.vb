Imports System.IO
Imports System.Text
Imports System.Threading
Imports TalvoMex.Utils
Imports TalvoMex.Utils.Collections
Imports TalvoMex.Utils.DelegateStubs
Imports TalvoMex.Utils.Extensions
Imports TalvoMex.Utils.IO
Imports Xunit

Public Class CRC32Tests
    <Fact>
    Public Sub HashesKnownBytesInPlatformOrder()
        Dim hash As Byte() = New CRC32().ComputeHash(Encoding.ASCII.GetBytes("123456789"))
        ' "123456789" is the standard CRC-32 check input and &HCBF43926 its known value.
        ' BitConverter reads the four hash bytes in platform order.
        Assert.Equal(&HCBF43926UI, BitConverter.ToUInt32(hash, 0))
    End Sub
End Class

Public Class DetectEncodingTests
    <Fact>
    Public Sub ByteOrderMarkThenUtf8ValidityDecide()
        ' The fourth byte does not matter once a byte-order mark is found.
        Assert.Equal(Encoding.UTF8, Utils.Utils.DetectEncoding(New Byte() {&HEF, &HBB, &HBF, 65}))
        Assert.Equal(Encoding.Unicode, Utils.Utils.DetectEncoding(New Byte() {&HFF, &HFE, 65, 0}))
        Assert.Equal(Encoding.BigEndianUnicode, Utils.Utils.DetectEncoding(New Byte() {&HFE, &HFF, 0, 65}))
        Assert.Equal(Encoding.UTF8, Utils.Utils.DetectEncoding(Encoding.UTF8.GetBytes("día")))
        ' &HED starts a multi-byte UTF-8 sequence, and 97 cannot continue it. Decoding throws, so
        ' DetectEncoding falls back to Encoding.Default.
        Assert.Equal(Encoding.Default, Utils.Utils.DetectEncoding(New Byte() {100, &HED, 97}))
    End Sub
End Class

Public Class ObservableListTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test starts with {"a",
    ''' "b", "c", "b"} and an empty log.
    ''' </summary>
    Private ReadOnly _list As New ObservableList(Of String)(New String() {"a", "b", "c", "b"})
    Private ReadOnly _log As New List(Of String)

    Public Sub New()
        ' Each entry is a sign followed by the affected items run together, for example "+fg".
        AddHandler _list.AfterAdd, Sub(s, e) _log.Add("+" & String.Join("", e.AffectedItems))
        AddHandler _list.AfterRemove, Sub(s, e) _log.Add("-" & String.Join("", e.AffectedItems))
        AddHandler _list.AfterClear, Sub(s, e) _log.Add("x" & String.Join("", e.AffectedItems))
    End Sub

    <Fact>
    Public Sub AfterEventsCarryTheAffectedItems()
        _list.Add("d")
        _list.Insert(0, "e")
        _list.AddRange(New String() {"f", "g"})
        _list.Remove("e")
        _list.RemoveAt(0)
        _list.RemoveAll(Function(s) s = "b")
        _list.RemoveRange(1, 2)
        ' Replacing "c" logs a removal and then an add. Assigning the same "h" again logs nothing.
        _list(0) = "h"
        _list(0) = "h"
        Assert.Equal(New String() {"h", "g"}, _list.ToArray())
        _list.Clear()
        ' Trace: a b c b → +d → +e → +fg → -e leaves a b c b d f g → -a → -bb leaves c d f g → -df
        ' → c replaced by h → Clear logs "xhg".
        Assert.Equal(New String() {"+d", "+e", "+fg", "-e", "-a", "-bb", "-df", "-c", "+h", "xhg"}, _log.ToArray())
        Assert.Equal(0, _list.Count)
    End Sub

    <Fact>
    Public Sub CancelledBeforeEventsLeaveTheListUnchanged()
        ' With every Before event cancelled, no call changes the list. Remove gives False,
        ' RemoveAll gives 0, and IList.Add gives -1.
        Dim cancel As EventHandler(Of BeforeModificationEventArgs(Of String)) = Sub(s, e) e.Cancel = True
        AddHandler _list.BeforeAdd, cancel
        AddHandler _list.BeforeRemove, cancel
        AddHandler _list.BeforeClear, cancel
        _list.Add("d")
        _list.Insert(0, "d")
        _list.AddRange(New String() {"d"})
        Assert.False(_list.Remove("a"))
        _list.RemoveAt(0)
        Assert.Equal(0, _list.RemoveAll(Function(s) True))
        _list.RemoveRange(0, 2)
        _list(0) = "d"
        _list.Clear()
        Assert.Equal(-1, DirectCast(_list, IList).Add("d"))
        Assert.Equal(New String() {"a", "b", "c", "b"}, _list.ToArray())
        Assert.Empty(_log)
    End Sub

    <Fact>
    Public Sub BadIndexOrTypeFailsBeforeAnyEvent()
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() _list.RemoveAt(9))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() _list(9) = "z")
        ' Starting at index 3, two items would run past the fourth item.
        Assert.Throws(Of ArgumentException)(Sub() _list.RemoveRange(3, 2))
        Assert.Throws(Of ArgumentNullException)(Sub() _list.RemoveAll(Nothing))
        ' An Integer is not a String, so the untyped Add is refused.
        Assert.Throws(Of ArgumentException)(Sub() DirectCast(_list, IList).Add(1))
        Assert.Empty(_log)
    End Sub

    <Fact>
    Public Sub RemoveAllTakesOnlyTheItemsThatMatch()
        ' This is a distinct String instance equal to "b". Because the predicate compares with Is,
        ' only it is removed, and the literal "b" stays.
        Dim other As New String("b"c, 1)
        Dim list As New ObservableList(Of String)(New String() {"b", other})
        Assert.Equal(1, list.RemoveAll(Function(s) s Is other))
        Assert.Same("b", list.Single())
    End Sub
End Class

Public Class AsyncHelperTests
    <Fact>
    Public Sub RunsSubsAndFunctionsOnThePool()
        ' The count is one per asynchronous call. Each completion callback signals once.
        Dim done As New CountdownEvent(2)
        Dim poolThread As Boolean
        Dim sum As Integer
        AsyncHelper.InvokeMethodAsync(Of Integer)(Sub(p) poolThread = Thread.CurrentThread.IsThreadPoolThread, 1, _
                                                  New [Sub](AddressOf done.Signal))
        AsyncHelper.InvokeFunctionAsync(Of Integer, Integer, Integer)(Function(x, y) x + y, 2, 3, _
                                                                     Sub(r)
                                                                         sum = r
                                                                         done.Signal()
                                                                     End Sub)
        ' The wait is bounded so that a missing callback fails the test instead of hanging it.
        Assert.True(done.Wait(10000))
        Assert.True(poolThread)
        Assert.Equal(5, sum)
    End Sub

    <Fact>
    Public Sub AThrowingDelegateGetsNoCompletionCallback()
        Dim called As Boolean
        Dim fails As [Sub](Of Integer) = Sub(p) Throw New InvalidOperationException()
        Dim failsToo As [Function](Of Integer) = Function() Integer.Parse("x")
        Dim results As IAsyncResult() = {AsyncHelper.InvokeMethodAsync(Of Integer)(fails, 1, New [Sub](Sub() called = True)), _
                                         AsyncHelper.InvokeFunctionAsync(Of Integer)(failsToo, Sub(r) called = True)}
        ' Both calls finish even though their delegates throw. The half-second sleep gives any
        ' late callback time to run.
        Assert.True(WaitHandle.WaitAll(results.Select(Function(r) r.AsyncWaitHandle).ToArray(), 10000))
        Thread.Sleep(500)
        Assert.False(called)
    End Sub
End Class

''' <summary>
''' Short makes the enum take two bytes, and 300 needs both of them.
''' </summary>
Public Enum Kind As Short
    First = 1
    Second = 300
End Enum

''' <summary>
''' The structure stores 4 + 8 = 12 bytes and compares by value in the assertions.
''' </summary>
Public Structure Point
    Public X As Integer
    Public Y As Double
End Structure

Public Class Record
    Public Flag As Boolean
    Public Letter As Char
    Public Big As Long
    Public Money As Decimal
    Public Kind As Kind
    ''' <summary>
    ''' Three elements with no count prefix.
    ''' </summary>
    <ArraySize(3)> Public Fixed As Byte()
    Public Counted As Point()
    ''' <summary>
    ''' Not public, so it is not stored by itself. Its value goes through the public Text property.
    ''' </summary>
    Private _text As String
    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property
    ''' <summary>
    ''' Having no setter, this property is not stored.
    ''' </summary>
    Public ReadOnly Property NotStored() As Integer
        Get
            Return 7
        End Get
    End Property
    ''' <summary>
    ''' Nested is a field, so it comes with the fields, ahead of the Text property.
    ''' </summary>
    Public Nested As Point
End Class

Public Class ObjectIOTests
    <Fact>
    Public Sub WriteThenReadObjectRoundTrips()
        Dim r As New Record With {.Flag = True, .Letter = "q"c, .Big = -5L, .Money = 1.25D, .Kind = Kind.Second, _
            .Fixed = New Byte() {1, 2, 3}, .Counted = {New Point With {.X = 4, .Y = 0.5}}, .Text = "héllo", _
            .Nested = New Point With {.X = -1, .Y = 2.5}}
        Dim ms As New MemoryStream()
        Write(New BinaryWriter(ms), r)
        ' Bytes per member: 1 Boolean, 1 Char, 8 Long, 16 Decimal, 2 Short enum, 3 fixed bytes, a
        ' 4-byte count plus one 12-byte Point, 12 for Nested, and "héllo" as 6 UTF-8 bytes plus a
        ' 1-byte length.
        Assert.Equal(1 + 1 + 8 + 16 + 2 + 3 + 4 + 12 + 12 + 7, ms.Length)
        ms.Position = 0
        Dim back As Record = ReadObject(Of Record)(New BinaryReader(ms))
        ' Reading must consume exactly what was written.
        Assert.Equal(ms.Length, ms.Position)
        Assert.Equal(New Object() {True, "q"c, -5L, 1.25D, Kind.Second, "héllo"}, New Object() {back.Flag, back.Letter, back.Big, back.Money, back.Kind, back.Text})
        Assert.Equal(New Byte() {1, 2, 3}, back.Fixed)
        Assert.Equal(r.Counted, back.Counted)
        Assert.Equal(r.Nested, back.Nested)
    End Sub

    <Fact>
    Public Sub ArraySizeMismatchIsRefused()
        Dim ms As New MemoryStream()
        ' One element against ArraySize(3) is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() Write(New BinaryWriter(ms), New Record With {.Fixed = New Byte() {1}}))
    End Sub
End Class
