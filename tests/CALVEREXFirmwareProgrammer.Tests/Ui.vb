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
    ''' is shown, then closes it. Updates are not checked and the .hex association is not asked.
    ''' </summary>
    Public Sub RunProgram(ByVal args() As String, ByVal body As Action(Of frmMain))
        Dim failure As Exception = Nothing
        Dim onIdle As EventHandler = Nothing
        onIdle =
            Sub(sender, e)
                Dim f = Global.CALVEREX.FirmwareProgrammer.My.MyProject.Forms.frmMain
                If Not f.Visible Then Return
                RemoveHandler Application.Idle, onIdle
                ' Set after Startup's settings upgrade, before the window's own idle checks run.
                Global.CALVEREX.FirmwareProgrammer.My.MySettings.Default.DontAskAssociatedWithHexFiles = True
                Global.CALVEREX.FirmwareProgrammer.My.MySettings.Default.CheckForUpdatesFrequency = ELLARIO.Utility.ApplicationUtility.UpdateFrequency.Never
                Try
                    body(f)
                Catch ex As Exception
                    failure = ex
                End Try
                f.Close()
            End Sub
        AddHandler Application.Idle, onIdle
        Startup.Main(args)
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
