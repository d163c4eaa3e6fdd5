Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO
Imports Xunit

''' <summary>The CSV export of anchor coordinates along an alignment, and its rules.</summary>
Public Class ExportTests

    ''' <summary>
    ''' ANCHOR has START at its origin and END at 3,4, a length of 5; ANCHOR2 has no END. Both
    ''' anchors sit in border D0. P1 at x=50 is turned 90 degrees, P2 at x=150 is not, and P3 is 200
    ''' off the curve.
    ''' </summary>
    Private Shared ReadOnly Anchors As String() = {
        "BLOCK ANCHOR", "ATTDEF STATIONID 0,0,0", "ATTDEF START 0,0,0", "ATTDEF END 3,4,0", "END",
        "BLOCK ANCHOR2", "ATTDEF STATIONID 0,0,0", "ATTDEF START 0.12345,0,0", "END",
        "PLINE 0,0 200,0 HANDLE=200",
        "INSERT DV_BORDER 0,-300,0 DETAILID=D0 HANDLE=300",
        "INSERT ANCHOR 20,-280,0 STATIONID=A1 HANDLE=301",
        "INSERT ANCHOR2 20,-270,0 STATIONID=A2 HANDLE=302",
        "INSERT DV_POSITION 150,0,0 DETAILID=D0 STATIONID=P2 HANDLE=401",
        "INSERT DV_POSITION 50,0,0 ROT=90 DETAILID=D0 STATIONID=P1 HANDLE=400",
        "INSERT DV_POSITION 50,200,0 DETAILID=D0 STATIONID=P3 HANDLE=402"}

    <Fact>
    Public Sub ExportCoordinates_RowPerAnchorInCurveOrder()
        Dim doc = OpenDrawing(Anchors)
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay, "ALL")
        Dim before As Integer = Entities(Of Entity)(doc).Count
        Dim csv As String = IO.Path.Combine(IO.Path.GetTempPath, "export-" & Guid.NewGuid.ToString & ".csv")
        ' Rows follow distance along the curve, so P1 comes before P2 although P2 was inserted
        ' first, and P3 is left out. For P1, A1's start is 20,20 from the border; turned 90
        ' degrees it is -20,20, and adding 50,0 gives 30,20. Its end 23,24 gives 26,23. An anchor
        ' without END leaves the end fields empty and its length reads invalid.
        RunWithFile(csv, AddressOf DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates, "#200", "ALL")
        Assert.Equal({"""Station-ID"";""Anker"";""Start X"";""Start Y"";""Start Z"";""Ende X"";""Ende Y"";""Ende Z"";""Laenge""",
                      """P1"";""A1"";30.000;20.000;0.000;26.000;23.000;0.000;5.000",
                      """P1"";""A2"";20.000;20.123;0.000;;;;""invalid""",
                      """P2"";""A1"";170.000;20.000;0.000;173.000;24.000;0.000;5.000",
                      """P2"";""A2"";170.123;30.000;0.000;;;;""invalid"""}, IO.File.ReadAllLines(csv))
        ' Export adds or removes no entities.
        Assert.Equal(before, Entities(Of Entity)(doc).Count)
    End Sub

    <Fact>
    Public Sub ExportCoordinates_NoPositionNearAlignment_WritesNoFile()
        ' Drops the three markers and adds back only the one far from the curve, so no row is
        ' found and no file is written.
        OpenDrawing(Anchors.Take(Anchors.Length - 3).Concat({"INSERT DV_POSITION 50,200,0 DETAILID=D0 STATIONID=P3"}).ToArray)
        Run(AddressOf DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay, "ALL")
        Dim csv As String = IO.Path.Combine(IO.Path.GetTempPath, "export-" & Guid.NewGuid.ToString & ".csv")
        RunWithFile(csv, AddressOf DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates, "#200", "ALL")
        Assert.False(IO.File.Exists(csv))
    End Sub

    <Fact>
    Public Sub AttPositions_TagFilterAndRounding()
        Dim doc = OpenDrawing(Anchors)
        ' S* keeps the STATIONID and START tags but not END, so this anchor has no end point.
        PluginSettings.PntExport_AttTagFilter = "S*"
        PluginSettings.PntExport_DoubleDecPlaces = 1
        Dim anchor = Blocks(doc, "ANCHOR")(0)
        Using tr As Transaction = doc.TransactionManager.StartTransaction
            Dim att As New DraroVexPositionBlock.myAttPositions(tr, anchor, "P")
            Assert.Equal("A1", att.StationID)
            ' The start is given in world coordinates, at the anchor's insertion point, rounded to
            ' one decimal.
            Assert.Equal("20.0;-280.0;0.0", att.AttPosStart_XYZ)
            Assert.Equal(";;", att.AttPosEnd_XYZ)
            Assert.Equal("""invalid""", att.AttDistLengthStr)
            PluginSettings.PntExport_CsvSep = ","
            ' The separator is read when the property is read, so changing it afterwards changes
            ' the output.
            Assert.Equal(",,", att.AttPosEnd_XYZ)
        End Using
    End Sub

End Class
