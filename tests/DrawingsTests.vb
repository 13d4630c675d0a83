Imports System.IO
Imports System.Windows.Forms
Imports ATVDataServer
Imports ATVInterfacesVB

' After a Teams run the case's drawings, worked out by the engine from the inputs, are
' found by their ID in the drawing-name list, drawn into a window and written to DXF files.
Public Class DrawingsTests
    Inherits CaseFolderTests

    <Fact>
    Public Sub TeamsRunDrawsTheShellOfItsInputs()
        Dim service As ATVService = RunTests.NewService()
        Dim app As ATVApp = service.LoadNewApp("Teams")
        RunTests.SetInputs(app, "DesPressSS=150", "ShlCylID=40", "TEAMSEData=1")
        Assert.Equal(0, app.Run())

        ' t = P D / (2 S E - 1.2 P) in psi and in: S = 138 MPa, E = 0.85.
        Dim outer As Double = 20 + 150 * 40 / (2 * 138000000.0 / 6894.757293168361 * 0.85 - 1.2 * 150)
        Assert.Equal("TEAMS_Tubesheet layout", app.GetDrawingName(2))
        Assert.True(app.ExportToDXF(2, Path.Combine(mFolder, "job.dxf")))
        Dim dxf As String() = File.ReadAllLines(Path.Combine(mFolder, "job-TEAMS__Tubesheet layout.DXF"))
        Assert.Equal("0,CIRCLE,8,0,10,0,20,0,40", String.Join(",", dxf, 4, 9))
        Assert.Equal(outer, CDbl(dxf(13)), 4)
        Assert.Equal(2, dxf.Count(Function(l) l = "LINE"))
        ' ID 1 is its own drawing, not drawing 10 (listed, but not drawn by the engine).
        Assert.True(app.ExportToDXF(1, Path.Combine(mFolder, "one.dxf")))
        Assert.True(File.Exists(Path.Combine(mFolder, "one-TEAMS__Setting plan.DXF")))
        Assert.Equal("", CType(service.LoadNewApp("Tasc"), ATVApp).GetDrawingName(1))
        ' Exporting all drawings goes on past the one the document lacks, and then fails.
        Assert.False(app.ExportToDXF(0, Path.Combine(mFolder, "all")))
        Assert.Equal(3, Directory.GetFiles(mFolder, "all-TEAMS__*.DXF").Length)

        Using form As New Form() With {.Width = 200, .Height = 200}
            form.Show()
            Application.DoEvents()
            app.DisplayDrawing(CInt(form.Handle), 1)
            Using shot As New Drawing.Bitmap(100, 100)
                Using g As Drawing.Graphics = Drawing.Graphics.FromImage(shot)
                    g.CopyFromScreen(form.PointToScreen(Drawing.Point.Empty), Drawing.Point.Empty, shot.Size)
                End Using
                Assert.Contains(Enumerable.Range(0, 100).Select(Function(x) shot.GetPixel(x, 50).R), Function(r) r < 128)
            End Using
        End Using
        service.CleanUp()
    End Sub

End Class
