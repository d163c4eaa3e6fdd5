' Keeps a detail-border display block in step with a position block in an AutoCAD drawing, and
' reads attribute positions from block references so they can be written out as CSV text.
' updateDisplayAtPosition first calls deleteDisplayAtPosition, which uses findDisplayAtPosition to
' locate an earlier display at the same insertion point. It then inserts a new reference to the
' border block named by the detail ID, moves it onto the position block, picks its layer and
' copies the station attribute. The shared selection helpers let the user pick one or many
' position blocks. getAttPositions walks a reference and its nested references by exploding them,
' and fills myAttPositions and myAttPosition objects whose properties format coordinates and
' distances from the PntExport settings.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Autodesk.AutoCAD.EditorInput

Imports Autodesk.AutoCAD.Geometry
#Const DEBUG = True

''' <summary>
''' Wraps one position-block reference. Its block name, reference ID, insertion point, transform,
''' layer, space and attribute values come from DraroVexBaseObj, and every instance method does
''' nothing unless isValid holds.
''' </summary>
Public Class DraroVexPositionBlock
    Inherits DraroVexBaseObj

#Region "    Class Attributes"

#End Region

#Region "    Class Properties"
    Friend Overrides ReadOnly Property isValid As Boolean
        Get
            ' Only the setting is uppercased here, so a match relies on BlName already being held
            ' in upper case. A valid base object with any other block name is rejected.
            Return MyBase.isValid AndAlso BlName = My.Settings.PositionBlock_BLNAME.ToUpper
        End Get
    End Property
#End Region

#Region "    Class Methods"
    ''' <summary>
    ''' changes BlockReference on same DataObject
    ''' </summary>
    ''' <param name="BlRefID">BlockID of basic Block</param>
    ''' <remarks></remarks>
    Public Sub New(ByRef BlRefID As ObjectId)
        ' All state is loaded by the base class from the given reference ID. No further checks
        ' happen here, so callers test isValid before using the instance.
        MyBase.New(BlRefID)
    End Sub

    ''' <summary>
    ''' Returns True once the transaction commits, even when the border block record turns out
    ''' invalid and nothing is inserted. It returns False when the item is invalid, no detail border
    ''' block matches AttVal_DetailID, or an exception is logged. Pass DocIsLocked = True only when
    ''' the caller already holds the document lock.
    ''' </summary>
    Public Function updateDisplayAtPosition(ByRef AcadDoc As Document, Optional ByVal DocIsLocked As Boolean = False) As Boolean
        updateDisplayAtPosition = False
        If isValid = True Then
            ' Runs in its own lock and transaction and finishes before the insert below begins, so
            ' at most one display stays at this insertion point after an update. Without it,
            ' repeated updates would stack displays.
            Call deleteDisplayAtPosition(AcadDoc, DocIsLocked)

            'get detail-Blockname
            Dim DetBlItem As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.findDetailBorderBlock(AttVal_DetailID)
            ' With no border block for the detail ID, nothing is inserted, the old display has
            ' already been erased, and the function still returns False.
            If DetBlItem Is Nothing = False Then
                Dim AcadLock As DocumentLock = Nothing
                Dim TrAct As Transaction = Nothing
                Try
                    ' A document lock is needed to write to the database outside a command
                    ' context, for example from a modeless dialog. It is taken here only when the
                    ' caller has not locked the document already.
                    If DocIsLocked = False Then AcadLock = AcadDoc.LockDocument()
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                    ' This ID is only checked for being valid and not erased. The insert itself
                    ' goes by DetBlItem.getBlockName.
                    Dim RefBlockID As ObjectId = DetBlItem.getBlockTabRecFromSubEntities(False, Nothing)
                    If RefBlockID.IsValid = True AndAlso RefBlockID.IsErased = False Then
                        ' The display is appended to the same space that owns the position block.
                        Dim BlTabSpace As BlockTableRecord = TrAct.GetObject(BlSpaceID, OpenMode.ForWrite)

                        'add new BlockReference
                        Dim BlDetailBorderBlockRecordID As ObjectId = TORTERIOAcTools.BlockRefInsert(TrAct,
                                                                                                BlTabSpace,
                                                                                                DetBlItem.getBlockName,
                                                                                                Point3d.Origin,
                                                                                                Me.BlLayerID,
                                                                                                New Scale3d(1, 1, 1),
                                                                                                0,
                                                                                                True,
                                                                                                MsgTypes.Info)
                        ' The reference was inserted at the origin with unit scale and zero
                        ' rotation. Applying BlTransMat next therefore gives it exactly the
                        ' placement that matrix encodes, which is the position block's own
                        ' placement.
                        Dim BlDetailBorderBlockRecord As BlockReference = TrAct.GetObject(BlDetailBorderBlockRecordID, OpenMode.ForWrite)

                        'set position of new BlockReference
                        BlDetailBorderBlockRecord.TransformBy(Me.BlTransMat)

                        'set correct layer for blockreference
                        Dim TestDetBlItem As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.findDetailBorderBlock(AcadDoc.Database, BlDetailBorderBlockRecord.Position)
                        ' A second detail border block found at the new reference's position
                        ' selects the DetailHidden layer name. Otherwise the Detail layer name is
                        ' used. createLayer gets a different colour argument for each case.
                        If TestDetBlItem Is Nothing = False Then
                            'TestDetBlItem is visible
                            BlDetailBorderBlockRecord.LayerId = createLayer(TrAct, AcadDoc.Database, DraroVexTools.getLayernameCombined(My.Settings.AppGlobal_LAYNAME_DetailHidden), 254, -1, 0, "", True, True, 0)
                        Else
                            'TestDetBlItem is not visible
                            BlDetailBorderBlockRecord.LayerId = createLayer(TrAct, AcadDoc.Database, DraroVexTools.getLayernameCombined(My.Settings.AppGlobal_LAYNAME_Detail), 7, -1, 0, "", True, True, 0)
                        End If

                        'get Station-AttributeValue for position display
                        Dim AttValStationID As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, Me.BlRefID, My.Settings.AppGlobal_ATTNAME_StationID, OpenMode.ForRead)
                        ' The station value is copied only when it has non-blank text. An empty or
                        ' missing StationID attribute leaves the inserted block's own default in
                        ' place.
                        If AttValStationID Is Nothing = False Then
                            If AttValStationID.TextString.Trim.Length > 0 Then
                                'set value
                                TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlDetailBorderBlockRecord.AttributeCollection, My.Settings.AppGlobal_ATTNAME_StationID, AttValStationID.TextString, False, False)
                            End If
                        End If
                    End If

                    ' The transaction is disposed and cleared here, so the Finally block does not
                    ' dispose it a second time.
                    TrAct.Commit()
                    TrAct.Dispose()
                    TrAct = Nothing
                    updateDisplayAtPosition = True

                Catch ex As Exception
                    ' The error is logged with the Info type and the function returns False. The
                    ' Finally block disposes the uncommitted transaction, which discards any
                    ' partial insert.
                    Call MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error updating display for DetailID: ") & AttVal_DetailID, "TORTERIO.DraroVexTools.PositionBlockItem.updateDisplayAtPosition", ex, MsgTypes.Info, False, Nothing)
                Finally
                    ' The transaction is released before the lock, the reverse of the order in
                    ' which they were acquired.
                    If TrAct Is Nothing = False Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                    If AcadLock Is Nothing = False Then
                        AcadLock.Dispose()
                        AcadLock = Nothing
                    End If
                End Try
            Else
                'no DetailBorderBlock for DetailID found
                Call MessageAdd(TORTERIOTranslate.getStringTranslated("No DetailBorderBlock found for DetailID: ") & AttVal_DetailID, "TORTERIO.DraroVexPositionBlock.updateDisplayAtPosition", Nothing, MsgTypes.Info, False, Nothing)
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns True only when an existing display was found and erased. It returns False when none
    ''' exists, when the item is invalid, or on error.
    ''' </summary>
    Public Function deleteDisplayAtPosition(ByRef AcadDoc As Document, ByVal DocIsLocked As Boolean) As Boolean
        deleteDisplayAtPosition = False
        If isValid = True Then
            Dim AcadLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing
            Try
                If DocIsLocked = False Then AcadLock = AcadDoc.LockDocument()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                ' The reference comes back open for read in this transaction, so it is reopened
                ' for write before Erase.
                Dim OldBlRef As BlockReference = findDisplayAtPosition(AcadDoc, TrAct)
                If OldBlRef Is Nothing = False Then
                    'BlockEntity for existing BlockRef found -> delete
                    If OldBlRef.IsWriteEnabled = False Then OldBlRef = TrAct.GetObject(OldBlRef.ObjectId, OpenMode.ForWrite)
                    OldBlRef.Erase()
                    ' Commits only when something was erased. When no display is found, the
                    ' Finally block disposes the transaction without committing, which changes
                    ' nothing.
                    TrAct.Commit()
                    deleteDisplayAtPosition = True
                End If
            Catch ex As Exception
                ' Unlike the update path, this failure is logged with the Err type.
                Call MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error deleting old display for DetailID: ") & AttVal_DetailID, "TORTERIO.DraroVexTools.PositionBlockItem.deleteDisplayAtPosition", ex, MsgTypes.Err, False, Nothing)
                deleteDisplayAtPosition = False
            Finally
                If TrAct Is Nothing = False Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcadLock Is Nothing = False Then
                    AcadLock.Dispose()
                    AcadLock = Nothing
                End If
            End Try
        End If
    End Function
    ''' <summary>
    ''' get the borderblock that is present at the positionblock position
    ''' </summary>
    ''' <param name="AcadDoc">current drawing</param>
    ''' <param name="TrAct">transaction to work in</param>
    ''' <returns>the BlockEntity on success; nothing otherwise</returns>
    ''' <remarks></remarks>
    Public Function findDisplayAtPosition(ByRef AcadDoc As Document, ByRef TrAct As Transaction) As BlockReference
        ' Works inside the caller's transaction. The returned reference stays usable only while
        ' that transaction is open, which is why deleteDisplayAtPosition calls it after starting
        ' its own.
        findDisplayAtPosition = Nothing
        If isValid = True Then
            Try
                'get all blockRefs with same name
                Dim BlFilter As String = My.Settings.DetailBlNameAUTO_Prefix & "_*_" & My.Settings.DetailBlNameAUTO_Suffix
                ' The wildcard between prefix and suffix matches every auto-named detail block,
                ' whatever its detail ID. The position test below picks the one that belongs here.
                Dim SelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, BlFilter, "*", True, False, "")
                If SelSet Is Nothing = False Then
                    If SelSet.Count > 0 Then
                        For Each TestSelId As ObjectId In SelSet.GetObjectIds
                            ' Erased or invalid IDs are skipped because GetObject would throw on
                            ' them.
                            If TestSelId.IsValid = True AndAlso TestSelId.IsErased = False Then
                                Dim myHit As BlockReference = TryCast(TrAct.GetObject(TestSelId, OpenMode.ForRead), BlockReference)
                                ' The first hit within 0.001 units wins. A position block at
                                ' (10,5,0) matches a candidate at (10.0004,5,0), since the
                                ' distance is 0.0004, but not one at (10.002,5,0).
                                If myHit Is Nothing = False Then
                                    'check on position
                                    If myHit.Position.DistanceTo(Me.BlRefInsPnt) < 0.001 Then
                                        'Found one
                                        findDisplayAtPosition = myHit
                                        Exit For
                                    End If
                                Else
                                    myHit.Dispose()
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Any exception returns Nothing, so callers cannot tell a failure apart from "no
                ' display present".
                Call MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error finding existing section-display for DetailID: ") & AttVal_DetailID, "TORTERIO.DraroVexTools.PositionBlockItem.findDisplayAtPosition", ex, MsgTypes.Err, False, Nothing)
                findDisplayAtPosition = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Prompts for one block reference and returns it as a position block when valid. If the user
    ''' picked something lying on top of a position block, such as its detail display, it instead
    ''' returns the position block sharing that insertion point. Returns Nothing on cancel, on
    ''' error, or when nothing valid is found.
    ''' </summary>
    Public Shared Function selectItem(ByRef AcadDoc As Document) As DraroVexPositionBlock
        selectItem = Nothing 'default value
        If AcadDoc Is Nothing = False Then
            Try
                'start the selection
                Dim BlRefSelOpts As New PromptEntityOptions(TORTERIOTranslate.getStringTranslated("Select Reference-Block: "))
                With BlRefSelOpts
                    .SetRejectMessage(TORTERIOTranslate.getStringTranslated("Selected item is not a block-insertion."))
                    ' With exactMatch set to True, only plain BlockReference entities are
                    ' accepted. Derived entity types are refused with the reject message.
                    .AddAllowedClass(GetType(BlockReference), True)
                    .AllowNone = False
                End With
                Dim BlRefSelRes As PromptEntityResult = AcadDoc.Editor.GetEntity(BlRefSelOpts)
                ' Cancel, Escape or a failed pick yields a non-OK status and leaves the result as
                ' Nothing.
                If (BlRefSelRes Is Nothing = False) AndAlso (BlRefSelRes.Status = PromptStatus.OK) AndAlso (BlRefSelRes.ObjectId.IsValid = True) Then
                    'something for userinput selected
                    Dim NewItem As New DraroVexPositionBlock(BlRefSelRes.ObjectId)
                    If (NewItem Is Nothing = False) AndAlso (NewItem.isValid = True) Then
                        'seems that the userselected block is already a valid AttBlock
                        selectItem = NewItem
                    Else
                        'detect all AttBlocks
                        Dim OneSelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, My.Settings.PositionBlock_BLNAME, "*", True, False, "")
                        If (OneSelSet Is Nothing = False) AndAlso (OneSelSet.Count > 0) Then
                            'start to search for ref-attblocks
                            Dim TrAct As Transaction = Nothing
                            Try
                                ' This transaction only reads objects and is never committed.
                                ' Disposing it in Finally ends it without changes.
                                TrAct = AcadDoc.TransactionManager.StartTransaction
                                'get BlockRef of userinput
                                Dim BlRefObj As BlockReference = TrAct.GetObject(BlRefSelRes.ObjectId, OpenMode.ForRead)
                                For Each OneObjID As ObjectId In OneSelSet.GetObjectIds
                                    'get BlockRef
                                    Dim OneObj As BlockReference = TrAct.GetObject(OneObjID, OpenMode.ForRead)
                                    ' The 0.001 tolerance is the same one findDisplayAtPosition
                                    ' uses. The first valid position block at the picked point is
                                    ' returned.
                                    If OneObj Is Nothing = False Then
                                        'check position
                                        If OneObj.Position.DistanceTo(BlRefObj.Position) < 0.001 Then
                                            'same position
                                            Dim NewItem2 As New DraroVexPositionBlock(OneObjID)
                                            If (NewItem2 Is Nothing = False) AndAlso (NewItem2.isValid = True) Then
                                                'valid block found
                                                selectItem = NewItem2
                                                ' Stops at the first valid match, so of several
                                                ' overlapping position blocks only the first in
                                                ' selection order is returned.
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                                ' An error here is logged and the outer Try continues, so
                                ' selectItem stays Nothing unless a match was already stored.
                                Call MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error selecting PositionBlock."), "TORTERIO.DraroVexTools.PositionBlockItem.selectItem", ex, MsgTypes.Err, False, Nothing)
                            Finally
                                If TrAct Is Nothing = False Then
                                    TrAct.Dispose()
                                    TrAct = Nothing
                                End If
                            End Try
                        End If
                    End If
                End If
            Catch ex As Exception
                Call MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error selecting PositionBlock."), "TORTERIO.DraroVexTools.PositionBlockItem.selectItem", ex, MsgTypes.Err, False, Nothing)
                selectItem = Nothing
            End Try
        Else
            Call MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error selecting PositionBlock (no valid AcadDoc)."), "TORTERIO.DraroVexTools.PositionBlockItem.selectItem", Nothing, MsgTypes.Err, False, Nothing)
        End If
        ' Final guard: whatever path set the result, an item that is not valid is never returned.
        If (selectItem Is Nothing = False) AndAlso (selectItem.isValid = False) Then
            selectItem = Nothing
        End If
    End Function
    ''' <summary>
    ''' let user select a collection of DraroVexPositionBlocks
    ''' </summary>
    ''' <param name="AcadDoc">Autocad-Drawing</param>
    ''' <param name="SelMsg">selection-message for user</param>
    ''' <returns>ObjectIDs of selected items on success; nothing otherwise</returns>
    ''' <remarks></remarks>
    Public Shared Function selectItems(ByRef AcadDoc As Document, ByVal SelMsg As String) As ObjectIdCollection
        ' Returns the IDs of all position-block references in the selection set built by
        ' getSelectionSet_ByBlockNames. The prompt text is translated first. An empty or failed
        ' selection gives Nothing, not an empty collection.
        selectItems = Nothing 'default value
        If AcadDoc Is Nothing = False Then
            Try
                'get all DraroVexItem-BlockNames
                Dim SelSet As SelectionSet = getSelectionSet_ByBlockNames(AcadDoc.Editor, My.Settings.PositionBlock_BLNAME, "*", True, True, TORTERIOTranslate.getStringTranslated(SelMsg))
                If (SelSet Is Nothing = False) AndAlso (SelSet.Count > 0) Then
                    selectItems = New ObjectIdCollection(SelSet.GetObjectIds)
                End If
            Catch ex As Exception
                Call MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error selecting PositionBlocks."), "TORTERIO.DraroVexTools.PositionBlockItem.selectItems", ex, MsgTypes.Err, False, Nothing)
                selectItems = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' collects the AttPositions of a BlockReference and of all nested BlockReferences
    ''' </summary>
    ''' <param name="TrAct">transaction to work in</param>
    ''' <param name="ModSp">space to append the exploded BlockReferences to</param>
    ''' <param name="BlRef">BlockReference to read</param>
    ''' <param name="AlignmentStationID">stationvalue of parent alignment</param>
    ''' <param name="DestColl">collection to add the AttPositions to</param>
    ''' <remarks></remarks>
    Friend Shared Sub getAttPositions(ByRef TrAct As Transaction,
                                      ByRef ModSp As BlockTableRecord,
                                      ByRef BlRef As BlockReference,
                                      ByVal AlignmentStationID As String,
                                      ByRef DestColl As List(Of myAttPositions))
        ' Recursion: one myAttPositions is built for this reference, and every BlockReference
        ' produced by exploding it is handled the same way. Nesting is followed to any depth, and
        ' results go into DestColl in depth-first order.
        If BlRef Is Nothing = False Then
            Dim NewAttPositions As New myAttPositions(TrAct, BlRef, AlignmentStationID)
            ' References with no attribute matching the PntExport filter are not added. Their
            ' nested references are still searched.
            If NewAttPositions.hasAttPositions = True Then DestColl.Add(NewAttPositions)

            'explode to get nested BlockReferences
            Dim ExplodedObjs As New DBObjectCollection
            Dim ExplodeOK As Boolean = True
            If ExplodeOK = True Then
                Try
                    ' If Explode throws, the failure only reaches the debug output. Attributes
                    ' already gathered for this reference stay in DestColl.
                    BlRef.Explode(ExplodedObjs)
                Catch ex As Exception
                    Debug.Print("Explode failed: " & ex.Message)
                    ExplodeOK = False
                End Try
            End If
            If ExplodeOK = True Then
                Try
                    For Each SubEnt As Entity In ExplodedObjs
                        ' The types are compared exactly, so types derived from BlockReference are
                        ' not appended or descended into. All other exploded entities are simply
                        ' disposed.
                        If SubEnt.GetType.Equals(GetType(BlockReference)) Then
                            ' Each nested reference is appended to ModSp and registered with the
                            ' transaction before it is read. This makes it a database object in
                            ' the caller's transaction, so it stays in ModSp if that transaction
                            ' is committed.
                            ModSp.AppendEntity(SubEnt)
                            TrAct.AddNewlyCreatedDBObject(SubEnt, True)
                            getAttPositions(TrAct, ModSp, DirectCast(SubEnt, BlockReference), AlignmentStationID, DestColl)
                        End If
                        SubEnt.Dispose()
                    Next
                Catch ex As Exception
                    ' An error partway through the loop is logged with the Info type. Entries
                    ' already added to DestColl are kept, so the result can be partial.
                    Call MessageAdd(TORTERIOTranslate.getStringTranslated("Error getting attribute positions."), "TORTERIO.DraroVexPositionBlock.getAttPositions", ex, MsgTypes.Info, False, Nothing)
                End Try
            End If
        End If
    End Sub


    'Attribute positions
    Friend Class myAttPositions
        ''' <summary>
        ''' takes a BlockReference and saves the Attributes as AttPosition
        ''' </summary>
        ''' <param name="TrAct"></param>
        ''' <param name="BlRef"></param>
        ''' <remarks></remarks>
        Public Sub New(ByRef TrAct As Transaction,
                       ByRef BlRef As BlockReference,
                       ByVal AlignmentStationID As String)
            'init
            pAttPositions = New List(Of myAttPosition)
            ' Every field starts with a non-Nothing value, so the properties return empty strings
            ' or an empty list when the reference has no attributes.
            pDetailID = ""
            pStationID = ""
            pAlignmentStationID = ""

            'save AlignmentStationID
            pAlignmentStationID = AlignmentStationID

            'save AttPositions
            If (BlRef.AttributeCollection Is Nothing = False) AndAlso (BlRef.AttributeCollection.Count > 0) Then
                For Each AttRefID As ObjectId In BlRef.AttributeCollection
                    If AttRefID.IsValid = True AndAlso AttRefID.IsErased = False Then
                        Dim AttRef As AttributeReference = TryCast(TrAct.GetObject(AttRefID, OpenMode.ForRead), AttributeReference)
                        If AttRef Is Nothing = False Then
                            ' Tags are compared case-insensitively against the StationID and
                            ' DetailID setting names. If either tag appears more than once, the
                            ' last value wins.
                            If AttRef.Tag.ToUpper = My.Settings.AppGlobal_ATTNAME_StationID.ToUpper Then
                                pStationID = AttRef.TextString
                            ElseIf AttRef.Tag.ToUpper = My.Settings.AppGlobal_ATTNAME_DetailID.ToUpper Then
                                pDetailID = AttRef.TextString
                            ElseIf AttRef.Tag.ToUpper Like My.Settings.PntExport_AttTagFilter Then
                                'save value
                                pAttPositions.Add(New myAttPosition(AttRef))
                            End If
                        End If
                    End If
                Next
            End If
        End Sub

        Private pAlignmentStationID As String
        ''' <summary>
        ''' stationvalue of parent alignment
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AlignmentStationID As String
            Get
                AlignmentStationID = pAlignmentStationID
            End Get
        End Property
        Private pDetailID As String
        ''' <summary>
        ''' DetailID of BlockReference
        ''' </summary>
        ''' <value></value>
        ''' <returns>DetailID on success; empty string if not set</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DetailID As String
            Get
                DetailID = pDetailID
            End Get
        End Property
        Private pStationID As String
        ''' <summary>
        ''' StationID of BlockReference
        ''' </summary>
        ''' <value></value>
        ''' <returns>StationID on success; empty string if not set</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property StationID As String
            Get
                StationID = pStationID
            End Get
        End Property

        Private pAttPositions As List(Of myAttPosition)
        ''' <summary>
        ''' returns if AttPos-Collection is avilable
        ''' </summary>
        ''' <value></value>
        ''' <returns>True if available if available; Flase if not available.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property hasAttPositions As Boolean
            Get
                ' True only when at least one filtered attribute was stored. The start, end and
                ' distance properties use this to skip their loops.
                hasAttPositions = (pAttPositions Is Nothing = False) AndAlso (pAttPositions.Count > 0)
            End Get
        End Property
        ''' <summary>
        ''' give the collection of AttPositions
        ''' </summary>
        ''' <value></value>
        ''' <returns>list of AttPositions</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AttPositions As List(Of myAttPosition)
            Get
                AttPositions = pAttPositions
            End Get
        End Property

        ''' <summary>
        ''' Returns the X, Y and Z of the first attribute whose tag equals PntExport_AttTag_START,
        ''' ignoring case. Otherwise it returns two separators, for example ";;" with ";", so the
        ''' CSV row keeps the same three columns.
        ''' </summary>
        Public ReadOnly Property AttPosStart_XYZ As String
            Get
                AttPosStart_XYZ = My.Settings.PntExport_CsvSep & My.Settings.PntExport_CsvSep 'default
                If hasAttPositions = True Then
                    For Each SelAttPos As myAttPosition In pAttPositions
                        If SelAttPos.AttTag.ToUpper = My.Settings.PntExport_AttTag_START.ToUpper Then
                            AttPosStart_XYZ = SelAttPos.AttPos_XYZ
                            Exit For
                        End If
                    Next
                End If
            End Get
        End Property
        ''' <summary>
        ''' Works the same way as AttPosStart_XYZ, but looks for the PntExport_AttTag_END tag.
        ''' </summary>
        Public ReadOnly Property AttPosEnd_XYZ As String
            Get
                AttPosEnd_XYZ = My.Settings.PntExport_CsvSep & My.Settings.PntExport_CsvSep 'default
                If hasAttPositions = True Then
                    For Each SelAttPos As myAttPosition In pAttPositions
                        If SelAttPos.AttTag.ToUpper = My.Settings.PntExport_AttTag_END.ToUpper Then
                            AttPosEnd_XYZ = SelAttPos.AttPos_XYZ
                            Exit For
                        End If
                    Next
                End If
            End Get
        End Property
        ''' <summary>
        ''' Returns -1 when either tag is missing. Otherwise it gives the 3D distance between the
        ''' start and end attribute points. For example, START at (0,0,0) and END at (3,4,0) give 5.
        ''' </summary>
        Public ReadOnly Property AttDistLength As Double
            Get
                AttDistLength = -1 'default
                Dim PntStart As New Point3d
                Dim PntEnd As New Point3d
                Dim PntStartSet As Boolean = False
                Dim PntEndSet As Boolean = False
                If hasAttPositions = True Then
                    For Each SelAttPos As myAttPosition In pAttPositions
                        ' A later START tag replaces an earlier one until an END has also been
                        ' seen. The loop then stops, so attributes after that point are ignored.
                        If SelAttPos.AttTag.ToUpper = My.Settings.PntExport_AttTag_START.ToUpper Then
                            PntStart = SelAttPos.AttPos
                            PntStartSet = True
                        ElseIf SelAttPos.AttTag.ToUpper = My.Settings.PntExport_AttTag_END.ToUpper Then
                            PntEnd = SelAttPos.AttPos
                            PntEndSet = True
                        End If
                        If PntStartSet = True AndAlso PntEndSet = True Then
                            Exit For
                        End If
                    Next
                    If PntStartSet = True AndAlso PntEndSet = True Then
                        AttDistLength = PntStart.DistanceTo(PntEnd)
                    End If
                End If
            End Get
        End Property
        Public ReadOnly Property AttDistLengthStr As String
            Get
                AttDistLengthStr = ""
                Dim AttDist As Double = AttDistLength
                ' Only the -1 sentinel from AttDistLength can be negative, since real distances
                ' are never below zero. It becomes the quoted CSV text "invalid".
                If AttDist < 0 Then
                    AttDistLengthStr = Chr(34) & "invalid" & Chr(34)
                Else
                    ' Math.Round rounds halves to even by default, so 2.5 with zero decimals gives
                    ' 2. A setting outside 0 to 15 makes Math.Round throw
                    ' ArgumentOutOfRangeException. With three places, 5 is written as 5.000, using
                    ' the decimal separator of SystemCultureInfo.
                    Dim DistRound As Double = Math.Round(AttDist, My.Settings.PntExport_DoubleDecPlaces)
                    AttDistLengthStr = DistRound.ToString("F" & My.Settings.PntExport_DoubleDecPlaces.ToString, DraroVexBaseObj.SystemCultureInfo)
                End If
            End Get
        End Property
    End Class

    Friend Class myAttPosition
        ''' <summary>
        ''' The position comes from getTextPositionPoint, and the value is the attribute's current
        ''' text.
        ''' </summary>
        Public Sub New(ByRef AttRef As AttributeReference)
            pAttPos = New Point3d
            pAttTag = ""
            pAttVal = ""
            'get the AttDefinicion from AttRef and read the positions
            pAttPos = getTextPositionPoint(AttRef)
            pAttTag = AttRef.Tag
            pAttVal = AttRef.TextString
        End Sub
        ''' <summary>
        ''' create AttPosition from AttributeDefinion (without VALUE)
        ''' </summary>
        ''' <param name="AttDef">AttributeDefinition to read positon and defaults from.</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef AttDef As AttributeDefinition)
            pAttPos = New Point3d
            pAttTag = ""
            pAttVal = ""
            'get the AttDefinicion from AttRef and read the positions
            pAttPos = getTextPositionPoint(AttDef)
            pAttTag = AttDef.Tag
            pAttVal = AttDef.Prompt
        End Sub

        Private pAttPos As Point3d
        ''' <summary>
        ''' AttributePosition
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AttPos As Point3d
            Get
                AttPos = pAttPos
            End Get
        End Property
        ''' <summary>
        ''' Each coordinate is rounded and then fixed-formatted to PntExport_DoubleDecPlaces. With
        ''' two places and ";", (12.3456, 7, 0) becomes 12.35;7.00;0.00 in a culture that uses a
        ''' point. Because of the fixed format, the column widths line up with AttDistLengthStr.
        ''' </summary>
        Public ReadOnly Property AttPos_XYZ As String
            Get
                Dim strX, strY, strZ As String
                Dim RoundVal As Double = Math.Round(pAttPos.X, My.Settings.PntExport_DoubleDecPlaces)
                strX = RoundVal.ToString("F" & My.Settings.PntExport_DoubleDecPlaces.ToString, DraroVexBaseObj.SystemCultureInfo)
                RoundVal = Math.Round(pAttPos.Y, My.Settings.PntExport_DoubleDecPlaces)
                strY = RoundVal.ToString("F" & My.Settings.PntExport_DoubleDecPlaces.ToString, DraroVexBaseObj.SystemCultureInfo)
                RoundVal = Math.Round(pAttPos.Z, My.Settings.PntExport_DoubleDecPlaces)
                strZ = RoundVal.ToString("F" & My.Settings.PntExport_DoubleDecPlaces.ToString, DraroVexBaseObj.SystemCultureInfo)
                ' The PntExport_CsvSep separator goes only between the values, never at the ends.
                ' The caller adds any separators around this group.
                AttPos_XYZ = strX & My.Settings.PntExport_CsvSep & strY & My.Settings.PntExport_CsvSep & strZ
            End Get
        End Property
        Private pAttTag As String
        ''' <summary>
        ''' Tag of AttributeDefinition/Meaning of showed value
        ''' </summary>
        ''' <value></value>
        ''' <returns>TAG-string</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AttTag As String
            Get
                AttTag = pAttTag
            End Get
        End Property
        Private pAttVal As String
        ''' <summary>
        ''' AttributeValue
        ''' </summary>
        ''' <value></value>
        ''' <returns>real TextString</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AttVal As String
            Get
                AttVal = pAttVal
            End Get
        End Property
    End Class

#End Region

End Class
