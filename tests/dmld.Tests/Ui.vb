''' <summary>Answers the dialogs a form opens, as a user would, and reads the command line.</summary>
Friend Module Ui
    ''' <summary>The texts of the message boxes shown during the last Answering call.</summary>
    Public Messages As New List(Of String)

    Private Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>
    ''' Runs the action; each form that opens meanwhile goes to the next answer in order (none left: it is closed).
    ''' Message boxes are noted in Messages and closed. An answer that fails, or a dialog still open after
    ''' 30 s, closes the dialogs and fails the call instead of leaving it waiting.
    ''' </summary>
    Public Sub Answering(action As Action, ParamArray answers() As Action(Of Form))
        Messages.Clear()
        ' Mono's file dialog hangs on Open when the folder it remembers (LastFolder) is gone: start it in one that exists.
        Dim config = GetType(Form).Assembly.GetType("System.Windows.Forms.MWFConfig")
        Dim last = TryCast(config.GetMethod("GetValue").Invoke(Nothing, {"FileDialog", "LastFolder"}), String)
        If last Is Nothing OrElse Not IO.Directory.Exists(last) Then config.GetMethod("SetValue").Invoke(Nothing, {"FileDialog", "LastFolder", IO.Path.GetTempPath()})
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim opened As New List(Of Form)
        Dim queue As New Queue(Of Action(Of Form))(answers)
        Dim failure As Exception = Nothing
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Dim h As EventHandler =
            Sub(s, e)
                If clock.ElapsedMilliseconds > 30000 Then
                    failure = If(failure, New TimeoutException("A dialog stayed open."))
                    For Each f In opened.Where(Function(x) x.Visible).ToList()
                        f.Close()
                    Next
                    Return
                End If
                For Each f In Application.OpenForms.Cast(Of Form).ToList()
                    If seen.Contains(f) OrElse Not f.Visible Then Continue For
                    seen.Add(f)
                    opened.Add(f)
                    If f.GetType().Name = "MessageBoxForm" Then
                        Messages.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                        f.Close()
                    ElseIf queue.Count > 0 Then
                        Try
                            queue.Dequeue()(f)
                        Catch ex As Exception
                            failure = If(failure, ex)
                            f.Close()
                        End Try
                    Else
                        f.Close()
                    End If
                Next
            End Sub
        Using tick As New Timer With {.Interval = 200}
            AddHandler Application.Idle, h
            AddHandler tick.Tick, h
            tick.Start()
            Try
                action()
            Finally
                RemoveHandler Application.Idle, h
                tick.Stop()
            End Try
        End Using
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Types the path into the file dialog's name box and presses Open.</summary>
    Public Function PickFile(file As String) As Action(Of Form)
        Return Sub(d)
                   AllControls(d).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                   AllControls(d).OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
               End Sub
    End Function

    ''' <summary>Raises Form.Activated, as the window system does when the form gets the focus.</summary>
    Public Sub Activate(f As Form)
        GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
    End Sub

    ''' <summary>Runs the action and returns what it wrote on the command line.</summary>
    Public Function CommandLine(action As Action) As String
        Dim old = Console.Out
        Dim sw As New StringWriter
        Console.SetOut(sw)
        Try
            action()
        Finally
            Console.SetOut(old)
        End Try
        Return sw.ToString()
    End Function
End Module
