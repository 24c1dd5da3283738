Imports AcadHost
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports LanreRen
Imports Xunit

''' <summary>Issue 5: the small commands as the runner calls them.</summary>
Public Class CommandTests
    <Fact>
    Public Sub TheSendCommandsQueueTheirHostCommandsEachEndedBySpaceOrEnter()
        NewDrawing()
        Dim cls As New ACADVBDotNetCls()
        cls.Send_ConvertPlines()
        Assert.Equal("._AeccConvertPlines ._zoom _all ", String.Concat(Host.Document.SentCommands))
        Host.Document.SentCommands.Clear()

        Dim printed = Run("Send_Make3DPolyline", "Send_ISOLATEOBJECTS", "Send_Offset", "Send_Convert3DPlines",
                          "SendACommandToAutoCAD", "Send_SurfaceFromPointCloud")
        For Each sent In {"._3dpoly", "ISOLATEOBJECTS", "._Offset", "._AeccConvert3dPolys", "._circle 2,2,0 4", "._zoom _all", "._AeccSurfaceFromPointCloud"}
            Assert.Contains("Command: " & sent & vbLf, printed.Replace(vbCr, ""))
        Next
    End Sub

    <Fact>
    Public Sub TheDocumentWindowCommandsSizeMinimizeMaximizeAndTellTheState()
        NewDrawing()
        Dim win = Host.Document.Window
        Run("SizeDocumentWindow")
        Assert.Equal(Autodesk.AutoCAD.Windows.Window.State.Normal, win.WindowState)
        Assert.Equal(New System.Windows.Size(400, 400), win.DeviceIndependentSize)

        Dim messages As New List(Of String)
        OnDialogs(KeepMessage(messages), KeepMessage(messages), KeepMessage(messages))
        Run("MinMaxDocumentWindow", "CurrentDocWindowState")
        Assert.Equal({"Minimized", "Maximized", "The document window is Maximized"}, messages)
        Assert.Equal(Autodesk.AutoCAD.Windows.Window.State.Maximized, win.WindowState)
    End Sub

    <Fact>
    Public Sub APolylineIsAddedAndTheSelectedObjectsTurnGreen()
        Dim db = NewDrawing()
        Run("AddLightweightPolyline")
        Dim pl = ModelSpace(Of Polyline)(db).Single()
        Assert.Equal({New Point2d(2, 4), New Point2d(4, 2), New Point2d(6, 4)}, pl.Vertices.Select(Function(v) v.Point))

        Dim line As New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0))
        db.AddToDrawing(line)
        Run("SelectObjectsOnscreen", pl.Handle.ToString() & " " & line.Handle.ToString())
        Assert.Equal({3, 3}, {pl.ColorIndex, line.ColorIndex})
    End Sub
End Class
