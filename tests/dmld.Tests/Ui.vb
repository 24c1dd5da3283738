''' <summary>Answers the dialogs a form opens, as a user would, and reads the command line.</summary>
Friend Module Ui
    ''' <summary>The texts of the message boxes shown during the last Answering call.</summary>
    Public Messages As New List(Of String)

    Private Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>
    ''' Runs the action; each form that opens meanwhile goes to the next answer in order (none left: it is closed).
    ''' Message boxes are noted in Messages and closed.
    ''' </summary>
    Public Sub Answering(action As Action, ParamArray answers() As Action(Of Form))
        Messages.Clear()
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim queue As New Queue(Of Action(Of Form))(answers)
        Dim h As EventHandler =
            Sub(s, e)
                For Each f In Application.OpenForms.Cast(Of Form).ToList()
                    If seen.Contains(f) OrElse Not f.Visible Then Continue For
                    seen.Add(f)
                    If f.GetType().Name = "MessageBoxForm" Then
                        Messages.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                        f.Close()
                    ElseIf queue.Count > 0 Then
                        queue.Dequeue()(f)
                    Else
                        f.Close()
                    End If
                Next
            End Sub
        AddHandler Application.Idle, h
        Try
            action()
        Finally
            RemoveHandler Application.Idle, h
        End Try
    End Sub

    ''' <summary>Types the path into the file dialog's name box and presses Open.</summary>
    Public Function PickFile(file As String) As Action(Of Form)
        Return Sub(d)
                   AllControls(d).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                   AllControls(d).OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
               End Sub
    End Function

    Private wm As Process

    ''' <summary>Form.Activated needs a window manager on the X display: starts one (it quits where one runs).</summary>
    Public Sub EnsureWindowManager()
        If wm IsNot Nothing Then Return
        wm = Process.Start(New ProcessStartInfo("matchbox-window-manager", "-use_titlebar no") With {.UseShellExecute = False})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not wm.HasExited Then wm.Kill()
        Threading.Thread.Sleep(300)
    End Sub

    ''' <summary>Lets the form handle its events until the condition holds (at most 5 s).</summary>
    Public Sub WaitFor(condition As Func(Of Boolean))
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not condition() AndAlso sw.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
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
