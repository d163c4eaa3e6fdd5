Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO
Imports Xunit

''' <summary>The palette behind the licence check, its buttons, rotation and labels.</summary>
Public Class PaletteTests
    Implements IDisposable

    ''' <summary>After each test the palette and its controls are disposed and dropped, so Mono's finalizers find none at exit.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Builds the plug-in's palette through InitializeValues_UserInterface and reaches its
        ' private shared fields by reflection, then drives the tabs, command buttons and rotation
        ' buttons as a user would and checks the drawing and the button styles. Palette and
        ' PaletteUI read the fields that the build fills, and Dispose disposes and empties the
        ' same three fields after each test so no palette outlives its test. The rotation tests
        ' create their own control, select a position block by handle and read its block transform
        ' back from the drawing.
        For Each field As String In {"pMainUI", "pAppSettingsUI", "_pMainPaletteSet"}
            ' Each field is read as Object and converted to IDisposable; a field that was never
            ' filled stays Nothing and is skipped.
            Dim previous As IDisposable = PaletteField(field).GetValue(Nothing)
            If previous IsNot Nothing Then previous.Dispose()
            ' Clearing the field after disposing keeps later code from reaching a disposed control
            ' through it.
            PaletteField(field).SetValue(Nothing, Nothing)
        Next
    End Sub

    Private Shared Function Palette() As Autodesk.AutoCAD.Windows.PaletteSet
        ' The build stores the palette in _pMainPaletteSet, so the palette is read from that field
        ' and not from a return value.
        DraroVexLoad.DraroVexInitialize.InitializeValues_UserInterface()
        Return PaletteUI(Of Autodesk.AutoCAD.Windows.PaletteSet)("_pMainPaletteSet")
    End Function

    ''' <summary>The plug-in's shared field behind the palette that InitializeValues_UserInterface builds.</summary>
    Private Shared Function PaletteField(ByVal field As String) As Reflection.FieldInfo
        ' The fields are private and shared, hence NonPublic and Static; a misspelt name gives
        ' Nothing and fails at GetValue.
        Return GetType(DraroVexLoad).GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
    End Function

    Private Shared Function PaletteUI(Of T)(ByVal field As String) As T
        ' GetValue returns Object, which is converted to T here; a field of another type throws at
        ' this point.
        Return PaletteField(field).GetValue(Nothing)
    End Function

    <Fact>
    Public Sub InitializeValues_UserInterface_PaletteWithTwoTabs()
        OpenDrawing()
        Dim p = Palette()
        p.Show()
        Dim tabs = DirectCast(p.Controls(0), TabControl)
        Assert.Equal({"DraroVex-Main", "App-Settings"}, tabs.TabPages.Cast(Of TabPage).Select(Function(t) t.Text))
        Dim ui = PaletteUI(Of UC_SectionDetailEntityControl)("pMainUI")
        ' The main control fills the client area of the first tab page.
        Assert.Equal(tabs.TabPages(0).ClientSize, ui.Size)
        Assert.NotNull(ui.TSTRIP_SDB_Insert.Image)
        ' Activate(1) brings the second tab forward, whose grid is bound to a DraroVex_AppSettings
        ' object.
        p.Activate(1)
        Assert.IsType(Of UC_AppSettings.DraroVex_AppSettings)(PaletteUI(Of UC_AppSettings)("pAppSettingsUI").PG_AppSettings.SelectedObject)
    End Sub

    <Fact>
    Public Sub CommandButtons_QueueCommandsTheHostRuns()
        Dim doc = OpenDrawing()
        ' Loading the plug-in registers its commands, so the queued names can run.
        Run(Sub() Autodesk.AutoCAD.Runtime.ExtensionLoader.Load(PluginPath))
        Palette()
        Dim ui = PaletteUI(Of UC_SectionDetailEntityControl)("pMainUI")
        Dim buttons As ToolStripButton() = {ui.TSTRIP_SDB_Insert, ui.TSTRIP_SDB_Copy, ui.TSTRIP_SDB_CreateNewFromPosition,
            ui.TSTRIP_SP_Insert, ui.TSTRIP_SP_Copy, ui.TSTRIP_SP_Alignment, ui.TSTRIP_SP_RenumberStationID,
            ui.TSTRIP_SDR_UpdateDisplay, ui.TSTRIP_SDR_3DIntersectionsCreate, ui.TSTRIP_SDR_3DIntersectionsDelete, ui.TSTRIP_SDR_ExportCoords}
        ' Clicking queues the commands rather than running them; nothing runs until the command
        ' line is processed on the next line.
        Run(Sub() Array.ForEach(buttons, Sub(b) b.PerformClick()))
        ' The single answer 10,10 is all the input the eleven queued commands get, and the output
        ' echoes each command as it runs.
        Dim out As String = Run(Sub() Autodesk.AutoCAD.ApplicationServices.Core.Application.RunCommandLine(), "10,10")
        For Each name As String In {"DraroVex_CreateSectionDetailBorder", "DraroVex_CopySectionDetailBorder", "DraroVex_CopySectionDetailBorderForPosition",
                                    "DraroVex_CreatePosition", "DraroVex_CopyPosition", "DraroVex_CreatePositionAlongAlignment", "DraroVex_RenumberPositionIDs",
                                    "DraroVex_UpdateDisplay", "DraroVex_findIntersections", "DraroVex_eraseIntersections", "DraroVex_exportCoordinates"}
            ' The trailing line feed matters: DraroVex_CopySectionDetailBorder and
            ' DraroVex_CreatePosition are prefixes of other names and would otherwise match their
            ' echoes.
            Assert.Contains("Command: " & name & vbLf, out)
        Next
        ' Of all eleven commands, exactly one border insert results.
        Assert.Single(Blocks(doc, "DV_BORDER"))
    End Sub

    ''' <summary>Z+ by 90 in the given unit turns the marker's X axis onto world Y.</summary>
    <Theory>
    <InlineData("Degree (90)", "90")>
    <InlineData("Gon (100)", "100")>
    <InlineData("Radian (PI)", "1.5707963267949")>
    Public Sub RotatePosition_DeltaAngleInUnit(ByVal unit As String, ByVal delta As String)
        ' Border 300 and position 400 share detail ID D0; the display block checked below carries
        ' that ID and the border's handle in its name.
        Dim doc = OpenDrawing("INSERT DV_BORDER 0,-200,0 DETAILID=D0 HANDLE=300", "LINE 10,-190,0 20,-190,0",
                              "INSERT DV_POSITION 50,0,0 DETAILID=D0 HANDLE=400")
        ' Each case is a quarter turn in its unit: 90 degrees, 100 gon, or PI/2 radians written to
        ' 13 decimals.
        PluginSettings.AppGlobal_AngUnits = unit
        Using ui As New UC_SectionDetailEntityControl
            ' The answer "#400" selects the position block by its handle.
            Run(Sub() ui.CMD_ItemSelect.PerformClick(), "#400")
            ui.TXT_DeltaAngle.Text = delta
            Run(Sub() ui.CMD_ItemRotateZP.PerformClick())
        End Using
        Dim x As Vector3d = Blocks(doc, "DV_POSITION")(0).BlockTransform.CoordinateSystem3d.Xaxis
        ' A quarter turn about Z maps X (1,0,0) to (0,1,0); the 1e-6 tolerance absorbs the
        ' rounding in the radian text.
        Assert.True((x - Vector3d.YAxis).Length < 0.000001, x.ToString)
        Dim display = Assert.Single(Blocks(doc, "DVAUTO_D0_300_DISPLAY"))
        ' The display insert takes the same transform as the position it belongs to.
        Assert.True(display.BlockTransform.IsEqualTo(Blocks(doc, "DV_POSITION")(0).BlockTransform))
    End Sub

    <Fact>
    Public Sub RotatePosition_XPlusAndRefusedDelta()
        Dim doc = OpenDrawing("INSERT DV_POSITION 50,0,0 DETAILID=D0 HANDLE=400")
        Using ui As New UC_SectionDetailEntityControl
            Run(Sub() ui.CMD_ItemSelect.PerformClick(), "#400")
            ui.TXT_DeltaAngle.Text = "90"
            ' A quarter turn about X maps the Y axis (0,1,0) onto Z (0,0,1).
            Run(Sub() ui.CMD_ItemRotateXP.PerformClick())
            Assert.True((Blocks(doc, "DV_POSITION")(0).BlockTransform.CoordinateSystem3d.Yaxis - Vector3d.ZAxis).Length < 0.000001)
            ' Zero and text that is not a number are both refused with the same message.
            For Each bad As String In {"0", "abc"}
                ui.TXT_DeltaAngle.Text = bad
                ' The transform is taken right before each click, so the comparison covers only
                ' the refused rotation.
                Dim before As Matrix3d = Blocks(doc, "DV_POSITION")(0).BlockTransform
                Assert.Contains("Value of DeltaAngle has to be > 0.0", Run(Sub() ui.CMD_ItemRotateZM.PerformClick()))
                Assert.True(before.IsEqualTo(Blocks(doc, "DV_POSITION")(0).BlockTransform))
            Next
        End Using
    End Sub

    ''' <summary>Saved as False before the palette is built, then set in the grid with its tab in front.</summary>
    <Fact>
    Public Sub MenuShowLabels_SwitchesButtonStyle()
        OpenDrawing()
        ' Saving before the palette is built makes the build read False, so the toolstrip buttons
        ' start as image only.
        PluginSettings.AppGlobal_MenuShowLabels = False
        PluginSettings.Save()
        Dim p = Palette()
        Dim ui = PaletteUI(Of UC_SectionDetailEntityControl)("pMainUI")
        Assert.Equal(ToolStripItemDisplayStyle.Image, ui.TSTRIP_SP_Alignment.DisplayStyle)
        p.Show()
        p.Activate(1)
        Dim settings = DirectCast(PaletteUI(Of UC_AppSettings)("pAppSettingsUI").PG_AppSettings.SelectedObject, UC_AppSettings.DraroVex_AppSettings)
        ' Setting the property on the grid's object restyles the buttons at once, with no save or
        ' rebuild in between.
        settings.AppGlobal_MenuShowLabels = True
        Assert.Equal(ToolStripItemDisplayStyle.ImageAndText, ui.TSTRIP_SDB_Insert.DisplayStyle)
        settings.AppGlobal_MenuShowLabels = False
        Assert.Equal(ToolStripItemDisplayStyle.Image, ui.TSTRIP_SDR_ExportCoords.DisplayStyle)
        ' CMD_ItemSelect keeps showing text while labels are off, unlike the toolstrip buttons.
        Assert.Equal(ToolStripItemDisplayStyle.Text, ui.CMD_ItemSelect.DisplayStyle)
    End Sub

End Class
