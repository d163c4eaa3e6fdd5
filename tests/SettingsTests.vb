Imports System.ComponentModel
Imports System.Windows.Forms
Imports TORTERIO
Imports Xunit

''' <summary>The settings grid, its rules, and the XML export and import.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' Hosts the settings control on a shown form and checks the grid's categories, that accepted
    ''' edits are saved at once, that bad ones are refused with a message box, the angle-unit
    ''' converter, and the XML export and import through Mono's file dialog. Each test starts from
    ''' reset settings through OpenDrawing.
    ''' </summary>
    Private Shared Function ShownSettingsTab() As UC_AppSettings
        Dim ui As New UC_AppSettings
        Dim f As New Form
        f.Controls.Add(ui)
        f.Show()
        Return ui
    End Function

    <Fact>
    Public Sub Grid_ShowsSettingsByCategory_SavesAcceptedEditAtOnce()
        OpenDrawing()
        Dim ui = ShownSettingsTab()
        Dim shown = DirectCast(ui.PG_AppSettings.SelectedObject, UC_AppSettings.DraroVex_AppSettings)
        ' The categories are deduplicated and sorted, so the check does not depend on property
        ' order.
        Dim categories = TypeDescriptor.GetProperties(shown).Cast(Of PropertyDescriptor).Select(Function(p) p.Category).Distinct.OrderBy(Function(c) c)
        Assert.Equal({"App-Settings", "CSV-Export", "Position", "SectionDetailBorder", "Solid-Intersection"}, categories)
        ' The padded name is stored trimmed, and Reload shows it was saved without an explicit
        ' Save.
        shown.SectionDetailBorder_BLNAME = " FRAME "
        PluginSettings.Reload()
        Assert.Equal("FRAME", PluginSettings.SectionDetailBorder_BLNAME)
    End Sub

    <Fact>
    Public Sub Grid_InvalidInputRefusedWithMessage()
        OpenDrawing()
        Dim shown As New UC_AppSettings.DraroVex_AppSettings
        ' A fresh settings object not bound to any grid is enough to reach each setter's check: a
        ' blank name, a "<" in a layer name, colours 0 and 256, a negative distance and a zero
        ' distance.
        Dim refusals As Action() = {
            Sub() shown.PositionBlock_BLNAME = "  ",
            Sub() shown.PositionBlock_LAYNAME = "A<B",
            Sub() shown.SolidIntersection_LAYCOLOR = 0,
            Sub() shown.SolidIntersection_LAYCOLOR = 256,
            Sub() shown.AppGlobal_MaxDistToAlignment = -1,
            Sub() shown.SolidIntersection_SupportLine_Dist = 0}
        For Each refusal As Action In refusals
            Run(refusal)
            ' Run resets BoxesClosed, so each refusal must raise exactly one box of its own.
            Assert.Equal(1, BoxesClosed)
        Next
        ' The stored values are still the defaults from the reset, so none of the refused values
        ' was saved.
        Assert.Equal("DV_POSITION", PluginSettings.PositionBlock_BLNAME)
        Assert.Equal("POSITION", PluginSettings.PositionBlock_LAYNAME)
        Assert.Equal(1S, PluginSettings.DisplayResultIntersection_LAYCOLOR)
        Assert.Equal(1.0, PluginSettings.PositionBlock_AlongPath_MaxDistToAlignment)
    End Sub

    <Fact>
    Public Sub AngularUnit_DropDownOfOptions_UnknownTextKeepsUnit()
        OpenDrawing()
        Dim converter = TypeDescriptor.GetProperties(New UC_AppSettings.DraroVex_AppSettings)("AppGlobal_UnitSettings").Converter
        Assert.True(converter.GetStandardValuesSupported())
        Assert.Equal({"Degree (90)", "Gon (100)", "Radian (PI)"}, converter.GetStandardValues().Cast(Of String))
        Assert.Equal("Gon (100)", converter.ConvertFrom("Gon (100)"))
        ' After the reset the unit is "Degree (90)", so unknown text such as "grad" leaves it
        ' unchanged.
        Assert.Equal("Degree (90)", converter.ConvertFrom("grad"))
    End Sub

    <Fact>
    Public Sub ExportThenImport_RoundTripsThroughXmlFile()
        OpenDrawing()
        Dim ui = ShownSettingsTab()
        ' A GUID in the file name keeps the file unique within the shared temp folder.
        Dim xml As String = IO.Path.Combine(IO.Path.GetTempPath, "settings-" & Guid.NewGuid.ToString & ".xml")
        ' RunWithFile types the path into the save dialog and confirms it.
        RunWithFile(xml, Sub() ui.CMD_SettingsExport.PerformClick())
        Dim text As String = IO.File.ReadAllText(xml)
        Assert.Contains("<PositionBlock_BLNAME>DV_POSITION</PositionBlock_BLNAME>", text)
        ' The file is edited between export and import, so IMPORTED can only come from reading it
        ' back.
        IO.File.WriteAllText(xml, text.Replace(">DV_POSITION<", ">IMPORTED<"))
        RunWithFile(xml, Sub() ui.CMD_SettingsImport.PerformClick())
        Assert.Equal("IMPORTED", PluginSettings.PositionBlock_BLNAME)
    End Sub

End Class
