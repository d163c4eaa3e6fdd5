Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO
Imports Xunit

''' <summary>New border and new position, and the rules they rest on.</summary>
Public Class BorderAndPositionTests

    <Fact>
    Public Sub CreateSectionDetailBorder_NextIdOnBorderLayer()
        ' With D3 as the only border, the new border at the picked point gets D4 and goes on the
        ' border layer.
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,0,0 DETAILID=D3")
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreateSectionDetailBorder, "200,10")
        Dim border = Blocks(doc, "DV_BORDER").Find(Function(b) b.Position = New Point3d(200, 10, 0))
        Assert.Equal("D4", Att(border, "DETAILID"))
        Assert.Equal("DV_BORDER", border.Layer)
    End Sub

    <Fact>
    Public Sub CreateSectionDetailBorder_EscAtInsertionPoint_AddsNothing()
        Dim doc = OpenDrawing()
        ' Escape at the insertion point reports the break and adds no border and no message box.
        Dim out As String = Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreateSectionDetailBorder, "^C")
        Assert.Contains("User-Break during Block-Insertion", out)
        Assert.Empty(Blocks(doc, "DV_BORDER"))
        Assert.Equal(0, BoxesClosed)
    End Sub

    <Fact>
    Public Sub CreatePosition_AsksAttributesOnPositionLayer()
        Dim doc = OpenDrawing()
        ' The answers are the insertion point, then DETAILID, then STATIONID.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePosition, "50,30", "D0", "ST-1")
        Dim pos = Assert.Single(Blocks(doc, "DV_POSITION"))
        Assert.Equal(New Point3d(50, 30, 0), pos.Position)
        Assert.Equal("D0", Att(pos, "DETAILID"))
        Assert.Equal("ST-1", Att(pos, "STATIONID"))
        Assert.Equal("DV_POSITION", pos.Layer)
    End Sub

    <Fact>
    Public Sub NextDetailId_FollowsHighestNumberOfThePrefix()
        ' D12A counts as 12 and D3 as 3. E40 has another prefix and DX has no number, so the next
        ' ID is D13.
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,0,0 DETAILID=D3", "INSERT DV_BORDER 200,0,0 DETAILID=D12A",
                              "INSERT DV_BORDER 400,0,0 DETAILID=E40", "INSERT DV_BORDER 600,0,0 DETAILID=DX")
        DraroVexLoad.DraroVexCommands.CommandCountID += 1
        Assert.Equal("D13", DraroVexDetailBorderBlock.getNextID(doc.Database, Nothing))
        OpenDrawing()
        DraroVexLoad.DraroVexCommands.CommandCountID += 1
        ' After an empty drawing is opened, the same call gives D0.
        Assert.Equal("D0", DraroVexDetailBorderBlock.getNextID(doc.Database, Nothing))
    End Sub

    <Fact>
    Public Sub LayerNames_PrefixAndSuffix()
        OpenDrawing()
        PluginSettings.AppGlobal_LAYNAME_PREFIX = "P_"
        PluginSettings.AppGlobal_LAYNAME_SUFFIX = "_S"
        ' Spaces around the name are trimmed before the prefix and suffix are added.
        Assert.Equal("P_BORDER_S", DraroVexTools.getLayernameCombined(" BORDER "))
        PluginSettings.AppGlobal_LAYNAME_PREFIX = " A<"
        ' The prefix's leading space is dropped and '<' becomes '_', so ' A<' with 'B' and '_S'
        ' gives A_B_S.
        Assert.Equal("A_B_S", DraroVexTools.getFullLayerName("B"))
    End Sub

End Class
