' Shares a FIFO queue between threads: Enqueue and Dequeue lock a private object around an inner
' Queue(Of T). When WaitingEnabled is set, each Enqueue signals an AutoResetEvent exposed as
' SetEvent, so a consumer can block until data arrives. Print writes lock tracing to the log and
' console only when Name is set and Debugging is on. Dispose closes the event, after which
' enqueuing with waiting enabled fails.
Imports System.Threading
Imports CALVEREX.FirmwareProgrammer.Logging

Public Class WaitableQueue(Of T)

  Implements IEnumerable(Of T)
  Implements ICollection
  Implements IDisposable

#Region " Private Members "

  Private _sync As New Object
  Private _queue As New Queue(Of T)
  ''' <summary>
  ''' This event resets automatically: one wait consumes the signal. Several enqueues before a wait
  ''' therefore leave only one pending signal, so the consumer should dequeue until Count is zero.
  ''' </summary>
  Private _wait As New AutoResetEvent(False)
  Public Name As String = ""
  Public Debugging As Boolean = False

  ''' <summary>
  ''' Off by default, so no signal is raised until a caller turns it on.
  ''' </summary>
  Public WaitingEnabled As Boolean = False

#End Region

#Region " Constructors "

  Public Sub New()

  End Sub

#End Region

#Region " Public Methods "

  Public Sub Print(ByVal msg As String)
    If Name = "" Then Return
    If Not Debugging Then Return
    Log.Trace(Me.Name & ": " & msg)
    Console.WriteLine(Me.Name & ": " & msg)
  End Sub

  Public Sub Enqueue(ByVal item As T)
    Print("Waiting to lock enqueue...")
    SyncLock _sync
      Print("   Enqueuing")
      _queue.Enqueue(item)

      If WaitingEnabled Then
            _wait.Set()
        End If
      Print("...Unlocking enqueue")
    End SyncLock
  End Sub

  Public Function Dequeue() As T
    Print("Waiting to lock dequeue...")
    Dim result As T
    SyncLock _sync
      Print("   Dequeuing")
      ' Queue.Dequeue throws InvalidOperationException when the queue is empty, so check Count or
      ' wait on SetEvent first.
      result = _queue.Dequeue
      Print("...Unlocking dequeue")
    End SyncLock
    Return result
  End Function

  Public Function Clear() As T
    Print("Waiting to lock Clear...")
    Dim result As T
    SyncLock _sync
      Print("   Clearing")
      _queue.Clear()
      Print("...Unlocking Clear")
    End SyncLock
    Return result
  End Function

#End Region

#Region " Public Properties "

  Public ReadOnly Property SetEvent As System.Threading.WaitHandle
    Get
      Return _wait
    End Get
  End Property

#End Region

#Region " IEnumerable (of T) Members "

  ''' <summary>
  ''' Enumeration, Count and CopyTo read the inner queue without taking _sync.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
    Return _queue.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return _queue.GetEnumerator
  End Function

#End Region

#Region " ICollection Members "

  Public Sub CopyTo(array As System.Array, index As Integer) Implements System.Collections.ICollection.CopyTo
    CType(_queue, ICollection).CopyTo(array, index)
  End Sub

  Public ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
    Get
      Return _queue.Count
    End Get
  End Property

  Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      Return CType(_queue, ICollection).IsSynchronized
    End Get
  End Property

  ''' <summary>
  ''' This is the inner queue's own root, not the lock that Enqueue and Dequeue use, so locking on
  ''' it does not hold them off.
  ''' </summary>
  Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
    Get
      Return CType(_queue, ICollection).SyncRoot
    End Get
  End Property

#End Region

#Region " IDisposable Support "

  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        ' The event is the only handle this class owns that needs releasing.
        _wait.Close()
      End If
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

#End Region

End Class
