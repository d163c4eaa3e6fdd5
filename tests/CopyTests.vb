Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO
Imports Xunit

''' <summary>Copying a border with its detail and copying a position.</summary>
Public Class CopyTests

    ''' <summary>
    ''' Border D0 (handle 100) at the origin with one line and one marker inside, a line at x=150
    ''' away from it, and a line on the hidden detail layer.
    ''' </summary>
    Private Shared ReadOnly Detail As String() = {
        "INSERT DV_BORDER 0,0,0 DETAILID=D0 HANDLE=100",
        "LINE 10,10,0 20,20,0 HANDLE=101",
        "INSERT DV_POSITION 50,30,0 DETAILID=D0 STATIONID=S1 HANDLE=103",
        "LINE 150,10,0 160,10,0 HANDLE=104",
        "LINE 60,10,0 70,10,0 LAYER=dv_detail_hidden HANDLE=105"}

    <Fact>
    Public Sub CopySectionDetailBorder_CopiesDetailWithNextId()
        Dim doc = OpenDrawing(Detail)
        ' The first pick, marker 103, is refused with a message and the border is asked for again.
        ' The copy is displaced by 0,100.
        Dim out As String = Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorder, "#103", "#100", "0,0", "0,100")
        Assert.Contains("This is not a Section-Detail-Block.", out)
        Dim borders = Blocks(doc, "DV_BORDER")
        Assert.Equal("D0", Att(borders.Find(Function(b) b.Position.Y = 0), "DETAILID"))
        ' The copy gets the next free ID while the original keeps D0.
        Assert.Equal("D1", Att(borders.Find(Function(b) b.Position.Y = 100), "DETAILID"))
        Dim lines = Entities(Of Line)(doc)
        Assert.Contains(lines, Function(l) l.StartPoint = New Point3d(10, 110, 0))
        ' Of the three lines, only the one at 10,10 is copied, to 10,110. The line at x=150 and
        ' the hidden-layer line stay behind, which leaves four lines.
        Assert.Equal(4, lines.Count)
        ' The marker inside the detail moves with it and keeps its STATIONID.
        Assert.Equal("S1", Att(Blocks(doc, "DV_POSITION").Find(Function(p) p.Position = New Point3d(50, 130, 0)), "STATIONID"))
    End Sub

    <Fact>
    Public Sub CopySectionDetailBorder_EmptyBorder_CopiesBorderAlone()
        ' The only marker sits at x=500, so the border holds nothing and is copied alone, without
        ' a message box.
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,0,0 DETAILID=D0 HANDLE=100", "INSERT DV_POSITION 500,0,0 DETAILID=D0 HANDLE=200")
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorder, "#100", "0,0", "200,0")
        Assert.Equal(0, BoxesClosed)
        Assert.Equal("D1", Att(Blocks(doc, "DV_BORDER").Find(Function(b) b.Position = New Point3d(200, 0, 0)), "DETAILID"))
    End Sub

    <Fact>
    Public Sub CopyPosition_CopiesMarkerWithItsValues()
        Dim doc = OpenDrawing(Detail)
        ' The border pick does not end the command. Marker 103, picked next, is copied by 5,5 to
        ' 55,35 with both attributes.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CopyPosition, "#100", "#103", "0,0", "5,5")
        Dim copy = Blocks(doc, "DV_POSITION").Find(Function(p) p.Position = New Point3d(55, 35, 0))
        Assert.Equal("D0", Att(copy, "DETAILID"))
        Assert.Equal("S1", Att(copy, "STATIONID"))
    End Sub

    <Fact>
    Public Sub CopyPosition_EscAtBasePoint_CopiesNothing()
        Dim doc = OpenDrawing(Detail)
        ' Escape at the base point leaves only the original marker.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CopyPosition, "#103", "^C")
        Assert.Single(Blocks(doc, "DV_POSITION"))
    End Sub

    <Fact>
    Public Sub DetailSubEntities_InsideBoundsWithoutHiddenLayer()
        ' Only handle 101 is returned. 102 reaches x=110 while 101 stays within x=0..100, 105 is
        ' on the hidden layer, and marker 106 is left out.
        OpenDrawing("INSERT DV_BORDER 0,0,0 DETAILID=D0 HANDLE=100",
                    "LINE 0,2,0 100,5,0 HANDLE=101",
                    "LINE 90,10,0 110,10,0 HANDLE=102",
                    "LINE 60,10,0 70,10,0 LAYER=dv_detail_hidden HANDLE=105",
                    "INSERT DV_POSITION 50,58,0 DETAILID=D0 HANDLE=106")
        DraroVexLoad.DraroVexCommands.CommandCountID += 1
        ' The ID is looked up in lower case and still finds D0.
        Dim border = DraroVexDetailBorderBlock.findDetailBorderBlock("d0")
        Dim inside = border.DetailSubEntities.Cast(Of ObjectId).Select(Function(i) i.Handle.Value).ToList
        Assert.Equal({&H101L}, inside)
    End Sub

End Class
