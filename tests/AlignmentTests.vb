Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO
Imports Xunit

''' <summary>Positions along an alignment and renumbering, and the rules they rest on.</summary>
Public Class AlignmentTests

    ''' <summary>
    ''' A 100-unit polyline along +X (handle 200) and three borders below it, handles 300 to 302;
    ''' the last border's DETAILID starts with ';'.
    ''' </summary>
    Private Shared ReadOnly Alignment As String() = {
        "PLINE 0,0 100,0 HANDLE=200",
        "INSERT DV_BORDER 0,-200,0 DETAILID=D0 HANDLE=300",
        "INSERT DV_BORDER 200,-200,0 DETAILID=D1 HANDLE=301",
        "INSERT DV_BORDER 400,-200,0 DETAILID=;X HANDLE=302"}

    ''' <summary>
    ''' Rounds each axis of the mark's block transform to nine decimals before printing, so
    ''' floating-point residue in the axes does not change the compared text.
    ''' </summary>
    Private Shared Function Axes(ByVal br As BlockReference) As String
        Dim cs As CoordinateSystem3d = br.BlockTransform.CoordinateSystem3d
        Return String.Join(" ", {cs.Xaxis, cs.Yaxis, cs.Zaxis}.Select(Function(v) New Point3d(Math.Round(v.X, 9), Math.Round(v.Y, 9), Math.Round(v.Z, 9)).ToString))
    End Function

    <Fact>
    Public Sub CreatePositionAlongAlignment_EachOrientationCyclingIds()
        Dim doc = OpenDrawing(Alignment)
        ' Answers in order: the curve, start, end, spacing 50, orientation, borders 300 and 301,
        ' X, then N. On the 100-long curve the stations are 0, 50 and 100, and the picked IDs are
        ' handed out in turn, so the three marks get D0, D1, D0.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePositionAlongAlignment, "#200", "S", "E", "50", "XY", "#300", "#301", "X", "N")
        ' The same stations and IDs follow from blank answers, so blanks reuse the previous start,
        ' end, spacing and borders; only the orientation changes, and the ID cycle starts again at
        ' D0.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePositionAlongAlignment, "#200", "", "", "", "XZ", "", "")
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePositionAlongAlignment, "#200", "", "", "", "YZ", "", "")
        Dim marks = Blocks(doc, "DV_POSITION")
        Assert.Equal(9, marks.Count)
        Assert.Equal({0.0, 50, 100, 0, 50, 100, 0, 50, 100}, marks.Select(Function(m) m.Position.X))
        Assert.Equal({"D0", "D1", "D0", "D0", "D1", "D0", "D0", "D1", "D0"}, marks.Select(Function(m) Att(m, "DETAILID")))
        ' The curve runs along +X. YZ leaves a mark unturned, and XZ turns it a quarter turn about
        ' Z. XY also tips it, so its Z axis points back along the curve.
        Assert.Equal("(0,-1,0) (0,0,1) (-1,0,0)", Axes(marks(0)))
        Assert.Equal("(0,-1,0) (1,0,0) (0,0,1)", Axes(marks(3)))
        Assert.Equal("(1,0,0) (0,1,0) (0,0,1)", Axes(marks(6)))
        ' The last answer to the display question is kept in the settings.
        Assert.Equal("N", PluginSettings.PositionBlock_AlongPath_LastSelectedDisplayDetails)
        ' An ID that starts with the list's separator loses only that separator.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePositionAlongAlignment, "#200", "", "", "", "", "N", "#302", "#300", "X", "")
        ' The picks were 302 and then 300, so the saved list follows pick order.
        Assert.Equal("X;D0", PluginSettings.PositionBlock_AlongPath_LastSelectedSDBIDs)
    End Sub

    <Fact>
    Public Sub CreatePositionAlongAlignment_ManualStationPastLengthAskedAgain()
        Dim doc = OpenDrawing(Alignment)
        ' 250 is past the curve's length of 100, so the station is asked for again and 20 is
        ' taken; with spacing 50 to the end the marks fall at 20 and 70, since 120 would pass the
        ' end.
        Dim out As String = Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePositionAlongAlignment, "#200", "M", "250", "20", "E", "50", "YZ", "#301", "X", "N")
        Assert.Contains("Value has to be <= length of curve (100)", out)
        Assert.Equal({20.0, 70}, Blocks(doc, "DV_POSITION").Select(Function(m) m.Position.X))
        ' Escape at the starting-station prompt ends the command with the cancel message.
        out = Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_CreatePositionAlongAlignment, "#200", "M", "^C")
        Assert.Contains("No valid starting-station selected, function cancelled!", out)
    End Sub

    <Fact>
    Public Sub RenumberByAlignment_CurveOrderWithDetailAndNextIndex()
        ' Marker 403 sits 0.5 off the curve and 404 sits 20 off; only 404 is left out of the
        ' renumbering and keeps FAR.
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,0,0 DETAILID=D5 HANDLE=300",
                              "PLINE 10,10 90,10 HANDLE=200",
                              "INSERT DV_POSITION 60,10,0 DETAILID=D5 HANDLE=401",
                              "INSERT DV_POSITION 20,10,0 DETAILID=D5 HANDLE=402",
                              "INSERT DV_POSITION 40,10.5,0 DETAILID=D7 HANDLE=403",
                              "INSERT DV_POSITION 50,30,0 DETAILID=D5 STATIONID=FAR HANDLE=404")
        ' Prefix P, start 7, three digits. Sorted by distance along the curve, 402 at x=20 gets 7,
        ' 403 at x=40 gets 8 and 401 at x=60 gets 9. Each ID joins the prefix, the marker's own
        ' DETAILID and the padded number, so 403 keeps D7 although only a D5 border exists.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs, "P", "7", "3", "#200", "ALL")
        Dim ids = Blocks(doc, "DV_POSITION").Select(Function(m) Att(m, "STATIONID"))
        Assert.Equal({"P-D5-009", "P-D5-007", "P-D7-008", "FAR"}, ids)
        ' The index after the last one given, 9 + 1, is saved for the next run.
        Assert.Equal(10, PluginSettings.PositionBlock_Renumber_StartIndexValue)
    End Sub

    <Fact>
    Public Sub RenumberSinglePicks_PickOrderWithoutPrefix()
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,0,0 DETAILID=D5 HANDLE=300",
                              "INSERT DV_POSITION 20,10,0 DETAILID=D5 HANDLE=401",
                              "INSERT DV_POSITION 300,10,0 DETAILID=D5 HANDLE=402")
        ' Prefix None gives IDs with no prefix. Picks are numbered in pick order, so 402 gets 01
        ' and 401 gets 02, and only 401's ID carries its detail.
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs, "None", "1", "2", "#402", "#401", "")
        Assert.Equal({"D5-02", "01"}, Blocks(doc, "DV_POSITION").Select(Function(m) Att(m, "STATIONID")))
        ' With an empty separator the parts are joined directly: D5 and 01 give D501.
        PluginSettings.AppGlobal_IDSeperator = ""
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs, "None", "1", "2", "#401", "")
        Assert.Equal("D501", Att(Blocks(doc, "DV_POSITION")(0), "STATIONID"))
    End Sub

    <Fact>
    Public Sub RenumberByAlignment_SecondMarkerAtSameDistanceReported()
        Dim doc = OpenDrawing("PLINE 10,10 90,10 HANDLE=200",
                              "INSERT DV_POSITION 20,10,0 DETAILID=D5 HANDLE=401",
                              "INSERT DV_POSITION 20,10,0 DETAILID=D5 HANDLE=402")
        ' Taken before the run so that only messages logged by this run are matched.
        Dim start As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs, "P", "1", "2", "#200", "ALL")
        ' Both markers lie at the same distance along the curve. The first gets P-01, the
        ' duplicate is logged with one message box shown and closed, and the second marker keeps
        ' an empty ID.
        Assert.Equal(1, BoxesClosed)
        Assert.Contains(TORTERIOTools.TORTERIOMessaging.Messages, Function(m) m.ID > start AndAlso m.Text.StartsWith("Double Position-blocks at point on curve"))
        Assert.Equal({"P-01", ""}, Blocks(doc, "DV_POSITION").Select(Function(m) Att(m, "STATIONID")))
    End Sub

End Class
