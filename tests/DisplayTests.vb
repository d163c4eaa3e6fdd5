Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO
Imports Xunit

''' <summary>A position's display of its border's detail.</summary>
Public Class DisplayTests

    ''' <summary>
    ''' Border D0 at 100,50 holds a line and a STATIONID attribute definition. Marker 400 lies
    ''' outside it, turned 90 degrees, and marker 401 lies inside it. Marker 402 names D7, which has
    ''' no border.
    ''' </summary>
    Private Shared ReadOnly Detail As String() = {
        "INSERT DV_BORDER 100,50,0 DETAILID=D0 HANDLE=300",
        "LINE 110,60,0 140,60,0 HANDLE=301",
        "ATTDEF STATIONID 120,70,0 VALUE=? HANDLE=302",
        "INSERT DV_POSITION 300,0,0 ROT=90 DETAILID=D0 STATIONID=S9 HANDLE=400",
        "INSERT DV_POSITION 150,80,0 DETAILID=D0 STATIONID=IN HANDLE=401",
        "INSERT DV_POSITION 500,0,0 DETAILID=D7 STATIONID=S7 HANDLE=402"}

    ''' <summary>
    ''' Opens the block definition a reference points to and returns its entities, read in a
    ''' transaction of its own.
    ''' </summary>
    Private Shared Function Definition(ByVal br As BlockReference) As List(Of Entity)
        Using tr As Transaction = br.Database.TransactionManager.StartTransaction
            Dim def As BlockTableRecord = tr.GetObject(br.BlockTableRecord, OpenMode.ForRead)
            Return def.Cast(Of ObjectId).Select(Function(i) DirectCast(tr.GetObject(i, OpenMode.ForRead), Entity)).ToList
        End Using
    End Function

    <Fact>
    Public Sub UpdateDisplay_PlacesOneDisplayPerMarker()
        Dim doc = OpenDrawing(Detail)
        ' One answer can carry several picks. The second run over 400 replaces its display instead
        ' of adding one, so two remain.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay, "#400 #401")
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay, "#400")
        ' The display block's name joins the detail ID and the border's handle.
        Dim displays = Blocks(doc, "DVAUTO_D0_300_DISPLAY")
        Assert.Equal(2, displays.Count)
        Dim outside = displays.Find(Function(d) d.Position = New Point3d(300, 0, 0))
        ' The display takes the marker's whole transform, position and rotation alike.
        Assert.True(outside.BlockTransform.IsEqualTo(Blocks(doc, "DV_POSITION")(0).BlockTransform))
        Assert.Equal("DV_DETAIL", outside.Layer)
        ' STATIONID takes the marker's value S9 through the attribute definition inside the
        ' border.
        Assert.Equal("S9", Att(outside, "STATIONID"))
        ' A marker inside its own border gets its display on the hidden layer.
        Assert.Equal("DV_DETAIL_HIDDEN", displays.Find(Function(d) d.Position = New Point3d(150, 80, 0)).Layer)
        Dim line = DirectCast(Definition(outside).Find(Function(e) TypeOf e Is Line), Line)
        ' Definition coordinates are relative to the border's insertion point: 110,60 less 100,50
        ' gives 10,10.
        Assert.Equal(New Point3d(10, 10, 0), line.StartPoint)
    End Sub

    <Fact>
    Public Sub UpdateDisplay_BorderPickRefreshesDefinition()
        Dim doc = OpenDrawing(Detail)
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay, "#400")
        Using tr As Transaction = doc.TransactionManager.StartTransaction
            Dim ms As BlockTableRecord = tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite)
            ' This line is added inside the border after the display was built.
            ms.AppendEntity(New Line(New Point3d(110, 55, 0), New Point3d(120, 55, 0)))
            tr.Commit()
        End Using
        ' Picking the border rebuilds its existing display's definition, which then holds both
        ' lines, without adding a second display.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay, "#300")
        Dim display = Assert.Single(Blocks(doc, "DVAUTO_D0_300_DISPLAY"))
        Assert.Equal(2, Definition(display).OfType(Of Line).Count)
    End Sub

    <Fact>
    Public Sub CreatePositionAlongAlignment_AnswerYesBuildsDisplays()
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,-200,0 DETAILID=D0 HANDLE=300", "LINE 10,-190,0 20,-190,0", "PLINE 0,0 100,0 HANDLE=200")
        ' The final Y asks for displays, so one is placed at each station: 0, 50 and 100.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePositionAlongAlignment, "#200", "S", "E", "50", "YZ", "#300", "X", "Y")
        Assert.Equal({0.0, 50, 100}, Blocks(doc, "DVAUTO_D0_300_DISPLAY").Select(Function(d) d.Position.X))
    End Sub

    <Fact>
    Public Sub CopySectionDetailBorderForPosition_ClonesBorderWithNextId()
        Dim doc = OpenDrawing(Detail)
        ' For marker 400, border D0 is cloned with ID D1, and the marker is switched to D1.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorderForPosition, "#400")
        Dim clone = Blocks(doc, "DV_BORDER").Find(Function(b) Att(b, "DETAILID") = "D1")
        ' The clone lies 415 to the right of the original, and its line moves the same way, from
        ' 110,60 to 525,60.
        Assert.Equal(New Point3d(515, 50, 0), clone.Position)
        Assert.Contains(Entities(Of Line)(doc), Function(l) l.StartPoint = New Point3d(525, 60, 0))
        Assert.Equal("D1", Att(Blocks(doc, "DV_POSITION")(0), "DETAILID"))
        ' The display is named from D1 and the clone's handle in hex, and it sits at the marker's
        ' point.
        Dim display = Assert.Single(Blocks(doc, "DVAUTO_D1_" & Hex(clone.Handle.Value) & "_DISPLAY"))
        Assert.Equal(New Point3d(300, 0, 0), display.Position)
    End Sub

    <Fact>
    Public Sub CopySectionDetailBorderForPosition_EmptyBorder_BuildsEmptyDisplay()
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,0,0 DETAILID=D0 HANDLE=100", "INSERT DV_POSITION 500,0,0 DETAILID=D0 HANDLE=200")
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorderForPosition, "#200")
        Assert.Equal(0, BoxesClosed)
        Dim clone = Blocks(doc, "DV_BORDER").Find(Function(b) Att(b, "DETAILID") = "D1")
        ' The clone goes to the right of x=500, where the marker is. No box is shown, and the
        ' display's definition is empty.
        Assert.True(clone.Position.X > 500)
        Assert.Equal("D1", Att(Blocks(doc, "DV_POSITION")(0), "DETAILID"))
        Assert.Empty(Definition(Assert.Single(Blocks(doc, "DVAUTO_D1_" & Hex(clone.Handle.Value) & "_DISPLAY"))))
    End Sub

    <Fact>
    Public Sub CopySectionDetailBorderForPosition_NoBorderForId_LeavesDrawing()
        Dim doc = OpenDrawing(Detail)
        Dim before As Integer = Entities(Of Entity)(doc).Count
        ' Marker 402 names D7 and no border has that ID, so nothing is added and its ID stays.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorderForPosition, "#402")
        Assert.Equal(before, Entities(Of Entity)(doc).Count)
        Assert.Equal("D7", Att(Blocks(doc, "DV_POSITION")(2), "DETAILID"))
    End Sub

End Class
