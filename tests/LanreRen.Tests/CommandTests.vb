Imports AcadHost
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports LanreRen
Imports Xunit

''' <summary>The small commands as the runner calls them.</summary>
Public Class CommandTests
    <Fact>
    Public Sub TheSendCommandsQueueTheirHostCommandsEachEndedBySpaceOrEnter()
        NewDrawing()
        Dim cls As New ACADVBDotNetCls()
        ' Send_ConvertPlines is called straight on the class rather than through the runner, so it
        ' only queues text on Host.Document.SentCommands. Joining the queue shows each queued
        ' command ends with a space.
        cls.Send_ConvertPlines()
        Assert.Equal("._AeccConvertPlines ._zoom _all ", String.Concat(Host.Document.SentCommands))
        ' The queue is emptied so the runner checks below see only their own commands.
        Host.Document.SentCommands.Clear()

        ' Run hands each name to the host runner and returns the captured console text, in which
        ' every host command shows up as a "Command: " line.
        Dim printed = Run("Send_Make3DPolyline", "Send_ISOLATEOBJECTS", "Send_Offset", "Send_Convert3DPlines",
                          "SendACommandToAutoCAD", "Send_SurfaceFromPointCloud")
        ' Seven echoed commands are expected from six names, so one of the names sends two host
        ' commands.
        For Each sent In {"._3dpoly", "ISOLATEOBJECTS", "._Offset", "._AeccConvert3dPolys", "._circle 2,2,0 4", "._zoom _all", "._AeccSurfaceFromPointCloud"}
            ' Carriage returns are stripped first, so a command ended by a space and one ended by
            ' Enter both match a line ending in a bare line feed.
            Assert.Contains("Command: " & sent & vbLf, printed.Replace(vbCr, ""))
        Next
    End Sub

    <Fact>
    Public Sub TheDocumentWindowCommandsSizeMinimizeMaximizeAndTellTheState()
        NewDrawing()
        Dim win = Host.Document.Window
        ' SizeDocumentWindow has to leave the window in the Normal state at 400 by 400
        ' device-independent units.
        Run("SizeDocumentWindow")
        Assert.Equal(Autodesk.AutoCAD.Windows.Window.State.Normal, win.WindowState)
        Assert.Equal(New System.Windows.Size(400, 400), win.DeviceIndependentSize)

        Dim messages As New List(Of String)
        ' One KeepMessage handler per expected message box, in order. MinMaxDocumentWindow
        ' accounts for the first two and CurrentDocWindowState for the third.
        OnDialogs(KeepMessage(messages), KeepMessage(messages), KeepMessage(messages))
        Run("MinMaxDocumentWindow", "CurrentDocWindowState")
        Assert.Equal({"Minimized", "Maximized", "The document window is Maximized"}, messages)
        ' The last state change sticks, so the window is still Maximized after the state report.
        Assert.Equal(Autodesk.AutoCAD.Windows.Window.State.Maximized, win.WindowState)
    End Sub

    <Fact>
    Public Sub APolylineIsAddedAndTheSelectedObjectsTurnGreen()
        Dim db = NewDrawing()
        Run("AddLightweightPolyline")
        Dim pl = ModelSpace(Of Polyline)(db).Single()
        ' The polyline must have exactly these three vertices, in this order.
        Assert.Equal({New Point2d(2, 4), New Point2d(4, 2), New Point2d(6, 4)}, pl.Vertices.Select(Function(v) v.Point))

        Dim line As New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0))
        db.AddToDrawing(line)
        ' The selection is answered with both handles joined by a space. Both entities must then
        ' carry colour index 3.
        Run("SelectObjectsOnscreen", pl.Handle.ToString() & " " & line.Handle.ToString())
        Assert.Equal({3, 3}, {pl.ColorIndex, line.ColorIndex})
    End Sub

    <Fact>
    Public Sub TheGridCommandsAskForTheBoundsAndTheIntervalAndSendTheGridCommand()
        NewDrawing()
        ' Each SetCreatePointOnGrid takes two corner points, and CreatePointOnGrid takes the
        ' interval 1. Both pairs of bounds must end up in one -CreatePointOnGrid line, in the
        ' order they were set.
        Dim printed = Run("SetCreatePointOnGrid", "0,0,0", "10,10,0", "SetCreatePointOnGrid", "20,0,0", "30,10,0", "CreatePointOnGrid", "1")
        Assert.Contains("Command: -CreatePointOnGrid 0,0,0 0 1 1 10,10,0 n 20,0,0 0 1 1 30,10,0 n" & vbLf, printed.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub ThePolylineCentreIsTheMiddleOfTheBoxOfAllFourVertices()
        ' First case: the box spans x 0..10 and y 0..4, so the centre is ((0+10)/2, (0+4)/2) =
        ' (5,2). The second case is a 10 by 4 box far from the origin, centred at (200005,
        ' -149998).
        For Each c In {New With {.Pts = {New Point2d(0, 0), New Point2d(10, 0), New Point2d(7, 4), New Point2d(3, 4)}, .Centre = New Point2d(5, 2)},
                       New With {.Pts = {New Point2d(200000, -150000), New Point2d(200010, -150000), New Point2d(200010, -149996), New Point2d(200000, -149996)}, .Centre = New Point2d(200005, -149998)}}
            Dim pl As New Polyline()
            For i As Integer = 0 To 3
                ' A zero bulge and zero widths keep every segment straight and thin.
                pl.AddVertexAt(i, c.Pts(i), 0, 0, 0)
            Next
            Assert.Equal(c.Centre, ACADVBDotNetCls.CenterPointasPline(pl))
        Next
    End Sub
End Class
