Imports System.IO
Imports ATVDataServer
Imports ATVInterfacesVB
Imports BJDFile_NET

' Job J20: a case's drawings are found by their ID in the drawing-name list and written from its
' drawing document to DXF files.
Public Class DrawingsTests

    <Fact>
    Public Sub DrawingsAreFoundByIDAndExportedFromTheDocument()
        Dim service As New ATVService()
        Dim app As ATVApp = service.LoadNewApp("Teams")
        Assert.Equal("TEAMS_Tubesheet layout", app.GetDrawingName(2))
        ' Without a document nothing is drawn.
        app.DisplayDrawing(0, 2)

        Dim folder As String = Path.Combine(Path.GetTempPath(), "drawings-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "job.BFD"), String.Join(vbLf,
            "DRAWING TEAMS_Setting plan", "LINE 0 0 1000 0", "END",
            "DRAWING TEAMS_Tubesheet layout", "CIRCLE 0 0 500", "TEXT -100 0 20 Tube sheet", "END"))
        Dim doc As New BJDFile()
        doc.OpenDocument(Path.Combine(folder, "job.BFD"))
        app.BFDDoc = doc

        Assert.True(app.ExportToDXF(2, Path.Combine(folder, "job.dxf")))
        Dim dxf As String() = File.ReadAllLines(Path.Combine(folder, "job-TEAMS__Tubesheet layout.DXF"))
        Assert.Equal("0,CIRCLE,8,0,10,0,20,0,40,500", String.Join(",", dxf, 4, 10))
        Assert.Equal("Tube sheet", dxf(dxf.Length - 5))

        ' All drawings: the one missing from the document fails the export, the others are written.
        Assert.False(app.ExportToDXF(0, Path.Combine(folder, "all")))
        Assert.True(File.Exists(Path.Combine(folder, "all-TEAMS__Setting plan.DXF")))
        Assert.True(File.Exists(Path.Combine(folder, "all-TEAMS__Tubesheet layout.DXF")))
        Assert.False(File.Exists(Path.Combine(folder, "all-TEAMS__Bundle.DXF")))
        Directory.Delete(folder, True)
        service.CleanUp()
    End Sub

    ' The ID picks its own drawing (1 is not 10); a program with no drawing names has no name.
    <Fact>
    Public Sub DrawingIsPickedByItsWholeID()
        Dim service As New ATVService()
        Dim app As ATVApp = service.LoadNewApp("Teams")
        Dim folder As String = Path.Combine(Path.GetTempPath(), "drawings-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "job.BFD"), String.Join(vbLf, "DRAWING TEAMS_Setting plan", "LINE 0 0 1000 0", "END"))
        Dim doc As New BJDFile()
        doc.OpenDocument(Path.Combine(folder, "job.BFD"))
        app.BFDDoc = doc

        Assert.True(app.ExportToDXF(1, Path.Combine(folder, "job.dxf")))
        Assert.True(File.Exists(Path.Combine(folder, "job-TEAMS__Setting plan.DXF")))
        Assert.Equal("", CType(service.LoadNewApp("Tasc"), ATVApp).GetDrawingName(1))
        Directory.Delete(folder, True)
        service.CleanUp()
    End Sub

End Class
