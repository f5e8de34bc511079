' Runs each IsMatch or Match call on its own background thread, and the caller waits at most a
' fixed interval, two seconds by default. TimedExecute starts the thread and waits on an
' AutoResetEvent. It then returns the result, rethrows the exception the regex raised, or aborts
' the thread and throws TimeoutException naming the pattern and input. Matches builds on Match,
' stepping one character past each hit's start. A timeout partway through that walk ends the list
' instead of failing.
Imports System.Text.RegularExpressions
Imports CALVEREX.FirmwareProgrammer.Logging
Imports System.Threading

Public Class TimedRegex

  Private Const DEFAULT_TIMEOUT_MILLISECONDS As Integer = 2000

  Private m_pattern As String
  Private m_regex As Regex
  Private m_timeoutInterval As TimeSpan

  ''' <summary>
  ''' Generic single-argument function type used to hand the regex call to the worker thread; its
  ''' input must be a reference type.
  ''' </summary>
  Private Delegate Function Lambda_Delegate(Of T As Class, K)(ByVal input As T) As K

#Region " Constructors "

  ''' <summary>
  ''' Uses default regex options.
  ''' </summary>
  Public Sub New(ByVal pattern As String)
    m_regex = New Regex(pattern)
    m_pattern = pattern
    m_timeoutInterval = TimeSpan.FromMilliseconds(DEFAULT_TIMEOUT_MILLISECONDS)
  End Sub

  Public Sub New(ByVal pattern As String, ByVal options As RegexOptions)
    Me.New(pattern, options, DEFAULT_TIMEOUT_MILLISECONDS)
  End Sub

  Public Sub New(ByVal pattern As String, ByVal options As RegexOptions, ByVal timeoutMilliseconds As Integer)
    Me.New(pattern, options, TimeSpan.FromMilliseconds(timeoutMilliseconds))
  End Sub

  Public Sub New(ByVal pattern As String, ByVal options As RegexOptions, ByVal timeoutInterval As TimeSpan)
    m_pattern = pattern
    m_regex = New Regex(pattern, options)
    m_timeoutInterval = timeoutInterval
  End Sub

#End Region

#Region " IsMatch overloads "

  Public Function IsMatch(ByVal input As String) As Boolean
    Return TimedExecute(Of String, Boolean)(input, Function(s As String) m_regex.IsMatch(s))
  End Function

  Public Function IsMatch(ByVal input As String, ByVal startat As Integer) As Boolean
    Return TimedExecute(Of String, Boolean)(input, Function(s As String) m_regex.IsMatch(s, startat))
  End Function

#End Region

#Region " Match overloads "

  Public Function Match(ByVal input As String) As Match
    Return TimedExecute(Of String, Match)(input, Function(s As String) m_regex.Match(s))
  End Function

  Public Function Match(ByVal input As String, ByVal beginning As Integer, ByVal length As Integer) As Match
    Return TimedExecute(Of String, Match)(input, Function(s As String) m_regex.Match(s, beginning, length))
  End Function

  Public Function Match(ByVal input As String, ByVal startat As Integer) As Match
    Return TimedExecute(Of String, Match)(input, Function(s As String) m_regex.Match(s, startat))
  End Function

#End Region

#Region " Matches overloads "

  Public Function Matches(ByVal input As String) As List(Of Match)
    Return Matches(input, 0)
  End Function

  Public Function Matches(ByVal input As String, ByVal startat As Integer) As List(Of Match)
    Dim matchList As New List(Of Match)
    ' A timeout on this first call is not caught here and reaches the caller.
    Dim m As Match = Match(input, startat)
    Do While m.Success
      matchList.Add(m)
      ' Stops on a match at the very end of the string, such as an empty match, which would
      ' otherwise restart beyond the input.
      If m.Index >= input.Length Then Exit Do
      Try
        ' Restarting one position after the previous match start, not after its end, also finds
        ' overlapping hits: pattern "aa" on "aaa" yields matches at 0 and 1.
        m = Match(input, m.Index + 1)
      Catch ex As TimeoutException
        ' There may have been a regular expression timeout.
        ' This is not fatal, likely be an "evil" regex pattern or data causing
        ' a long running loop in the regular expression.
        Log.ErrorException("Regular expression problem:", ex)
        Exit Do
      End Try
    Loop
    Return matchList
  End Function

#End Region

  ''' <summary>
  ''' Runs on the worker thread. The handle is set only after func returns normally. TimedExecute
  ''' passes a func that catches its own errors, so the caller is signalled and rethrows them.
  ''' </summary>
  Private Function TimedExecute_1(Of T As Class, K) _
                                  (ByVal input As T, _
                                   ByVal func As Lambda_Delegate(Of T, K), _
                                   ByVal waitHandle As AutoResetEvent, _
                                   ByRef ret As K) _
                                   As K
    Try
      ret = func(input)
      waitHandle.Set()
    Catch
      ' Abort the thread, nothing we can do.
    End Try
    Return ret
  End Function

  Private Function TimedExecute(Of T As Class, K) _
                                 (ByVal input As T, _
                                  ByVal func As Lambda_Delegate(Of T, K)) _
                                  As K
    Dim ret As K = Nothing
    Dim err As Exception = Nothing
    ' Catching inside the worker means a failing regex still returns and sets the handle, so the
    ' caller rethrows at once instead of waiting out the timeout. ret and err are closure
    ' variables shared with the worker thread.
    Dim wrapped As Lambda_Delegate(Of T, K) = Function(s As T)
                                                Try
                                                  Return func(s)
                                                Catch ex As Exception
                                                  err = ex
                                                  Return Nothing
                                                End Try
                                              End Function
    Using waitHandle As New AutoResetEvent(False)
      ' ret is passed ByRef, so the worker's assignment is visible here after the wait.
      Dim th As New Thread(Sub() TimedExecute_1(Of T, K)(input, wrapped, waitHandle, ret))
      ' A background thread does not keep the process alive if it is still stuck in a regex.
      th.IsBackground = True
      th.Name = String.Format("{0} Thread", Me.GetType.Name)
      th.Start()
      Dim timedOut As Boolean = Not waitHandle.WaitOne(m_timeoutInterval, False)
      ' Closing here means a worker that finishes after a timeout fails on Set, and the empty
      ' Catch in TimedExecute_1 absorbs that failure.
      waitHandle.Close()
      If timedOut Then
        Try
          ' Abort can itself throw, so any error from it is ignored and the timeout is still
          ' reported.
          th.Abort()
        Catch
          ' No op
        End Try
        Throw New TimeoutException(String.Format("Timeout waiting for regex: [{0}] to parse [{1}].", Me.m_pattern, input))
      End If
      ' The captured exception object is rethrown on the calling thread, so callers see the
      ' regex's own error type.
      If err IsNot Nothing Then Throw err
    End Using
    Return ret
  End Function

End Class
