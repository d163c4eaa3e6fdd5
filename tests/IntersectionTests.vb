Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO
Imports Xunit

''' <summary>3D intersections between displays, found and erased.</summary>
Public Class IntersectionTests

    ''' <summary>
    ''' Runs the plug-in's intersection command on a fixed drawing and checks the report it prints,
    ''' the solids it adds on the DV_INTERSECTION layer, and that the erase command removes just
    ''' those solids. Displays holds the drawing lines the tests add: two display blocks, each with
    ''' a 2 by 2 by 10 box and one or two centerline lines, three inserts of the first block at x =
    ''' 0, 0.5 and 50, one insert of the second at y = 0.5, and a loose box far off. Each test opens
    ''' its own copy of this drawing and queries that document.
    ''' </summary>
    Private Shared ReadOnly Displays As String() = {
        "BLOCK DVAUTO_A_DISPLAY", "LINE 0,0,0 0,0,10 LAYER=DV_CENTERLINE", "BOX -1,-1,0 1,1,10", "END",
        "BLOCK DVAUTO_TWO_DISPLAY", "LINE 0,0,0 0,0,10 LAYER=DV_CENTERLINE", "LINE 0,0,0 0,0,5 LAYER=DV_CENTERLINE", "BOX -1,-1,0 1,1,10", "END",
        "INSERT DVAUTO_A_DISPLAY 0,0,0 HANDLE=500",
        "INSERT DVAUTO_A_DISPLAY 0.5,0,0 HANDLE=501",
        "INSERT DVAUTO_A_DISPLAY 50,0,0 HANDLE=502",
        "INSERT DVAUTO_TWO_DISPLAY 0,0.5,0 HANDLE=503",
        "BOX 100,100,0 101,101,1 HANDLE=504"}

    ''' <summary>
    ''' Only loose model-space solids count here, because the boxes inside the display blocks live
    ''' in block definitions and Entities never returns them.
    ''' </summary>
    Private Shared Function Results(ByVal doc As Autodesk.AutoCAD.ApplicationServices.Document) As List(Of Solid3d)
        Return Entities(Of Solid3d)(doc).FindAll(Function(s) s.Layer = "DV_INTERSECTION")
    End Function

    <Fact>
    Public Sub FindIntersections_OneOverlapSolidPerOverlappingDisplay()
        Dim doc = OpenDrawing(Displays)
        PluginSettings.DisplayResultIntersection_MATNAME = "Steel"
        Dim out As String = Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_findIntersections, "ALL")
        Assert.Contains("SubEnts found: 3", out)
        Assert.Contains("Number of intersecting objects found: 2", out)
        Dim res = Results(doc)
        Assert.Equal(2, res.Count)
        ' Inserts 500 and 501 are 0.5 apart in x, so their boxes span x -1..1 and -0.5..1.5 and
        ' share x -0.5..1 over the full y -1..1 and z 0..10; both result solids have exactly that
        ' extent.
        Assert.All(res, Sub(s) Assert.Equal("(-0.5,-1,0)-(1,1,10)", s.GeometricExtents.MinPoint.ToString & "-" & s.GeometricExtents.MaxPoint.ToString))
        Assert.All(res, Sub(s) Assert.Equal("Steel", s.Material))
        Using tr As Transaction = doc.TransactionManager.StartTransaction
            ' Colour index 1 matches the intersection layer colour that the settings reset to.
            Assert.Equal(1, DirectCast(tr.GetObject(res(0).LayerId, OpenMode.ForRead), LayerTableRecord).Color.ColorIndex)
        End Using
    End Sub

    <Fact>
    Public Sub FindIntersections_NothingSelected_AddsNothing()
        Dim doc = OpenDrawing(Displays)
        Dim out As String = Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_findIntersections, "")
        Assert.Contains("No objects selected, process cancelled.", out)
        Assert.Empty(Results(doc))
    End Sub

    <Fact>
    Public Sub FindIntersections_SupportLinesFartherThanSearchDistance_NoResult()
        Dim doc = OpenDrawing(Displays)
        ' The centerlines of 500 and 501 lie 0.5 apart, so a search distance of 0.4 finds no
        ' lines.
        PluginSettings.DisplayResultIntersection_SupportLine_PreselectionDist = 0.4
        Dim out As String = Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_findIntersections, "#500 #501")
        Assert.Contains("No Lines found with a distance < 0.4", out)
        Assert.Empty(Results(doc))
    End Sub

    <Fact>
    Public Sub EraseIntersections_ErasesOnlyResultSolids()
        Dim doc = OpenDrawing(Displays)
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_findIntersections, "ALL")
        Dim before As Integer = Entities(Of Entity)(doc).Count
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_eraseIntersections)
        Assert.Empty(Results(doc))
        ' Only the two result solids are gone; the inserts and the loose box at 100,100 remain,
        ' and that box is then the single model-space solid.
        Assert.Equal(before - 2, Entities(Of Entity)(doc).Count)
        Assert.Single(Entities(Of Solid3d)(doc))
    End Sub

End Class
