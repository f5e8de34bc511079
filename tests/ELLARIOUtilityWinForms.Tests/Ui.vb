Imports System.Linq
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test body on an STA thread inside a shown form, as the controls run in a program.
''' </summary>
Public Module Ui
    Public Sub Run(ByVal body As Action(Of Form))
        Dim failure As Exception = Nothing
        Dim thread As New Thread(
            Sub()
                Using form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .Size = New Size(500, 300)}
                    AddHandler form.Shown,
                        Sub()
                            Try
                                Pump(50)
                                body(form)
                            Catch ex As Exception
                                failure = ex
                            End Try
                            form.Close()
                        End Sub
                    Application.Run(form)
                End Using
            End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>
    ''' Lets the form handle its messages and timers for the given time.
    ''' </summary>
    Public Sub Pump(ByVal milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While DateTime.Now < until
    End Sub

    ''' <summary>
    ''' Answers the next dialog as a user would: types fileName into its file name box, if given,
    ''' and clicks the button with the given text.
    ''' </summary>
    Public Sub AnswerDialog(ByVal buttonText As String, Optional ByVal fileName As String = Nothing)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                timer.Stop()
                Dim dialog = Application.OpenForms(Application.OpenForms.Count - 1)
                Dim all = AllControls(dialog)
                If fileName IsNot Nothing Then
                    all.OfType(Of ComboBox)().First(Function(c) c.Visible AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                End If
                all.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = buttonText).PerformClick()
            End Sub
        timer.Start()
    End Sub

    Public Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(AllControls(child))
        Next
        Return found
    End Function

    ''' <summary>
    ''' Counts the dark pixels on screen inside the control, such as those of a text.
    ''' </summary>
    Public Function InkPixels(ByVal ctl As Control) As Integer
        Dim count As Integer = 0
        Using bmp As New Bitmap(ctl.Width, ctl.Height)
            Using g = System.Drawing.Graphics.FromImage(bmp)
                g.CopyFromScreen(ctl.PointToScreen(Point.Empty), Point.Empty, ctl.Size)
            End Using
            For x = 0 To bmp.Width - 1
                For y = 0 To bmp.Height - 1
                    Dim c = bmp.GetPixel(x, y)
                    If (CInt(c.R) + c.G + c.B) \ 3 < 200 Then count += 1
                Next
            Next
        End Using
        Return count
    End Function
End Module
