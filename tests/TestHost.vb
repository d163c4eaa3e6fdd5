Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What a test needs of the host: a drawing made of the example's definitions and given lines, the
''' editor's answers, the command line's output, and Mono's own dialogs closed or filled.
''' </summary>
Public Module TestHost

    ''' <summary>
    ''' Gives the tests a host to run the plug-in in: OpenDrawing resets the settings and opens a
    ''' temp drawing built from drawing.txt plus the test's lines, and Run and RunWithFile feed the
    ''' editor, capture console output and answer Mono's dialogs from a timer. Entities, Blocks, Att
    ''' and LastMessage read the results back. Tests call OpenDrawing before reading entities and
    ''' call plug-in code through Run, so BoxesClosed and the output belong to that one call.
    ''' Parallel runs are switched off because the console, the settings and this module's state are
    ''' shared.
    ''' </summary>
    Public ReadOnly TestDir As String = Path.GetDirectoryName(GetType(TestHost).Assembly.Location)
    ''' <summary>
    ''' The plug-in assembly is looked for next to the test assembly.
    ''' </summary>
    Public ReadOnly PluginPath As String = Path.Combine(TestDir, "TORTERIO.dll")

    ''' <summary>Message boxes closed during the last Run.</summary>
    Public BoxesClosed As Integer

    Friend ReadOnly Property PluginSettings As Global.TORTERIO.My.MySettings
        Get
            ' The plug-in's own My.Settings Default instance; tests change, save, reload and reset
            ' its values through this property.
            Return Global.TORTERIO.My.MySettings.Default
        End Get
    End Property

    Public Function OpenDrawing(ParamArray lines As String()) As Document
        ' Resetting first makes each drawing start from default settings, whatever the previous
        ' test changed.
        PluginSettings.Reset()
        Dim file As String = Path.GetTempFileName()
        ' The lines of drawing.txt come first and the test's own lines follow, in a fresh temp
        ' file for every call.
        IO.File.WriteAllLines(file, IO.File.ReadAllLines(Path.Combine(TestDir, "drawing.txt")).Concat(lines))
        Return Core.Application.DocumentManager.Open(file)
    End Function

    ''' <summary>
    ''' Runs the action with the answers as the editor's input and returns what the command line
    ''' printed. Message boxes are closed; a file dialog gets FileName and is confirmed.
    ''' </summary>
    Public Function Run(ByVal action As Action, ByVal ParamArray answers As String()) As String
        ' With no file name, file dialogs are left open and only message boxes are closed.
        Return RunWithFile(Nothing, action, answers)
    End Function

    Public Function RunWithFile(ByVal fileName As String, ByVal action As Action, ByVal ParamArray answers As String()) As String
        ' The answers are joined with line feeds plus a final one, so ("#500 #501") gives "#500
        ' #501\n" and no answers give a lone "\n", the empty reply the nothing-selected test
        ' relies on.
        Editor.Input = New StringReader(String.Join(vbLf, answers) & vbLf)
        Dim out As New StringWriter
        Dim stdout As TextWriter = Console.Out
        ' The count is reset per call, so it belongs to this action alone.
        BoxesClosed = 0
        ' A Windows Forms timer ticks through the message loop, which modal dialogs keep running,
        ' so dialogs the action opens are answered every 100 ms while the action waits on them.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub() AnswerDialogs(fileName)
        timer.Start()
        ' Console output is captured only for the action; Finally restores stdout and stops the
        ' timer even when the action throws, and in that case nothing is returned.
        Console.SetOut(out)
        Try
            action()
        Finally
            Console.SetOut(stdout)
            timer.Stop()
            timer.Dispose()
        End Try
        Return out.ToString
    End Function

    Private Sub AnswerDialogs(ByVal fileName As String)
        ' The list is copied first because closing a form removes it from OpenForms during the
        ' loop.
        For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList
            ' Mono's message box and file dialog classes are told apart by type name.
            If f.GetType.Name = "MessageBoxForm" Then
                BoxesClosed += 1
                f.Close()
            ElseIf f.GetType.Name = "DialogForm" AndAlso fileName IsNot Nothing Then
                Dim all As List(Of System.Windows.Forms.Control) = AllControls(f)
                Dim label As System.Windows.Forms.Control = all.Find(Function(l) TypeOf l Is System.Windows.Forms.Label AndAlso l.Text = "File name:")
                ' The file name box is the combo box level with the "File name:" label, within 10
                ' pixels vertically.
                all.Find(Function(c) TypeOf c Is System.Windows.Forms.ComboBox AndAlso Math.Abs(c.Top - label.Top) < 10).Text = fileName
                ' Save or Open confirms, whichever kind of dialog the action opened.
                DirectCast(all.Find(Function(c) TypeOf c Is System.Windows.Forms.Button AndAlso (c.Text = "Save" OrElse c.Text = "Open")), System.Windows.Forms.Button).PerformClick()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects every descendant control depth-first, each parent before its children.
    ''' </summary>
    Private Function AllControls(ByVal c As System.Windows.Forms.Control) As List(Of System.Windows.Forms.Control)
        Dim res As New List(Of System.Windows.Forms.Control)
        For Each child As System.Windows.Forms.Control In c.Controls
            res.Add(child)
            res.AddRange(AllControls(child))
        Next
        Return res
    End Function

    ''' <summary>The model space objects of the current drawing of the given type.</summary>
    Public Function Entities(Of T As Entity)(ByVal doc As Document) As List(Of T)
        Dim res As New List(Of T)
        Using tr As Transaction = doc.TransactionManager.StartTransaction
            ' Only model space is read, so entities inside block definitions are not returned.
            Dim ms As BlockTableRecord = tr.GetObject(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(doc.Database), OpenMode.ForRead)
            For Each id As ObjectId In ms
                ' TryCast drops objects of other types instead of throwing.
                Dim e As T = TryCast(tr.GetObject(id, OpenMode.ForRead), T)
                If e IsNot Nothing Then res.Add(e)
            Next
        End Using
        Return res
    End Function

    Public Function Att(ByVal br As BlockReference, ByVal tag As String) As String
        Using tr As Transaction = br.Database.TransactionManager.StartTransaction
            ' Reads the attribute value by tag inside a transaction on the reference's own
            ' database.
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(tr, br.AttributeCollection, tag)
        End Using
    End Function

    Public Function Blocks(ByVal doc As Document, ByVal name As String) As List(Of BlockReference)
        Return Entities(Of BlockReference)(doc).FindAll(Function(b) b.Name = name)
    End Function

    Public Function LastMessage() As String
        ' Text of the newest entry in the plug-in's message list.
        Return TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages.Last.Text
    End Function

End Module
