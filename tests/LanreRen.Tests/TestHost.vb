Imports System.IO
Imports AcadHost
Imports Autodesk.AutoCAD.DatabaseServices
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh drawing per test, the add-in loaded, console capture and answers to the form's dialogs.</summary>
Module TestHost
    ''' <summary>The settings files shipped with the part (copied beside the tests).</summary>
    Public ReadOnly Shipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings")

    Public Function NewDrawing() As Database
        ' Open gives a fresh document, and Load registers the add-in's commands with the host.
        Host.Open()
        Host.Load(GetType(LanreRen.Dekigatakanri).Assembly)
        ' INITIALFILENAME is shared state that survives between tests, so every field the tests
        ' read is reset here. This is also why the assembly runs tests one at a time.
        LanreRen.INITIALFILENAME.ImportFolder = "" : LanreRen.INITIALFILENAME.ExportFolder = ""
        LanreRen.INITIALFILENAME.LegendTabalesINIFileName = "" : LanreRen.INITIALFILENAME.KanrichiINIFileName = ""
        LanreRen.INITIALFILENAME.TemplateFolder = "" : LanreRen.INITIALFILENAME.HelpFileName = ""
        LanreRen.INITIALFILENAME.CsvOutput = False
        ' Deleting the temp file ensures it exists afterwards only if the test itself writes it.
        File.Delete(LanreRen.INITIALFILENAME.TempFileName)
        Return Host.Document.Database
    End Function

    Public Function NewFolder() As String
        ' The N-format GUID keeps folders from different calls and runs apart.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "LanreRenTest" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>Runs the action and returns what it wrote on the command line.</summary>
    Public Function Output(action As Action) As String
        Dim old = Console.Out
        Dim sw As New StringWriter()
        Console.SetOut(sw)
        Try
            action()
        Finally
            ' Console output is restored even when the action throws; otherwise later tests would
            ' write into a stale writer.
            Console.SetOut(old)
        End Try
        Return sw.ToString()
    End Function

    Public Function Run(ParamArray lines() As String) As String
        ' Each string is one line fed to the host command line: a command name or an answer to its
        ' prompt.
        Return Output(Sub() Host.Run(lines))
    End Function

    Public Function OpenForm() As LanreRen.frmSetting
        Dim f As New LanreRen.frmSetting()
        ' Show, not ShowDialog, so the test keeps running while the form is open. The caller owns
        ' and disposes it.
        f.Show()
        Return f
    End Function

    ''' <summary>Answers the modal dialogs that open next, one action each, in order.</summary>
    Public Sub OnDialogs(ParamArray actions() As Action(Of Form))
        ' Forms already open are recorded, so only a newly opened modal form is answered.
        Dim known = Application.OpenForms.Cast(Of Form).ToList()
        Dim queue As New Queue(Of Action(Of Form))(actions)
        ' A WinForms timer ticks on the UI thread, and it keeps ticking inside the modal dialog's
        ' message loop. This lets it act while the click that opened the dialog is still blocked.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible AndAlso x.Modal AndAlso Not known.Contains(x))
                               If f Is Nothing Then Return
                               Try
                                   ' Peek instead of Dequeue: if the action throws
                                   ' InvalidOperationException, the same action is retried on the
                                   ' next tick.
                                   queue.Peek()(f)
                               Catch e As InvalidOperationException
                                   Return
                               End Try
                               ' The answered form is recorded so it is never answered twice, even
                               ' if it stays open briefly.
                               known.Add(f)
                               queue.Dequeue()
                               ' The timer stops once every queued action has run.
                               If queue.Count = 0 Then t.Stop()
                           End Sub
        t.Start()
    End Sub

    Public Function Click(text As String) As Action(Of Form)
        ' First throws if the dialog has no button with exactly this text.
        Return Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text = text).PerformClick()
    End Function

    ''' <summary>Types the path into a file dialog and opens (or saves) it.</summary>
    Public Function AcceptFile(path As String) As Action(Of Form)
        Return Sub(f)
                   ' The file name field is taken to be the first combo box with the DropDown
                   ' style.
                   f.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
               End Sub
    End Function

    ''' <summary>Closes a message box and keeps its text.</summary>
    Public Function KeepMessage(texts As List(Of String)) As Action(Of Form)
        Return Sub(f)
                   ' The text comes from the dialog's private msgbox_text field, read by
                   ' reflection, so only dialogs with that field can be used here.
                   texts.Add(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                   f.Close()
               End Sub
    End Function

    Public Function ModelSpace(Of T As Entity)(db As Database) As List(Of T)
        ' Every object in the current space is opened for read and filtered by type, so the list
        ' keeps the record's own order.
        Return CType(db.CurrentSpaceId.GetObject(OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId)() _
            .Select(Function(id) id.GetObject(OpenMode.ForRead)).OfType(Of T).ToList()
    End Function
End Module
