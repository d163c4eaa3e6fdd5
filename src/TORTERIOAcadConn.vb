Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

'########################################################################################################################
Namespace TORTERIOAcadConn

    ''' <summary>
    ''' The connection to the running host. The current-document members read the host on every call,
    ''' so commands work whether or not AcConnect ran.
    ''' </summary>
    Public Class TORTERIOAcConn

#Region "Properties"

        ''' <summary>
        ''' Every current-document member below starts here, so each call reads the host's document
        ''' manager anew and nothing goes stale when the user switches or closes drawings.
        ''' </summary>
        Public Shared ReadOnly Property ACadDocCOLL As DocumentCollection
            Get
                Return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
            End Get
        End Property

        Public Shared ReadOnly Property AcadDocument_Current As Document
            Get
                ' Gives Nothing when no drawing is open; the Editor and Database properties test
                ' for that and give Nothing in turn, so callers must check those results too.
                Return ACadDocCOLL.MdiActiveDocument
            End Get
        End Property

        Public Shared ReadOnly Property AcadDocEditor_Current As Editor
            Get
                Return If(AcadDocument_Current Is Nothing, Nothing, AcadDocument_Current.Editor)
            End Get
        End Property

        Public Shared ReadOnly Property AcadDocDatabase_Current As Database
            Get
                Return If(AcadDocument_Current Is Nothing, Nothing, AcadDocument_Current.Database)
            End Get
        End Property

        ''' <summary>
        ''' The host's major version as text, e.g. "24".
        ''' </summary>
        Public Shared ReadOnly Property AcadApp_VersionMain As String
            Get
                ' Only the major part is returned, so all releases sharing one major number give
                ' the same text.
                Return Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.Major.ToString
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Holds nothing: it only reports whether the host's document manager can be reached, so
        ''' calling it is optional and calling it again is harmless.
        ''' </summary>
        Public Shared Function AcConnect() As Boolean
            Return ACadDocCOLL IsNot Nothing
        End Function

        ''' <summary>
        ''' Nothing is held between calls, so there is nothing to release.
        ''' </summary>
        Public Shared Sub AcDisConnect()
        End Sub

        Public Shared Sub AcSendMessage(ByVal Msg As String, Optional ByVal NewLineBefore As Boolean = True,
                                        Optional ByVal NewLineAfter As Boolean = False, Optional ByVal UpdateScreen As Boolean = True)
            Dim ed As Editor = AcadDocEditor_Current
            ' With no open drawing the message is dropped without an error.
            If ed Is Nothing Then Exit Sub
            ' The leading line feed puts the text on its own line after the current prompt; the
            ' trailing one is added only on request. With the defaults, Msg "Done" is written as a
            ' line feed followed by "Done".
            ed.WriteMessage(If(NewLineBefore, vbLf, "") & Msg & If(NewLineAfter, vbLf, ""))
            ' Passing False lets a loop that writes many messages skip the refresh each time and
            ' refresh once at its end.
            If UpdateScreen Then ed.UpdateScreen()
        End Sub

        Public Shared Sub AcSendCommandPrompt()
            ' Nothing happens when no drawing is open.
            If AcadDocEditor_Current IsNot Nothing Then AcadDocEditor_Current.PostCommandPrompt()
        End Sub

        ''' <summary>
        ''' Queues the command text; the host runs it after the current command.
        ''' </summary>
        Public Shared Sub AcSendCommand(ByVal CmdStr As String)
            ' Passes activate True and echoCommand False, so the queued text is not echoed; with
            ' no drawing open the text is dropped.
            If AcadDocument_Current IsNot Nothing Then AcadDocument_Current.SendStringToExecute(CmdStr, True, False, False)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Most helpers take the caller's transaction and never commit, so their changes stand or fall
    ''' with it; getModelSpaceID, getBlockRefExtentsWithoutAttReferences and keepModelSpace open and
    ''' dispose their own transactions instead.
    ''' </summary>
    Public Class TORTERIOAcTools

#Region "Blocks"

        ''' <summary>
        ''' The effective name: a dynamic block counts by its dynamic definition.
        ''' </summary>
        Public Shared Function getBlockName(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal IsDynamic As Boolean) As String
            If IsDynamic Then
                ' A dynamic block reference can point at an anonymous copy of its definition, so
                ' its own Name may not be the name the user knows; DynamicBlockTableRecord leads
                ' back to the definition that carries it.
                Return DirectCast(TrAct.GetObject(BlRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
            End If
            Return BlRef.Name
        End Function

        ''' <summary>
        ''' Returns Nothing instead of throwing when the block table has no such name, so callers
        ''' test the result; Mode lets a caller open the definition for write directly.
        ''' </summary>
        Public Shared Function getBlockDef(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal BlockName As String, ByVal Mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
            If Not bt.Has(BlockName) Then Return Nothing
            Return TrAct.GetObject(bt(BlockName), Mode)
        End Function

        ''' <summary>
        ''' Opens and disposes its own transaction without committing; it only reads, so it can run
        ''' while the caller's transaction is open, as it does from getModelSpace.
        ''' </summary>
        Public Shared Function getModelSpaceID(ByRef AcadDocDB As Database) As ObjectId
            Using TrAct As Transaction = AcadDocDB.TransactionManager.StartTransaction
                Dim bt As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
                Return bt(BlockTableRecord.ModelSpace)
            End Using
        End Function

        Public Shared Function getModelSpace(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal Mode As OpenMode) As BlockTableRecord
            ' Only the ID comes from the separate short transaction; the record itself is opened
            ' in the caller's TrAct and stays usable until that transaction ends.
            Return TrAct.GetObject(getModelSpaceID(AcadDocDB), Mode)
        End Function

        ''' <summary>
        ''' Inserts a reference of the named definition with its attributes at their defaults. Returns
        ''' ObjectId.Null, with a message of MsgType, when the definition is missing.
        ''' </summary>
        Public Shared Function BlockRefInsert(ByRef TrAct As Transaction, ByRef BlSpace As BlockTableRecord, ByVal BlockName As String,
                                              ByVal InsPnt As Point3d, ByVal LayerID As ObjectId, ByVal BlScale As Scale3d, ByVal Rotation As Double,
                                              ByVal AddAttributes As Boolean, ByVal MsgType As TORTERIOMessaging.MsgTypes) As ObjectId
            ' The definition is looked up in the database that owns the target space, not in the
            ' current document's database.
            Dim blDef As BlockTableRecord = getBlockDef(TrAct, BlSpace.Database, BlockName, OpenMode.ForRead)
            If blDef Is Nothing Then
                TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Block definition not found: ") & BlockName, "TORTERIO.TORTERIOAcTools.BlockRefInsert", Nothing, MsgType)
                Return ObjectId.Null
            End If
            Dim blRef As New BlockReference(InsPnt, blDef.ObjectId)
            blRef.ScaleFactors = BlScale
            blRef.Rotation = Rotation
            ' An invalid ID such as ObjectId.Null leaves the reference's layer untouched.
            If LayerID.IsValid Then blRef.LayerId = LayerID
            BlSpace.AppendEntity(blRef)
            ' The reference has to be in the database and known to the transaction before
            ' attributes are appended to it below.
            TrAct.AddNewlyCreatedDBObject(blRef, True)
            If AddAttributes AndAlso blDef.HasAttributeDefinitions Then
                For Each entID As ObjectId In blDef
                    Dim attDef As AttributeDefinition = TryCast(TrAct.GetObject(entID, OpenMode.ForRead), AttributeDefinition)
                    If attDef IsNot Nothing Then
                        Dim attRef As New AttributeReference
                        ' SetAttributeFromBlock places each attribute through the reference's
                        ' BlockTransform, so scale and rotation must already be set, as they are
                        ' above; each attribute starts with its definition's default text.
                        attRef.SetAttributeFromBlock(attDef, blRef.BlockTransform)
                        blRef.AttributeCollection.AppendAttribute(attRef)
                        TrAct.AddNewlyCreatedDBObject(attRef, True)
                    End If
                Next
            End If
            Return blRef.ObjectId
        End Function

        ''' <summary>
        ''' Opens every attribute in Mode, not just the match, and returns the first tag match
        ''' ignoring case; Nothing when the ID is not a block reference or no tag matches.
        ''' </summary>
        Public Shared Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByVal BlRefID As ObjectId, ByVal AttTag As String, ByVal Mode As OpenMode) As AttributeReference
            Dim blRef As BlockReference = TryCast(TrAct.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
            If blRef Is Nothing Then Return Nothing
            For Each attID As ObjectId In blRef.AttributeCollection
                Dim attRef As AttributeReference = TrAct.GetObject(attID, Mode)
                If attRef.Tag.ToUpper = AttTag.ToUpper Then Return attRef
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The value of the first attribute with the tag (ignoring case); "" when there is none.
        ''' </summary>
        Public Shared Function BlockRefGetAttValue(ByRef TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal AttTag As String) As String
            For Each attID As ObjectId In AttColl
                Dim attRef As AttributeReference = TrAct.GetObject(attID, OpenMode.ForRead)
                ' Both sides are upper-cased, so the tag "Nr" matches "NR".
                If attRef.Tag.ToUpper = AttTag.ToUpper Then Return attRef.TextString
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Sets every attribute with the tag; False, with a message, when there is none.
        ''' </summary>
        Public Shared Function BlockRefSetAttValue(ByRef TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal AttTag As String, ByVal AttValue As String,
                                                   ByVal ShowErrAsMsgBox As Boolean, ByVal ShowErrAsCritical As Boolean) As Boolean
            Dim found As Boolean = False
            For Each attID As ObjectId In AttColl
                ' Each attribute is opened for read and upgraded only on a match, so attributes
                ' with other tags are never opened for write.
                Dim attRef As AttributeReference = TrAct.GetObject(attID, OpenMode.ForRead)
                If attRef.Tag.ToUpper = AttTag.ToUpper Then
                    attRef.UpgradeOpen()
                    attRef.TextString = AttValue
                    ' The loop goes on after a match, so duplicate tags all receive the value.
                    found = True
                End If
            Next
            If Not found Then
                ' The message type combines two flags: ShowErrAsCritical False with
                ' ShowErrAsMsgBox True gives Err Or MsgBox, 8 + 2 = 10; both False gives Err
                ' alone, 8.
                TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Attribute not found: ") & AttTag, "TORTERIO.TORTERIOAcTools.BlockRefSetAttValue", Nothing,
                                             If(ShowErrAsCritical, TORTERIOMessaging.MsgTypes.CriticalError, TORTERIOMessaging.MsgTypes.Err) Or
                                             If(ShowErrAsMsgBox, TORTERIOMessaging.MsgTypes.MsgBox, TORTERIOMessaging.MsgTypes.Undefined))
            End If
            Return found
        End Function

        ''' <summary>
        ''' The corners of the reference's extents left by its definition alone, without the text of
        ''' its attributes.
        ''' </summary>
        Public Shared Function getBlockRefExtentsWithoutAttReferences(ByRef BlRef As BlockReference, ByRef LL As Point3d, ByRef UR As Point3d) As Boolean
            Dim ext As New Extents3d
            Dim found As Boolean = False
            Using TrAct As Transaction = BlRef.Database.TransactionManager.StartTransaction
                Dim blDef As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)
                For Each entID As ObjectId In blDef
                    Dim ent As Entity = TryCast(TrAct.GetObject(entID, OpenMode.ForRead), Entity)
                    ' Attribute definitions are skipped, and so are objects that are not entities.
                    If ent Is Nothing OrElse TypeOf ent Is AttributeDefinition Then Continue For
                    Dim entExt As Extents3d? = ent.Bounds
                    ' Bounds has no value for entities without extents, and those add nothing.
                    If entExt.HasValue Then
                        ' Bounds are in the definition's coordinates, so four corners are mapped
                        ' through the reference's transform. Example: bounds (0,0)-(2,1) with the
                        ' reference at (10,0) rotated 90° map to (10,0), (9,2), (9,0) and (10,2),
                        ' giving LL (9,0,0) and UR (10,2,0).
                        For Each p As Point3d In {entExt.Value.MinPoint, entExt.Value.MaxPoint,
                                                 New Point3d(entExt.Value.MinPoint.X, entExt.Value.MaxPoint.Y, entExt.Value.MinPoint.Z),
                                                 New Point3d(entExt.Value.MaxPoint.X, entExt.Value.MinPoint.Y, entExt.Value.MaxPoint.Z)}
                            ext.AddPoint(p.TransformBy(BlRef.BlockTransform))
                        Next
                        found = True
                    End If
                Next
            End Using
            ' LL and UR keep the caller's values when no entity had bounds, so the caller must
            ' test the result first.
            If found Then
                LL = ext.MinPoint
                UR = ext.MaxPoint
            End If
            Return found
        End Function

        ''' <summary>
        ''' Where the text of an attribute stands.
        ''' </summary>
        Public Shared Function getTextPositionPoint(ByRef AttText As DBText) As Point3d
            ' Position is the text's base point; text that is not left-justified keeps its anchor
            ' in AlignmentPoint instead.
            Return AttText.Position
        End Function

#End Region

#Region "Selection"

        ''' <summary>
        ''' Names are separated by ";" and may hold * and ?.
        ''' </summary>
        Private Shared Function getSelection(ByRef Ed As Editor, ByVal Values As TypedValue(), ByVal AskUser As Boolean, ByVal SelMsg As String) As SelectionSet
            ' All TypedValues of the filter must hold at once, e.g. type INSERT and the name and
            ' the layer.
            Dim filter As New SelectionFilter(Values)
            Dim res As PromptSelectionResult
            If AskUser Then
                Dim opts As New PromptSelectionOptions
                ' A blank SelMsg keeps the host's default prompt.
                If SelMsg.Trim.Length > 0 Then opts.MessageForAdding = SelMsg
                res = Ed.GetSelection(opts, filter)
            Else
                res = Ed.SelectAll(filter)
            End If
            ' A cancelled pick, an empty pick or no match for SelectAll gives Nothing rather than
            ' an empty set.
            If res.Status <> PromptStatus.OK Then Return Nothing
            Return res.Value
        End Function

        ''' <summary>
        ''' AskUser True lets the user pick, False takes every matching object; ModelSpaceOnly keeps
        ''' what lies in model space.
        ''' </summary>
        Public Shared Function getSelectionSet_ByBlockNames(ByRef Ed As Editor, ByVal BlockNames As String, ByVal LayerNames As String,
                                                            ByVal ModelSpaceOnly As Boolean, ByVal AskUser As Boolean, ByVal SelMsg As String) As SelectionSet
            ' The selection filter separates alternatives with commas, so "A*;B" becomes "A*,B".
            ' The filter compares the name stored on the reference, which for a dynamic block may
            ' be anonymous; getSelectionSet_ByDynamicBlockNames covers that case.
            Dim ss As SelectionSet = getSelection(Ed, {New TypedValue(DxfCode.Start, "INSERT"), New TypedValue(DxfCode.BlockName, BlockNames.Replace(";", ",")),
                                                       New TypedValue(DxfCode.LayerName, LayerNames.Replace(";", ","))}, AskUser, SelMsg)
            Return keepModelSpace(Ed, ss, ModelSpaceOnly)
        End Function

        Public Shared Function getSelectionSet_ByObjectType(ByRef Ed As Editor, ByVal ObjectTypes As String, ByVal LayerNames As String,
                                                            ByVal ModelSpaceOnly As Boolean, ByVal AskUser As Boolean, ByVal SelMsg As String) As SelectionSet
            Dim ss As SelectionSet = getSelection(Ed, {New TypedValue(DxfCode.Start, ObjectTypes.Replace(";", ",")),
                                                       New TypedValue(DxfCode.LayerName, LayerNames.Replace(";", ","))}, AskUser, SelMsg)
            Return keepModelSpace(Ed, ss, ModelSpaceOnly)
        End Function

        ''' <summary>
        ''' Block references whose effective name (dynamic blocks by their definition) matches.
        ''' </summary>
        Public Shared Function getSelectionSet_ByDynamicBlockNames(ByRef Ed As Editor, ByRef TrAct As Transaction, ByVal BlockNames As String, ByVal LayerNames As String,
                                                                   ByVal ModelSpaceOnly As Boolean, ByVal AskUser As Boolean, ByVal SelMsg As String) As ObjectIdCollection
            ' Takes every reference on the layers first and tests names afterwards, because the
            ' effective name cannot be put into the selection filter.
            Dim ss As SelectionSet = getSelectionSet_ByObjectType(Ed, "INSERT", LayerNames, ModelSpaceOnly, AskUser, SelMsg)
            If ss Is Nothing Then Return Nothing
            Dim ids As New ObjectIdCollection
            For Each id As ObjectId In ss.GetObjectIds
                ' Each reference is opened in the caller's transaction; after a selection the
                ' result may be empty, but it is not Nothing.
                Dim blRef As BlockReference = TrAct.GetObject(id, OpenMode.ForRead)
                If SelectionFilter_Matches(getBlockName(TrAct, blRef, blRef.IsDynamicBlock), BlockNames) Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>
        ''' Each pattern is trimmed, and both sides are upper-cased before the Like test, so case
        ''' never matters. For example, "Door_A" against "win*; door*" matches on the second
        ''' pattern. Like also treats # and [..] as patterns.
        ''' </summary>
        Private Shared Function SelectionFilter_Matches(ByVal Name As String, ByVal Patterns As String) As Boolean
            For Each p As String In Patterns.Split(";"c)
                If Name.ToUpper Like p.Trim.ToUpper Then Return True
            Next
            Return False
        End Function

        Private Shared Function keepModelSpace(ByRef Ed As Editor, ByVal ss As SelectionSet, ByVal ModelSpaceOnly As Boolean) As SelectionSet
            If ss Is Nothing OrElse Not ModelSpaceOnly Then Return ss
            Dim msID As ObjectId = getModelSpaceID(Ed.Document.Database)
            ' Erased IDs and IDs without a database are dropped before anything is opened, since
            ' opening an erased object fails.
            Dim kept As ObjectId() = ss.GetObjectIds.Where(Function(id) Not id.IsErased AndAlso id.Database IsNot Nothing).ToArray
            Using TrAct As Transaction = Ed.Document.Database.TransactionManager.StartTransaction
                ' Only objects owned directly by model space are kept; objects in paper space
                ' layouts are dropped.
                kept = kept.Where(Function(id) TrAct.GetObject(id, OpenMode.ForRead).OwnerId = msID).ToArray
            End Using
            ' An empty result is returned as Nothing, so callers handle it like a cancelled
            ' selection.
            If kept.Length = 0 Then Return Nothing
            Return SelectionSet.FromObjectIds(kept)
        End Function

        ''' <summary>
        ''' Asks for one reference of the named block; ObjectId.Null on Esc or a wrong pick.
        ''' </summary>
        Public Shared Function selectSingle_byBlockName(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal BlockName As String, ByVal SelMsg As String) As ObjectId
            Dim opts As New PromptEntityOptions(SelMsg)
            opts.SetRejectMessage(TORTERIOTranslate.getStringTranslated("Selected object is not a block."))
            ' With exactMatch True only BlockReference itself can be picked, not classes derived
            ' from it.
            opts.AddAllowedClass(GetType(BlockReference), True)
            Dim res As PromptEntityResult = AcadDoc.Editor.GetEntity(opts)
            If res.Status <> PromptStatus.OK Then Return ObjectId.Null
            Dim blRef As BlockReference = TrAct.GetObject(res.ObjectId, OpenMode.ForRead)
            ' The effective name is compared ignoring case, so a dynamic block is recognised by
            ' its definition's name.
            If getBlockName(TrAct, blRef, blRef.IsDynamicBlock).ToUpper <> BlockName.ToUpper Then
                TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("Selected block is not a ") & BlockName)
                Return ObjectId.Null
            End If
            Return res.ObjectId
        End Function

#End Region

#Region "Layers"

        ''' <summary>
        ''' Returns the layer's ID, creating it with the colour when it is missing. An existing
        ''' layer is left as it is.
        ''' </summary>
        Public Shared Function createLayer(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal LayerName As String, ByVal ColorIndex As Short,
                                           ByVal LineWeight As Integer, ByVal Transparency As Double, ByVal LineTypeName As String,
                                           ByVal IsPlottable As Boolean, ByVal IsOn As Boolean, ByVal MsgType As Short) As ObjectId
            Try
                ' Reading the table is enough to test the name; the table is upgraded to write
                ' only when a layer must be added.
                Dim lt As LayerTable = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead)
                If lt.Has(LayerName) Then Return lt(LayerName)
                lt.UpgradeOpen()
                Dim ltr As New LayerTableRecord
                ltr.Name = LayerName
                ltr.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, ColorIndex)
                Dim id As ObjectId = lt.Add(ltr)
                ' The record is added to the table first and only then registered with the
                ' transaction.
                TrAct.AddNewlyCreatedDBObject(ltr, True)
                Return id
            Catch ex As Exception
                ' Any failure, such as an invalid layer name, ends here: a message of MsgType is
                ' added and ObjectId.Null is returned, so callers test the ID.
                TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Layer could not be created: ") & LayerName, "TORTERIO.TORTERIOAcTools.createLayer", ex, MsgType)
                Return ObjectId.Null
            End Try
        End Function

#End Region

    End Class

    Public Class TORTERIOAcadTools_BlockTools

        ''' <summary>
        ''' The references of the definition that lie in the given space.
        ''' </summary>
        Public Shared Function getBlockReferenceIDs(ByRef TrAct As Transaction, ByRef BlDef As BlockTableRecord, ByVal SpaceID As ObjectId) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            ' GetBlockReferenceIds(True, False) returns only references that insert this
            ' definition directly, not those nested through other blocks.
            For Each id As ObjectId In BlDef.GetBlockReferenceIds(True, False)
                ' Erased IDs are skipped before opening; the owner test keeps only references
                ' lying in SpaceID, e.g. the model space ID from getModelSpaceID.
                If Not id.IsErased AndAlso TrAct.GetObject(id, OpenMode.ForRead).OwnerId = SpaceID Then ids.Add(id)
            Next
            Return ids
        End Function

    End Class

End Namespace
'########################################################################################################################
