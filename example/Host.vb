' The host's part: opens a drawing, loads the plug-in as the CAD host does, runs the command line on standard
' input (commands and the answers to their prompts, one a line) and saves to the second file if given.
Imports Autodesk.AutoCAD.ApplicationServices.Core

Module Host

    <STAThread()>
    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.WriteLine("Host <drawing> [<saved drawing>]")
            Environment.Exit(2)
        End If
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Application.DocumentManager.Open(args(0))
        Autodesk.AutoCAD.Runtime.ExtensionLoader.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIO.dll"))
        Application.RunCommandLine()
        Application.Quit()
        If args.Length > 1 Then doc.Database.SaveAs(args(1), Autodesk.AutoCAD.DatabaseServices.DwgVersion.Current)
        Console.WriteLine()
    End Sub

End Module
