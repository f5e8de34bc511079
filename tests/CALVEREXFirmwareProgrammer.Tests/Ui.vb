Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports CALVEREX.FirmwareProgrammer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test body on an STA thread with the Windows Forms message context, as the program's UI
''' thread runs, and reaches the program's private members.
''' </summary>
Public Module Ui
    Public ReadOnly DataFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")

    ''' <summary>
    ''' Runs the Shared Sub bodyName of T in a new AppDomain whose entry assembly is this one.
    ''' </summary>
    Public Sub InProgram(Of T)(ByVal bodyName As String)
        Dim result = Path.GetTempFileName()
        Dim domain = AppDomain.CreateDomain(bodyName, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Dim rc = domain.ExecuteAssembly(GetType(Ui).Assembly.Location, New String() {GetType(T).AssemblyQualifiedName, bodyName, result})
        Dim failure = File.ReadAllText(result)
        File.Delete(result)
        Assert.True(rc = 0, failure)
    End Sub

    Public Sub Run(ByVal body As Action)
        Dim failure As Exception = Nothing
        Dim thread As New Thread(
            Sub()
                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                Try
                    body()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.ToString())
    End Sub

    ''' <summary>
    ''' Starts the program (Startup.Main with args) and runs body on its main window once the window
    ''' is shown, then closes it (when closeWhen holds, if given). Updates are not checked and the .hex association is not asked.
    ''' </summary>
    Public Sub RunProgram(ByVal args() As String, ByVal body As Action(Of frmMain), Optional ByVal closeWhen As Func(Of Boolean) = Nothing)
        Dim failure As Exception = Nothing
        Dim onIdle As EventHandler = Nothing
        onIdle =
            Sub(sender, e)
                Dim f = Global.CALVEREX.FirmwareProgrammer.My.MyProject.Forms.frmMain
                If Not f.Visible Then Return
                RemoveHandler Application.Idle, onIdle
                ' Set after Startup's settings upgrade, before the window's own idle checks run. Dev
                ' mode makes the frequency daily, so there the last check is today.
                Global.CALVEREX.FirmwareProgrammer.My.MySettings.Default.DontAskAssociatedWithHexFiles = True
                Global.CALVEREX.FirmwareProgrammer.My.MySettings.Default.CheckForUpdatesFrequency = ELLARIO.Utility.ApplicationUtility.UpdateFrequency.Never
                If Startup.RunningInDevMode Then Global.CALVEREX.FirmwareProgrammer.My.MySettings.Default.LastCheckedForUpdate = Date.Today
                Try
                    body(f)
                Catch ex As Exception
                    failure = ex
                End Try
                If closeWhen Is Nothing Then
                    f.Close()
                Else
                    ' The program's own loop runs on until closeWhen holds, at most 15 s.
                    Dim until = DateTime.Now.AddSeconds(15)
                    Dim poll As New System.Windows.Forms.Timer With {.Interval = 100}
                    AddHandler poll.Tick,
                        Sub()
                            If Not closeWhen() AndAlso DateTime.Now < until Then Return
                            poll.Stop()
                            f.Close()
                        End Sub
                    poll.Start()
                End If
            End Sub
        AddHandler Application.Idle, onIdle
        Startup.Main(args)
        If failure Is Nothing AndAlso FormFailures.Count > 0 Then failure = FormFailures(0)
        If failure IsNot Nothing Then Throw New Exception(failure.ToString())
    End Sub

    ''' <summary>
    ''' Replaces the window's port by one that stays closed (Abort), so what it writes goes nowhere.
    ''' </summary>
    Public Function ClosedPort(ByVal f As frmMain) As clsSerialPort
        Dim comm As New clsSerialPort(f.DisplayBox)
        comm.Abort()
        SetField(f, "comm", comm)
        Return comm
    End Function

    ''' <summary>
    ''' Failures of OnForm actions; RunProgram reports them.
    ''' </summary>
    Public ReadOnly FormFailures As New List(Of Exception)

    ''' <summary>
    ''' Runs action once on the first visible open form (such as a modal dialog) that matches.
    ''' </summary>
    Public Sub OnForm(ByVal matches As Func(Of Form, Boolean), ByVal action As Action(Of Form))
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                For Each frm As Form In Application.OpenForms
                    If frm.Visible AndAlso matches(frm) Then
                        t.Stop()
                        Try
                            action(frm)
                        Catch ex As Exception
                            FormFailures.Add(ex)
                            frm.Close()
                        End Try
                        Return
                    End If
                Next
            End Sub
        t.Start()
    End Sub

    Public Sub OnForm(ByVal formName As String, ByVal action As Action(Of Form))
        OnForm(Function(frm) frm.Name = formName, action)
    End Sub

    ''' <summary>
    ''' Answers the next message box with its default button.
    ''' </summary>
    Public Sub OnMessageBox(ByVal action As Action(Of String))
        OnForm(Function(frm) frm.GetType().Name = "MessageBoxForm",
            Sub(frm)
                action(String.Join(" ", (From c As Control In frm.Controls Select c.Text).ToArray()) & " " & frm.Text)
                frm.Close()
            End Sub)
    End Sub

    ''' <summary>
    ''' Pumps until condition holds, at most 10 s.
    ''' </summary>
    Public Sub PumpUntil(ByVal condition As Func(Of Boolean))
        Dim until = DateTime.Now.AddSeconds(10)
        Do Until condition() OrElse DateTime.Now > until
            Pump(50)
        Loop
    End Sub

    ''' <summary>
    ''' Pumps until condition holds; past the given time the test fails.
    ''' </summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If DateTime.Now > until Then Throw New TimeoutException("Not reached in " & milliseconds & " ms")
            Pump(50)
        Loop
    End Sub

    Public Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(AllControls(child))
        Next
        Return found
    End Function

    Public Sub Pump(ByVal milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While DateTime.Now < until
    End Sub

    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Public Function GetField(ByVal obj As Object, ByVal name As String) As Object
        Return obj.GetType().GetField(name, Any).GetValue(obj)
    End Function

    Public Sub SetField(ByVal obj As Object, ByVal name As String, ByVal value As Object)
        Dim fi = obj.GetType().GetField(name, Any)
        If fi.FieldType.IsEnum Then value = [Enum].ToObject(fi.FieldType, value)
        fi.SetValue(obj, value)
    End Sub

    Public Function CallMethod(ByVal obj As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return obj.GetType().GetMethod(name, Any).Invoke(obj, args)
    End Function
End Module
