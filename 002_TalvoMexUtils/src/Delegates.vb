' Runs a delegate of up to five parameters on a thread-pool thread through the delegate's
' BeginInvoke, with or without a return value. Each InvokeMethodAsync and InvokeFunctionAsync
' chain ends in the overload that takes an AsyncCallback and a state: the short overloads pass
' Nothing for both, and the completeCallback overloads pass the callback as the state object. When
' no AsyncCallback is given, the matching private AsyncMethodCompleted or AsyncFunctionCompleted
' is installed. It takes the delegate back out of the AsyncResult, calls EndInvoke, and then
' invokes the state as a completion callback if the state has the expected delegate type. The
' imported Messaging namespace supplies that AsyncResult type.
Imports System.Runtime.Remoting.Messaging
Imports System

''' <summary>
''' Helper object that offers support to execute methods into a thread pool in an asynchronously manner.
''' </summary>
Public NotInheritable Class AsyncHelper

#Region "Async delegate invoke helper"
	' This method will be called when any of the InvokeMethodAsync calls without a callback completes
	Private Shared Sub AsyncMethodCompleted(ByVal ar As IAsyncResult)
		' Get access to the delegate instance to obtain the output parameters 
		' and release the resources allocated by BeginInvoke
		Try
			' AsyncDelegate is the instance that BeginInvoke ran on, so this cast to the
			' parameterless Sub must match the delegate type of the overload that installed this
			' handler; a mismatch throws InvalidCastException, which the Catch also absorbs.
			CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Sub).EndInvoke(ar)
		Catch
			' A failure of the delegate ends processing here; the completion callback below runs
			' only after EndInvoke has returned normally.
			Return
		End Try
		' if there was a "complete callback", then call it
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub Then
			' The completion callback runs on the same pool thread that ran the delegate, not on
			' the thread that called InvokeMethodAsync, so it must marshal any work on
			' thread-bound objects itself.
			CType(ar.AsyncState, DelegateStubs.Sub).Invoke()
		End If
	End Sub
	''' <summary>
	''' Its type argument must equal the T1 of the overload that installed it, because the generic
	''' delegates are not variant and the cast to Sub(Of P1) needs an exact match.
	''' </summary>
	Private Shared Sub AsyncMethodCompleted(Of P1)(ByVal ar As IAsyncResult)
		' If the delegate threw, EndInvoke rethrows that exception here on the pool thread. It is
		' caught, since nothing above would catch it and the process would end, and the
		' completion callback below is not called. A caller that needs the exception passes its
		' own AsyncCallback and calls EndInvoke there.
		Try
			CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Sub(Of P1)).EndInvoke(ar)
		Catch
			Return
		End Try
		' For every method arity the completion callback is the parameterless Sub, since a Sub has
		' no result to pass on; a state of any other type, a Sub(Of T) included, is ignored
		' without error.
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub Then
			CType(ar.AsyncState, DelegateStubs.Sub).Invoke()
		End If
	End Sub
	''' <summary>
	''' Two-argument counterpart, with the same flow and a cast to Sub(Of P1, P2).
	''' </summary>
	Private Shared Sub AsyncMethodCompleted(Of P1, P2)(ByVal ar As IAsyncResult)
		Try
			CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Sub(Of P1, P2)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub Then
			CType(ar.AsyncState, DelegateStubs.Sub).Invoke()
		End If
	End Sub
	''' <summary>
	''' Three-argument counterpart; only the cast target changes.
	''' </summary>
	Private Shared Sub AsyncMethodCompleted(Of P1, P2, P3)(ByVal ar As IAsyncResult)
		Try
			CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Sub(Of P1, P2, P3)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub Then
			CType(ar.AsyncState, DelegateStubs.Sub).Invoke()
		End If
	End Sub
	''' <summary>
	''' Four-argument counterpart; only the cast target changes.
	''' </summary>
	Private Shared Sub AsyncMethodCompleted(Of P1, P2, P3, P4)(ByVal ar As IAsyncResult)
		Try
			CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Sub(Of P1, P2, P3, P4)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub Then
			CType(ar.AsyncState, DelegateStubs.Sub).Invoke()
		End If
	End Sub
	''' <summary>
	''' Five-argument counterpart, the largest arity handled.
	''' </summary>
	Private Shared Sub AsyncMethodCompleted(Of P1, P2, P3, P4, P5)(ByVal ar As IAsyncResult)
		Try
			CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Sub(Of P1, P2, P3, P4, P5)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub Then
			CType(ar.AsyncState, DelegateStubs.Sub).Invoke()
		End If
	End Sub

	''' <summary>
	''' Fire-and-forget form: Nothing for both callback and state selects AsyncMethodCompleted with
	''' no completion callback. The returned IAsyncResult is therefore good for waiting, but it must
	''' not be passed to EndInvoke again, because the default handler has already ended the call.
	''' </summary>
	Public Shared Function InvokeMethodAsync(ByVal d As DelegateStubs.Sub) As IAsyncResult
		Return InvokeMethodAsync(d, Nothing, Nothing)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1)(ByVal d As DelegateStubs.Sub(Of T1), ByVal P1 As T1) As IAsyncResult
		' The explicit (Of T1) and four arguments steer overload resolution to the callback/state
		' overload rather than to the completeCallback one, which takes three.
		Return InvokeMethodAsync(Of T1)(d, P1, Nothing, Nothing)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2)(ByVal d As DelegateStubs.Sub(Of T1, T2), ByVal P1 As T1, ByVal P2 As T2) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2)(d, P1, P2, Nothing, Nothing)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3), ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2, T3)(d, P1, P2, P3, Nothing, Nothing)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3, T4)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3, T4), ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2, T3, T4)(d, P1, P2, P3, P4, Nothing, Nothing)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3, T4, T5)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3, T4, T5), _
																	ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, ByVal P5 As T5) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2, T3, T4, T5)(d, P1, P2, P3, P4, P5, Nothing, Nothing)
	End Function

	''' <summary>
	''' The completion callback travels as the BeginInvoke state object, and the default handler
	''' reads it back from AsyncState. For example, InvokeMethodAsync(work, done) runs work on a
	''' pool thread, then runs done on that same thread once EndInvoke succeeds.
	''' </summary>
	Public Shared Function InvokeMethodAsync(ByVal d As DelegateStubs.Sub, ByVal completeCallback As DelegateStubs.Sub) As IAsyncResult
		Return InvokeMethodAsync(d, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1)(ByVal d As DelegateStubs.Sub(Of T1), ByVal P1 As T1, ByVal completeCallback As DelegateStubs.Sub) As IAsyncResult
		' Passing Nothing as the AsyncCallback is what makes the central overload install the
		' default handler; without it the completeCallback in the state slot would never be
		' called.
		Return InvokeMethodAsync(Of T1)(d, P1, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2)(ByVal d As DelegateStubs.Sub(Of T1, T2), ByVal P1 As T1, ByVal P2 As T2, _
														ByVal completeCallback As DelegateStubs.Sub) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2)(d, P1, P2, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3), ByVal P1 As T1, _
															ByVal P2 As T2, ByVal P3 As T3, ByVal completeCallback As DelegateStubs.Sub) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2, T3)(d, P1, P2, P3, Nothing, completeCallback)
	End Function
	''' <summary>
	''' Same routing as the shorter overloads, only with four arguments.
	''' </summary>
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3, T4)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3, T4), _
																		 ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, _
																		 ByVal P4 As T4, ByVal completeCallback As DelegateStubs.Sub) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2, T3, T4)(d, P1, P2, P3, P4, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3, T4, T5)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3, T4, T5), _
																			 ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, _
																			 ByVal P4 As T4, ByVal P5 As T5, _
																			 ByVal completeCallback As DelegateStubs.Sub) As IAsyncResult
		Return InvokeMethodAsync(Of T1, T2, T3, T4, T5)(d, P1, P2, P3, P4, P5, Nothing, completeCallback)
	End Function

	''' <summary>
	''' Central overload for parameterless methods. A non-Nothing callback replaces the default
	''' completion handling entirely: the caller then owns the EndInvoke call, and state is passed
	''' through unchanged rather than treated as a completion callback.
	''' </summary>
	Public Shared Function InvokeMethodAsync(ByVal d As DelegateStubs.Sub, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' The non-generic handler fits here because its cast expects the parameterless Sub.
			callback = New AsyncCallback(AddressOf AsyncMethodCompleted)
		End If
		' Start an asynchronous operation to execute the delegate in a thread from the CLR's thread pool
		' When the delegate is executed the AsyncMethodCompleted method is called 
		' (that in turn will call CompleteCallback - if any was passed)
		Return d.BeginInvoke(callback, state)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1)(ByVal d As DelegateStubs.Sub(Of T1), ByVal P1 As T1, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' The handler is closed over T1 so that its cast matches the exact type of d.
			callback = New AsyncCallback(AddressOf AsyncMethodCompleted(Of T1))
		End If
		' Arguments are evaluated on the calling thread and handed to BeginInvoke ahead of the
		' callback and state, which every delegate's BeginInvoke takes last.
		Return d.BeginInvoke(P1, callback, state)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2)(ByVal d As DelegateStubs.Sub(Of T1, T2), ByVal P1 As T1, ByVal P2 As T2, _
														ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' Closing the handler over both T1 and T2 keeps its cast aligned with d.
			callback = New AsyncCallback(AddressOf AsyncMethodCompleted(Of T1, T2))
		End If
		Return d.BeginInvoke(P1, P2, callback, state)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3), ByVal P1 As T1, _
															ByVal P2 As T2, ByVal P3 As T3, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' As above, for three arguments.
			callback = New AsyncCallback(AddressOf AsyncMethodCompleted(Of T1, T2, T3))
		End If
		Return d.BeginInvoke(P1, P2, P3, callback, state)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3, T4)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3, T4), _
																ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, _
																ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' As above, for four arguments.
			callback = New AsyncCallback(AddressOf AsyncMethodCompleted(Of T1, T2, T3, T4))
		End If
		Return d.BeginInvoke(P1, P2, P3, P4, callback, state)
	End Function
	Public Shared Function InvokeMethodAsync(Of T1, T2, T3, T4, T5)(ByVal d As DelegateStubs.Sub(Of T1, T2, T3, T4, T5), _
																	ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, ByVal P5 As T5, _
																	ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' As above, for five arguments.
			callback = New AsyncCallback(AddressOf AsyncMethodCompleted(Of T1, T2, T3, T4, T5))
		End If
		Return d.BeginInvoke(P1, P2, P3, P4, P5, callback, state)
	End Function
#End Region

#Region "Async function invoke helper"
	' This method will be called when any of the InvokeFunctionAsync calls without a callback completes
	Private Shared Sub AsyncFunctionCompleted(Of R)(ByVal ar As IAsyncResult)
		' Get the value returned by the invoked function
		Dim returnValue As R
		' returnValue is declared before the Try so that it stays in scope for the callback call
		' after the block.
		Try
			' EndInvoke on a Function delegate returns the function's result as R; the cast must
			' use Function(Of R), exactly as the installing overload did.
			returnValue = CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Function(Of R)).EndInvoke(ar)
		Catch
			' Returning here means the completion callback never receives a default R in place of
			' a missing result.
			Return
		End Try
		' The state must be exactly Sub(Of R), with the same R as the function's result; a
		' callback typed for another result, say Sub(Of Object) for an Integer function, is
		' skipped silently.
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub(Of R) Then
			' If there was a complete callback, then call it
			CType(ar.AsyncState, DelegateStubs.Sub(Of R)).Invoke(returnValue)
		End If
	End Sub
	''' <summary>
	''' If the function threw, EndInvoke rethrows here. The exception is caught so that it does
	''' not end the process on the pool thread, and the completion callback is not called.
	''' </summary>
	Private Shared Sub AsyncFunctionCompleted(Of R, P1)(ByVal ar As IAsyncResult)
		Dim returnValue As R
		Try
			' Function(Of R, P1) lists the result type first, so this handler's type arguments are
			' (R, P1) in that order.
			returnValue = CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Function(Of R, P1)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub(Of R) Then
			CType(ar.AsyncState, DelegateStubs.Sub(Of R)).Invoke(returnValue)
		End If
	End Sub
	''' <summary>
	''' Two-argument function counterpart; the flow is unchanged.
	''' </summary>
	Private Shared Sub AsyncFunctionCompleted(Of R, P1, P2)(ByVal ar As IAsyncResult)
		Dim returnValue As R
		Try
			returnValue = CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Function(Of R, P1, P2)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub(Of R) Then
			CType(ar.AsyncState, DelegateStubs.Sub(Of R)).Invoke(returnValue)
		End If
	End Sub
	''' <summary>
	''' Three-argument function counterpart.
	''' </summary>
	Private Shared Sub AsyncFunctionCompleted(Of R, P1, P2, P3)(ByVal ar As IAsyncResult)
		Dim returnValue As R
		Try
			returnValue = CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Function(Of R, P1, P2, P3)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub(Of R) Then
			CType(ar.AsyncState, DelegateStubs.Sub(Of R)).Invoke(returnValue)
		End If
	End Sub
	''' <summary>
	''' Four-argument function counterpart.
	''' </summary>
	Private Shared Sub AsyncFunctionCompleted(Of R, P1, P2, P3, P4)(ByVal ar As IAsyncResult)
		Dim returnValue As R
		Try
			returnValue = CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Function(Of R, P1, P2, P3, P4)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub(Of R) Then
			CType(ar.AsyncState, DelegateStubs.Sub(Of R)).Invoke(returnValue)
		End If
	End Sub
	''' <summary>
	''' Five-argument function counterpart.
	''' </summary>
	Private Shared Sub AsyncFunctionCompleted(Of R, P1, P2, P3, P4, P5)(ByVal ar As IAsyncResult)
		Dim returnValue As R
		Try
			returnValue = CType(CType(ar, AsyncResult).AsyncDelegate, DelegateStubs.Function(Of R, P1, P2, P3, P4, P5)).EndInvoke(ar)
		Catch
			Return
		End Try
		If Not ar.AsyncState Is Nothing AndAlso TypeOf ar.AsyncState Is DelegateStubs.Sub(Of R) Then
			CType(ar.AsyncState, DelegateStubs.Sub(Of R)).Invoke(returnValue)
		End If
	End Sub

	''' <summary>
	''' Fire-and-forget form for functions: the default handler calls EndInvoke and discards the
	''' result, since no completion callback is passed.
	''' </summary>
	Public Shared Function InvokeFunctionAsync(Of R)(ByVal d As DelegateStubs.Function(Of R)) As IAsyncResult
		Return InvokeFunctionAsync(Of R)(d, Nothing, Nothing)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1)(ByVal d As DelegateStubs.Function(Of R, T1), ByVal P1 As T1) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1)(d, P1, Nothing, Nothing)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2)(ByVal d As DelegateStubs.Function(Of R, T1, T2), ByVal P1 As T1, ByVal P2 As T2) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2)(d, P1, P2, Nothing, Nothing)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3), ByVal P1 As T1, _
																 ByVal P2 As T2, ByVal P3 As T3) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2, T3)(d, P1, P2, P3, Nothing, Nothing)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3, T4)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3, T4), ByVal P1 As T1, _
																	 ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2, T3, T4)(d, P1, P2, P3, P4, Nothing, Nothing)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3, T4, T5)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3, T4, T5), ByVal P1 As T1, _
																		 ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, ByVal P5 As T5) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2, T3, T4, T5)(d, P1, P2, P3, P4, P5, Nothing, Nothing)
	End Function

	Public Shared Function InvokeFunctionAsync(Of R)(ByVal d As DelegateStubs.Function(Of R), ByVal completeCallback As DelegateStubs.Sub(Of R)) As IAsyncResult
		Return InvokeFunctionAsync(Of R)(d, Nothing, completeCallback)
	End Function
	''' <summary>
	''' Worked example: InvokeFunctionAsync(Of Integer, String)(f, "abc", show) passes show as
	''' state, and the central overload installs AsyncFunctionCompleted(Of Integer, String).
	''' f("abc") then runs on a pool thread, EndInvoke yields its Integer, and show is called with
	''' that value on the same thread.
	''' </summary>
	Public Shared Function InvokeFunctionAsync(Of R, T1)(ByVal d As DelegateStubs.Function(Of R, T1), ByVal P1 As T1, ByVal completeCallback As DelegateStubs.Sub(Of R)) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1)(d, P1, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2)(ByVal d As DelegateStubs.Function(Of R, T1, T2), ByVal P1 As T1, ByVal P2 As T2, _
															 ByVal completeCallback As DelegateStubs.Sub(Of R)) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2)(d, P1, P2, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3), ByVal P1 As T1, _
																 ByVal P2 As T2, ByVal P3 As T3, ByVal completeCallback As DelegateStubs.Sub(Of R)) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2, T3)(d, P1, P2, P3, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3, T4)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3, T4), _
																	 ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, _
																	 ByVal completeCallback As DelegateStubs.Sub(Of R)) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2, T3, T4)(d, P1, P2, P3, P4, Nothing, completeCallback)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3, T4, T5)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3, T4, T5), _
																		 ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, ByVal P5 As T5, _
																		 ByVal completeCallback As DelegateStubs.Sub(Of R)) As IAsyncResult
		Return InvokeFunctionAsync(Of R, T1, T2, T3, T4, T5)(d, P1, P2, P3, P4, P5, Nothing, completeCallback)
	End Function

	''' <summary>
	''' Central function overload. With a caller-supplied callback, the result is available only if
	''' that callback casts AsyncDelegate back to the Function type and calls EndInvoke itself.
	''' </summary>
	Public Shared Function InvokeFunctionAsync(Of R)(ByVal d As DelegateStubs.Function(Of R), ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' Closing the handler over R makes it extract and forward a result of the right type.
			callback = New AsyncCallback(AddressOf AsyncFunctionCompleted(Of R))
		End If
		Return d.BeginInvoke(callback, state)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1)(ByVal d As DelegateStubs.Function(Of R, T1), ByVal P1 As T1, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' The handler's type arguments follow the delegate's order: result first, then the
			' argument type.
			callback = New AsyncCallback(AddressOf AsyncFunctionCompleted(Of R, T1))
		End If
		Return d.BeginInvoke(P1, callback, state)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2)(ByVal d As DelegateStubs.Function(Of R, T1, T2), ByVal P1 As T1, ByVal P2 As T2, _
															 ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			callback = New AsyncCallback(AddressOf AsyncFunctionCompleted(Of R, T1, T2))
		End If
		' Arguments go first, then the callback and state, matching the delegate's generated
		' BeginInvoke.
		Return d.BeginInvoke(P1, P2, callback, state)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3), ByVal P1 As T1, _
																 ByVal P2 As T2, ByVal P3 As T3, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			callback = New AsyncCallback(AddressOf AsyncFunctionCompleted(Of R, T1, T2, T3))
		End If
		Return d.BeginInvoke(P1, P2, P3, callback, state)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3, T4)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3, T4), _
																	 ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, _
																	 ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			' As above, for four arguments.
			callback = New AsyncCallback(AddressOf AsyncFunctionCompleted(Of R, T1, T2, T3, T4))
		End If
		Return d.BeginInvoke(P1, P2, P3, P4, callback, state)
	End Function
	Public Shared Function InvokeFunctionAsync(Of R, T1, T2, T3, T4, T5)(ByVal d As DelegateStubs.Function(Of R, T1, T2, T3, T4, T5), _
																		 ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, ByVal P5 As T5, _
																		 ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult
		If (callback Is Nothing) Then
			callback = New AsyncCallback(AddressOf AsyncFunctionCompleted(Of R, T1, T2, T3, T4, T5))
		End If
		' The returned IAsyncResult is the same object that later reaches the completion handler.
		Return d.BeginInvoke(P1, P2, P3, P4, P5, callback, state)
	End Function
#End Region
End Class

Namespace DelegateStubs
	' Declare a few useful delegates
	Public Delegate Sub [Sub]()
	''' <summary>
	''' Sub and Function are escaped with brackets because they are keywords; the generic type
	''' parameters are invariant, so the handlers' TypeOf and CType checks need exact type matches.
	''' </summary>
	Public Delegate Sub [Sub](Of T1)(ByVal P1 As T1)
	Public Delegate Sub [Sub](Of T1, T2)(ByVal P1 As T1, ByVal P2 As T2)
	Public Delegate Sub [Sub](Of T1, T2, T3)(ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3)
	Public Delegate Sub [Sub](Of T1, T2, T3, T4)(ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4)
	Public Delegate Sub [Sub](Of T1, T2, T3, T4, T5)(ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, ByVal P5 As T5)

	''' <summary>
	''' Function delegates put the result type R first, then the argument types.
	''' </summary>
	Public Delegate Function [Function](Of R)() As R
	Public Delegate Function [Function](Of R, T1)(ByVal P1 As T1) As R
	Public Delegate Function [Function](Of R, T1, T2)(ByVal P1 As T1, ByVal P2 As T2) As R
	Public Delegate Function [Function](Of R, T1, T2, T3)(ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3) As R
	Public Delegate Function [Function](Of R, T1, T2, T3, T4)(ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4) As R
	''' <summary>
	''' Five arguments is the largest arity declared, so no async overload exists for more.
	''' </summary>
	Public Delegate Function [Function](Of R, T1, T2, T3, T4, T5)(ByVal P1 As T1, ByVal P2 As T2, ByVal P3 As T3, ByVal P4 As T4, ByVal P5 As T5) As R
End Namespace
