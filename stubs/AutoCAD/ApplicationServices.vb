' Stand-in for the CAD host's managed API (Autodesk.AutoCAD.ApplicationServices): documents, system variables,
' the host's INSERT and COPY, the queue of SendStringToExecute and the command line, written from the plug-in's
' calls. No renderer: regen and screen updates do nothing.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class DocumentLock
        Implements IDisposable
        ''' <summary>
        ''' Disposing does nothing in this stub; in AutoCAD disposing a DocumentLock releases the
        ''' document lock.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Document
        Private ReadOnly pDatabase As Database
        Private ReadOnly pEditor As Editor
        Friend pCommandInProgress As String = ""

        Friend Sub New(ByVal db As Database)
            pDatabase = db
            pEditor = New Editor(Me)
        End Sub

        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property Editor As Editor
            Get
                Return pEditor
            End Get
        End Property
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pDatabase.TransactionManager
            End Get
        End Property
        Public ReadOnly Property CommandInProgress As String
            Get
                Return pCommandInProgress
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            ' Returns a lock without locking anything, unlike AutoCAD, where LockDocument locks
            ' the document.
            Return New DocumentLock
        End Function

        ''' <summary>Queues the text; the command line runs it after the current command.</summary>
        Public Sub SendStringToExecute(ByVal command As String, ByVal activate As Boolean, ByVal wrapUpInactiveDoc As Boolean, ByVal echoCommand As Boolean)
            ' activate, wrapUpInactiveDoc and echoCommand are ignored here; in AutoCAD,
            ' echoCommand decides whether the text is echoed.
            For Each c As String In command.Split(New Char() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                Core.Application.pQueue.Enqueue(c)
            Next
        End Sub
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Friend Sub New(ByVal doc As Document)
            Document = doc
        End Sub
        Public ReadOnly Property Document As Document
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

    Public Class DocumentCollection
        Private pActive As Document

        Public Event DocumentToBeDestroyed As DocumentCollectionEventHandler
        Public Event DocumentBecameCurrent As DocumentCollectionEventHandler

        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return pActive
            End Get
        End Property

        ''' <summary>Opens the plain-text drawing and makes it the current document.</summary>
        Public Function Open(ByVal fileName As String) As Document
            Dim db As New Database(True, False)
            ' Reads a plain-text file in this stub, not a DWG file as AutoCAD does.
            DrawingFile.Read(db, fileName)
            If pActive IsNot Nothing Then RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(pActive))
            pActive = New Document(db)
            RaiseEvent DocumentBecameCurrent(Me, New DocumentCollectionEventArgs(pActive))
            Return pActive
        End Function
    End Class

    ''' <summary>The host's INSERT and COPY as Editor.Command runs them.</summary>
    Friend Class HostCommands

        Private Shared Function AskPoint(ByVal prompt As String) As Point3d
            Do
                Dim s As String = Editor.ReadAnswer(prompt)
                If s Is Nothing Then Throw New Runtime.Exception("eUserBreak")
                Dim pt As Point3d
                If Editor.ParsePoint(s, pt) Then Return pt
                Console.Write(vbLf & "Invalid point.")
            Loop
        End Function

        Friend Shared Sub Insert(ByVal doc As Document, ByVal name As String, ByVal scale As Double, ByVal rotationDeg As Double)
            Dim db As Database = doc.Database
            Dim btrId As ObjectId = db.BlockTable.Item(name)
            If btrId.IsNull Then
                Console.Write(vbLf & "Block """ & name & """ not found.")
                Throw New Runtime.Exception("eInvalidInput")
            End If
            Dim pt As Point3d = AskPoint("Specify insertion point: ")
            Dim btr As BlockTableRecord = DirectCast(btrId.Obj, BlockTableRecord)
            Dim values As New List(Of KeyValuePair(Of AttributeDefinition, String))
            Dim ask As Boolean = CInt(Core.Application.GetSystemVariable("ATTREQ")) = 1
            For Each id As ObjectId In btr
                Dim ad As AttributeDefinition = TryCast(id.Obj, AttributeDefinition)
                If ad Is Nothing Then Continue For
                Dim v As String = ad.TextString
                If ask Then
                    Dim s As String = Editor.ReadAnswer(If(ad.Prompt.Length > 0, ad.Prompt, ad.Tag) & " <" & ad.TextString & ">: ")
                    If s Is Nothing Then Throw New Runtime.Exception("eUserBreak")
                    If s.Length > 0 Then v = s
                End If
                values.Add(New KeyValuePair(Of AttributeDefinition, String)(ad, v))
            Next
            Dim br As New BlockReference(pt, btrId)
            br.BlockTransform = br.BlockTransform * Matrix3d.Rotation(rotationDeg * Math.PI / 180, Vector3d.ZAxis, Point3d.Origin) * Matrix3d.Scaling(scale, Point3d.Origin)
            br.LayerId = db.Clayer
            DirectCast(db.CurrentSpaceId.Obj, BlockTableRecord).AppendEntity(br)
            For Each kv As KeyValuePair(Of AttributeDefinition, String) In values
                Dim ar As New AttributeReference
                ar.SetAttributeFromBlock(kv.Key, br.BlockTransform)
                ar.TextString = kv.Value
                br.AttributeCollection.AppendAttribute(ar)
            Next
        End Sub

        ''' <summary>One displaced copy of each object, attributes included.</summary>
        Friend Shared Sub Copy(ByVal doc As Document, ByVal objects As SelectionSet)
            Dim p1 As Point3d = AskPoint("Specify base point: ")
            Dim p2 As Point3d = AskPoint("Specify second point: ")
            Dim ids As New ObjectIdCollection(objects.GetObjectIds)
            Using map As New IdMapping
                doc.Database.DeepCloneObjects(ids, doc.Database.CurrentSpaceId, map, False)
                For Each id As ObjectId In ids
                    DirectCast(map(id).Value.Obj, Entity).TransformBy(Matrix3d.Displacement(p1.GetVectorTo(p2)))
                Next
            End Using
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public NotInheritable Class Application

        Private Shared ReadOnly pDocuments As New DocumentCollection
        Friend Shared ReadOnly pQueue As New Queue(Of String)
        Private Shared ReadOnly pSysVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"ATTREQ", 1}, {"OSMODE", 0}}

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return pDocuments
            End Get
        End Property

        Public Shared ReadOnly Property Version As Version
            Get
                ' Always 24.0 in this stub; AutoCAD reports the version of the running host.
                Return New Version(24, 0)
            End Get
        End Property

        Public Shared Function GetSystemVariable(ByVal name As String) As Object
            If Not pSysVars.ContainsKey(name) Then Throw New Runtime.Exception("eInvalidInput")
            Return pSysVars(name)
        End Function

        Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
            If Not pSysVars.ContainsKey(name) Then Throw New Runtime.Exception("eInvalidInput")
            pSysVars(name) = CInt(value)
        End Sub

        ''' <summary>
        ''' The command line: queued text first, then one command name a line from the editor's
        ''' input, until the input ends. Unknown names are refused.
        ''' </summary>
        Public Shared Sub RunCommandLine()
            Do
                Dim cmd As String
                If pQueue.Count > 0 Then
                    cmd = pQueue.Dequeue
                    Console.Write(vbLf & "Command: " & cmd)
                Else
                    cmd = Editor.ReadAnswer("Command: ")
                    If cmd Is Nothing Then Exit Do
                End If
                RunCommand(cmd.Trim)
            Loop
        End Sub

        Private Shared Sub RunCommand(ByVal name As String)
            Dim bare As String = name.TrimStart("_"c, "."c)
            ' REGEN and REGENALL are accepted and do nothing in this stub.
            If bare.Length = 0 OrElse bare.ToUpper = "REGENALL" OrElse bare.ToUpper = "REGEN" Then Return
            Dim m As Reflection.MethodInfo = Nothing
            If Not Runtime.ExtensionLoader.Commands.TryGetValue(bare, m) Then
                Console.Write(vbLf & "Unknown command """ & bare.ToUpper & """.  Press F1 for help.")
                Return
            End If
            Dim doc As Document = pDocuments.MdiActiveDocument
            doc.pCommandInProgress = bare
            Try
                m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(m.DeclaringType)), Nothing)
            Catch ex As Reflection.TargetInvocationException
                Console.Write(vbLf & "Exception in command " & bare & ": " & ex.InnerException.Message)
            Finally
                doc.pCommandInProgress = ""
            End Try
        End Sub

        ''' <summary>The host closes: every loaded extension application is terminated.</summary>
        Public Shared Sub Quit()
            For Each app As Runtime.IExtensionApplication In Runtime.ExtensionLoader.Applications
                app.Terminate()
            Next
            Runtime.ExtensionLoader.Applications.Clear()
        End Sub

    End Class

End Namespace
