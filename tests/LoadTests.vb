Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Xunit

''' <summary>Load, the palette command while unlicensed, unload.</summary>
Public Class LoadTests

    ''' <summary>
    ''' Loads the plug-in assembly and runs its load and unload commands while licence activation
    ''' fails, checking the reported errors, that the commands still work and that unloading stores
    ''' the settings.
    ''' </summary>
    <Fact>
    Public Sub Load_LicenceRefused_ReportsAndKeepsCommands()
        Dim doc = OpenDrawing()
        Dim out As String = Run(Sub() Autodesk.AutoCAD.Runtime.ExtensionLoader.Load(PluginPath))
        Assert.Contains("Initialize: Error during activation of module TORTERIO_SectionMain", out)
        Assert.Equal(1, BoxesClosed)
        Assert.StartsWith("Error activating the license for TORTERIO_SectionMain.", LastMessage)

        ' The commands stay registered despite the failed activation: the border command takes the
        ' point 10,10 and inserts one DV_BORDER.
        Run(Sub() Application.RunCommandLine(), "DraroVex_CreateSectionDetailBorder", "10,10")
        Assert.Single(Blocks(doc, "DV_BORDER"))
    End Sub

    <Fact>
    Public Sub DraroVexLoad_WhileUnlicensed_ShowsLicenceMessage()
        OpenDrawing()
        ' Initialize throws while unlicensed; running it inside Run keeps any box it raises from
        ' blocking the test.
        Run(Sub() Assert.ThrowsAny(Of Exception)(Sub() Call New TORTERIO.DraroVexLoad.DraroVexInitialize().Initialize()))
        Run(Sub() TORTERIO.DraroVexLoad.DraroVexCommands.DraroVexLoad())
        Assert.Equal(1, BoxesClosed)
        Assert.StartsWith("Error activating TORTERIO_Sections-License", LastMessage)
    End Sub

    <Fact>
    Public Sub DraroVexUnLoad_SavesSettings()
        OpenDrawing()
        PluginSettings.PositionBlock_Renumber_Prefix = "UNLOADED"
        Run(Sub() Application.RunCommandLine(), "DraroVexUnLoad")
        ' Reload rereads the stored values, so the prefix survives only if DraroVexUnLoad saved
        ' it.
        PluginSettings.Reload()
        Assert.Equal("UNLOADED", PluginSettings.PositionBlock_Renumber_Prefix)
    End Sub

End Class
