''' <summary>
''' Checks logging at startup. SetUp saves the current log level and raises it to Trace, then
''' RunTests writes a plain trace, a trace with frame info and an exception trace, and TearDown
''' restores the saved level. BadWork catches and logs its own divide-by-zero with two extra Data
''' entries. Because of that, TestException wraps and rethrows only if something in that handler
''' throws.
''' </summary>
Public Module StartupTests
	Private _initialLogLevel As Logging.LogLevel
	Public Sub RunTests()
		SetUp()
		TestTrace()
		TestTraceLine()
		TestExceptionTracing()
		TearDown()
	End Sub

	Public Sub SetUp()
		_initialLogLevel = Logging.Log.LogLevel
		Logging.Log.LogLevel = Logging.LogLevel.Trace
	End Sub

	Public Sub TearDown()
		Logging.Log.LogLevel = _initialLogLevel
	End Sub

	Public Sub TestTrace()
		Logging.Log.Trace("This is a trace test")
	End Sub

	Public Sub TestTraceLine()
		Logging.Log.TraceFrames("This is a trace test with line info")
	End Sub

	Public Sub TestExceptionTracing()
		Try
			TestException("testvalue")
		Catch ex As Exception
			Logging.Log.TraceException("Exception occurred while processing TestException()", ex)
		End Try
	End Sub

	Private Sub TestException(p As String)
		Try
			BadWork()
		Catch ex As Exception
			Throw New Exception("Something wrong happened when calling BadWork()", ex)
		End Try
	End Sub

	Private Sub BadWork()
		Try
			Dim i As Integer = 0
			Dim j As Integer = 1 \ i
		Catch ex As Exception
			ex.Data.Add("item1", "value1")
			ex.Data.Add("item2", New List(Of String))
			Logging.Log.ErrorException("Caught a divide by zero", ex)
		End Try
	End Sub
End Module
