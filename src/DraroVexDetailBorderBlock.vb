''' <summary>
''' Wraps one section-detail-border block reference and treats it as valid only when the base object
''' is valid and its block name matches the configured border name, ignoring case. A shared
''' dictionary holds every valid border inserted in model space. It is rebuilt once per command and
''' per drawing file, and it backs the lookups by detail ID, by point and by highest numeric ID,
''' which getNextID uses. The interactive prompts pick one border or build a separator-joined ID
''' list, reusing cached wrappers through getCreateItem. For one border, DetailSubEntities gathers
''' the entities inside its extents, and getBlockTabRecFromSubEntities clones them into a block
''' definition placed relative to the border.
''' </summary>
Public Class DraroVexDetailBorderBlock
    Inherits TORTERIO.DraroVexBaseObj
#Region "Private Declarations"
    ''' <summary>
    ''' Shared cache of valid borders keyed by their reference ObjectId. It is only reused while the
    ''' two fields below still match the current command counter and drawing file name.
    ''' </summary>
    Private Shared pCachedDetailBorderBlocks As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.ObjectId, DraroVexDetailBorderBlock) = Nothing
    ''' <summary>
    ''' Command counter value at which the cache was filled. -1 can never match a real command, so
    ''' the first access always rebuilds.
    ''' </summary>
    Private Shared pCachedDetailBorderBlocks_CommandID As Integer = -1
    ''' <summary>
    ''' File name of the drawing the cache was built from, so a switch to another document forces a
    ''' rebuild even within the same command.
    ''' </summary>
    Private Shared pCachedDetailBorderBlocks_DwgName As String = ""
#End Region

#Region "Public Property declarations"
#End Region

#Region "Properties - Overrides"
    ''' <summary>
    ''' Keeps the base checks and adds a case-insensitive compare of the block name against the
    ''' configured border name, so any other block reference reads as invalid.
    ''' </summary>
    Friend Overrides ReadOnly Property isValid As Boolean
        Get
            'valid if SectionDetailBorder-block
            isValid = MyBase.isValid AndAlso Me.BlName.ToUpper = My.Settings.SectionDetailBorder_BLNAME.ToUpper
        End Get
    End Property
#End Region

#Region "Properties"
    Private pEntitiesWithinBorderIDs_CacheCmdID As Integer = -1
    ''' <summary>
    ''' Holds the collection returned by the most recent DetailSubEntities call. It is disposed when
    ''' the next call replaces it, so a caller must not keep an earlier result across a later call.
    ''' </summary>
    Private pEntitiesWithinBorderIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
    Friend ReadOnly Property DetailSubEntities As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
        Get
            ' Return objectIDs of objectand types of interest which are
            ' within the border (for subtype) with extents.
            ' Done with a rough selection. Grips or assembly membership is handled
            ' at the manage/detail-commxmand. So no Exploding or manipulating/checking
            ' yet.
            DetailSubEntities = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
            ' An invalid border skips the scan, leaves the new collection empty, and so ends up
            ' returning Nothing through the empty check below.
            If Me.isValid Then
                Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Dim BlDefLayerName As String
                Try
                    TrAct = Me.Database.TransactionManager.StartTransaction
                    ' The hidden-detail layer name is resolved and upper-cased once, so the
                    ' per-entity layer test below is a case-insensitive string compare.
                    BlDefLayerName = DraroVexTools.getLayernameCombined(My.Settings.AppGlobal_LAYNAME_DetailHidden).ToUpper
                    Dim BlSpace As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                    ' BlSpaceID is the block table record that owns this border reference, so only
                    ' entities in the same space as the border are scanned.
                    BlSpace = TryCast(TrAct.GetObject(Me.BlSpaceID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
                    If BlSpace IsNot Nothing Then
                        ' Every entity in that space is visited, so the cost grows with the size
                        ' of the space. Valid, non-erased IDs pass, and the border itself is
                        ' skipped by comparing handle values.
                        For Each qEntID As Autodesk.AutoCAD.DatabaseServices.ObjectId In BlSpace
                            'check if entity is proper visible, exclude the detail border itself
                            If qEntID.IsValid AndAlso qEntID.IsErased = False _
                               AndAlso qEntID.Handle.Value <> Me.BlRefID.Handle.Value Then
                                Dim qEnt As Autodesk.AutoCAD.DatabaseServices.Entity
                                ' Entities that do not cast to Entity, such as non-graphical
                                ' objects, come back as Nothing and are ignored.
                                qEnt = TryCast(TrAct.GetObject(qEntID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
                                If qEnt IsNot Nothing Then
                                    ' Entities on the hidden detail layer are excluded so that
                                    ' hidden material is never copied into the detail definition.
                                    If qEnt.Layer.ToUpper <> BlDefLayerName Then
                                        'check if entity is within extents of MySelf
                                        ' Objects on the hidden detail layer are not considered
                                        If isEntWithinExtents(qEnt, Me.BlRefExtents) Then
                                            ' An entity is kept when isEntWithinExtents accepts it
                                            ' against the border reference's extents. This is a
                                            ' rough extents test, not a precise outline check.
                                            DetailSubEntities.Add(qEntID)
                                        End If
                                        qEnt.Dispose()
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' Reached when the owning space cannot be opened as a block table record;
                        ' the collection then stays empty and becomes Nothing.
                        Dim Msg As String = "Unknown error selecting/finding entities within Detail-Border (SpaceID of DetailBorderBlock is invalid)."
                        TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(Msg), "TORTERIO.DraroVexDetailBorderBlock.DetailSubEntities", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    End If
                Catch ex As Exception
                    Dim Msg As String = "Unknown error selecting/finding entities within Detail-Border."
                    TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(Msg), "TORTERIO.DraroVexDetailBorderBlock.DetailSubEntities", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                Finally
                    If TrAct IsNot Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                End Try
            End If
            ' An empty result is turned into Nothing, so callers must test for Nothing rather than
            ' for Count = 0.
            If DetailSubEntities IsNot Nothing AndAlso DetailSubEntities.Count = 0 Then
                DetailSubEntities.Dispose()
                DetailSubEntities = Nothing
            End If
            If pEntitiesWithinBorderIDs IsNot Nothing Then
                pEntitiesWithinBorderIDs.Dispose()
            End If
            ' The new result, or Nothing, replaces the stored collection after the old one has
            ' been disposed above.
            pEntitiesWithinBorderIDs = DetailSubEntities
        End Get
    End Property
#End Region

#Region "Private functions used as properties"
    ''' <summary>
    ''' The definition name joins prefix, detail ID, hex handle and suffix with underscores. For
    ''' example, prefix "P", ID "A1", handle 255 and suffix "S" give "P_A1_FF_S". The handle keeps
    ''' names apart when two borders share an ID. An invalid border yields "".
    ''' </summary>
    Friend Function getBlockName() As String
        getBlockName = ""
        If Me.isValid Then
            getBlockName = My.Settings.DetailBlNameAUTO_Prefix & "_" & Me.AttVal_DetailID & "_" & Hex(Me.BlRefID.Handle.Value) & "_" & My.Settings.DetailBlNameAUTO_Suffix
        End If
    End Function
#End Region

#Region "Shared Properties"
    Friend Shared ReadOnly Property DetailBorderBlocks As Dictionary(Of Autodesk.AutoCAD.DatabaseServices.ObjectId, DraroVexDetailBorderBlock)
        Get
            ' Selects (if not yet selected during the current command) all DetailBorderBlock-block in the doc.
            ' Stores all the found DetailBorderBlock-blocks as DraroVexDetailBorderBlock-objects in a dictionary (DraroVexDetailBorderBlock.DetailBorderBlocks).
            DetailBorderBlocks = Nothing
            ' The current drawing's database supplies the file name for the cache key and the
            ' database that is searched.
            Dim AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current
            'check if already retrieved datain this command, if so take it from cache
            If pCachedDetailBorderBlocks IsNot Nothing AndAlso _
                pCachedDetailBorderBlocks_CommandID = DraroVexLoad.DraroVexCommands.CommandCountID AndAlso _
                pCachedDetailBorderBlocks_DwgName = AcadDocDB.Filename Then
                ' Cache hit: the same dictionary instance is returned, so wrappers handed out
                ' earlier in this command are the very objects stored in it.
                DetailBorderBlocks = pCachedDetailBorderBlocks
            Else
                'not yet loaded in this command, clean anything there
                If pCachedDetailBorderBlocks IsNot Nothing Then
                    pCachedDetailBorderBlocks = Nothing
                End If
                'Find them, start creating a new list
                DetailBorderBlocks = New Dictionary(Of Autodesk.AutoCAD.DatabaseServices.ObjectId, DraroVexDetailBorderBlock)
                Dim TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                Try
                    TrAct = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.StartTransaction()
                    ' The border definition is looked up by the configured block name; if the
                    ' drawing has no such definition, an error message is logged and the
                    ' dictionary stays empty.
                    Dim qBl As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, AcadDocDB, My.Settings.SectionDetailBorder_BLNAME, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
                    If qBl IsNot Nothing Then
                        ' Only references inserted in model space are collected; borders in
                        ' layouts are not part of the cache.
                        Dim BlRefIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcadTools_BlockTools.getBlockReferenceIDs(TrAct, qBl, TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(AcadDocDB))
                        If BlRefIDs IsNot Nothing AndAlso BlRefIDs.Count > 0 Then
                            For Each qObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In BlRefIDs
                                ' The key check stops a repeated ObjectId in the reference list
                                ' from raising on Add.
                                If (DetailBorderBlocks.ContainsKey(qObjID) = False) Then
                                    Dim newBorder As New DraroVexDetailBorderBlock(qObjID)
                                    ' References that fail the name and base checks are left out,
                                    ' so the cache holds only valid borders.
                                    If newBorder IsNot Nothing AndAlso newBorder.isValid Then
                                        DetailBorderBlocks.Add(qObjID, newBorder)
                                    End If
                                End If
                            Next
                        Else
                            ' Having no insertions is logged as an error, yet the empty dictionary
                            ' is still cached for the rest of this command.
                            Dim Msg As String = "Error selecting/finding Detail-Border blocks, no block-insertions found."
                            TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(Msg), "TORTERIO.DraroVexDetailBorderBlock.cachedDetailBorderBlocks", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                        End If
                    Else
                        Dim Msg As String = "Error selecting/finding Detail-Border blocks, no blockdefinition found."
                        TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(Msg), "TORTERIO.DraroVexDetailBorderBlock.cachedDetailBorderBlocks", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    End If
                Catch ex As Exception
                    Dim Msg As String = "Unknown error selecting/finding Detail-Border blocks."
                    TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(Msg), "TORTERIO.DraroVexDetailBorderBlock.cachedDetailBorderBlocks", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                Finally
                    If TrAct IsNot Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                End Try
                'store for later use in this command
                pCachedDetailBorderBlocks = DetailBorderBlocks
                ' The cache keys are stored after the Try, so an empty or partly filled result
                ' from an error is also kept until the command or drawing changes.
                pCachedDetailBorderBlocks_CommandID = DraroVexLoad.DraroVexCommands.CommandCountID
                pCachedDetailBorderBlocks_DwgName = AcadDocDB.Filename
            End If
        End Get
    End Property
#End Region

#Region "New"
    Public Sub New(ByRef BlRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId)
        MyBase.New(BlRefID)
    End Sub
#End Region

#Region "Shared functions to retrieve section property items"
    ''' <summary>
    ''' The match is on DetailID, trimmed and upper-cased on both sides, and the first match in
    ''' dictionary order wins. It returns Nothing when there is no match or the cache is empty.
    ''' </summary>
    Friend Shared Function findDetailBorderBlock(ByVal DetailID As String) As DraroVexDetailBorderBlock
        findDetailBorderBlock = Nothing
        If DetailBorderBlocks IsNot Nothing AndAlso DetailBorderBlocks.Count > 0 Then
            Dim qDet As DraroVexDetailBorderBlock
            For Each qDet In DetailBorderBlocks.Values
                If qDet.DetailID.Trim.ToUpper = DetailID.Trim.ToUpper Then
                    findDetailBorderBlock = qDet
                    Exit For
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns the first cached border whose extents contain the point in X and Y, with the bounds
    ''' inclusive. Z is ignored, and where borders overlap, dictionary order decides.
    ''' </summary>
    Friend Shared Function findDetailBorderBlock(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, ByVal Pnt As Autodesk.AutoCAD.Geometry.Point3d) As DraroVexDetailBorderBlock
        findDetailBorderBlock = Nothing
        If DetailBorderBlocks IsNot Nothing AndAlso DetailBorderBlocks.Count > 0 Then
            For Each qDet As DraroVexDetailBorderBlock In DetailBorderBlocks.Values
                ' check if the extent min/max X and Y
                If qDet.BlRefExtents.MinPoint.X <= Pnt.X AndAlso qDet.BlRefExtents.MaxPoint.X >= Pnt.X Then
                    If qDet.BlRefExtents.MinPoint.Y <= Pnt.Y AndAlso qDet.BlRefExtents.MaxPoint.Y >= Pnt.Y Then
                        findDetailBorderBlock = qDet
                        Exit For
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Scans the cached borders whose detail ID starts with Prefix, ignoring case, and returns the
    ''' largest number that follows it. It returns -1 when none qualify or an error is logged.
    ''' </summary>
    Public Shared Function findDetailBorderBlock_HighestID(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction, ByVal Prefix As String) As Integer
        findDetailBorderBlock_HighestID = -1
        Dim HighestID As Integer = -1
        Dim qDet_End As DraroVexDetailBorderBlock = Nothing
        Try
            If DetailBorderBlocks IsNot Nothing Then
                For Each qDet As DraroVexDetailBorderBlock In DetailBorderBlocks.Values
                    'check block with same prefix. Needed because we have different logic in placing detailborders
                    'horizontal and vertical prefix can only have a single number, not a range
                    If qDet.AttVal_DetailID.ToUpper.StartsWith(Prefix.ToUpper) Then
                        ' Mid takes the text after the prefix and Val reads its leading number.
                        ' For prefix "D": "D12" gives 12, "D7A" gives 7, and "DX" gives 0. CInt
                        ' then rounds any fractional part Val returns.
                        Dim qDetNumber As Integer = CInt(Val(Mid(qDet.AttVal_DetailID, Prefix.Length + 1)))
                        ' Negative values such as the -3 from "D-3" are skipped, so a negative
                        ' value is never returned.
                        If qDetNumber >= 0 Then
                            If qDetNumber > HighestID Then
                                HighestID = qDetNumber
                                qDet_End = qDet
                            End If
                        End If
                    End If
                Next
            End If
            ' qDet_End records whether any border qualified. This lets a real highest value of 0,
            ' such as from "D0", be returned instead of the -1 default.
            If qDet_End IsNot Nothing Then
                findDetailBorderBlock_HighestID = HighestID
            End If
        Catch ex As Exception
            Dim Msg As String = "Unknown error selecting/finding highest ID."
            TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(Msg), "TORTERIO.DraroVexDetailBorderBlock.findDetailBorderBlock_HighestID", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End Try
    End Function
#End Region

#Region "Selection Related"
    ''' <summary>
    ''' Prompts until a valid border is picked or an ID is entered. It returns Nothing on cancel, on
    ''' any other prompt status, on an unknown ID, or on an exception.
    ''' </summary>
    Public Shared Function selectItem(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As DraroVexDetailBorderBlock
        selectItem = Nothing
        'ask user to select one item
        If AcadDoc IsNot Nothing Then
            Try
                Dim PromptSECTIONDETAILBORDER As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(TORTERIOTranslate.getStringTranslated("Select SectionDetailBorder-Block "))
                PromptSECTIONDETAILBORDER.SetRejectMessage(vbCrLf & "Selected object is not a block")
                ' The True flag makes exact-class matching apply, so only BlockReference entities
                ' are accepted by the pick.
                PromptSECTIONDETAILBORDER.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference), True)
                PromptSECTIONDETAILBORDER.AllowNone = True
                PromptSECTIONDETAILBORDER.Keywords.Add("by ID")
                PromptSECTIONDETAILBORDER.Keywords.Default = "by ID"
                ' A pick that is not a border prints a message and loops back to the prompt,
                ' whereas a failed ID entry leaves the loop below.
                While selectItem Is Nothing
                    Dim res1 As Autodesk.AutoCAD.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(PromptSECTIONDETAILBORDER)
                    If res1 IsNot Nothing Then
                        If res1.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            ' getCreateItem returns the cached wrapper when the reference is
                            ' already in the dictionary, so identity is shared with other lookups
                            ' in the same command.
                            Dim qDet As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.getCreateItem(res1.ObjectId)
                            If qDet IsNot Nothing AndAlso qDet.isValid Then
                                selectItem = qDet
                            Else
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & TORTERIOTranslate.getStringTranslated("The selected block is not a SectionDetailBorder."), True, False, True)
                            End If
                        ElseIf res1.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Keyword Then
                            Dim Result As Autodesk.AutoCAD.EditorInput.PromptStringOptions = _
                             New Autodesk.AutoCAD.EditorInput.PromptStringOptions(TORTERIOTranslate.getStringTranslated("SectionDetailBorder-ID: "))
                            Result.AllowSpaces = True
                            ' The last successfully used ID is offered as the default, and only
                            ' when it is not blank.
                            Result.DefaultValue = My.Settings.SectionDetailBorder_LastSelectedID
                            Result.UseDefaultValue = My.Settings.SectionDetailBorder_LastSelectedID.Trim.Length > 0
                            Dim res As Autodesk.AutoCAD.EditorInput.PromptResult = TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.GetString(Result)
                            If res IsNot Nothing AndAlso res.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK _
                             AndAlso res.StringResult.Trim.Length > 0 Then
                                If res.StringResult.Trim.Length > 0 Then
                                    ' The ID lookup goes through the per-command cache, so it
                                    ' finds only borders inserted in model space.
                                    Dim foundDet As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.findDetailBorderBlock(res.StringResult.Trim)
                                    If foundDet IsNot Nothing AndAlso foundDet.isValid Then
                                        ' The ID is remembered and saved to the user settings only
                                        ' after it resolves to a valid border.
                                        My.Settings.SectionDetailBorder_LastSelectedID = res.StringResult.Trim
                                        My.Settings.Save()
                                        selectItem = foundDet
                                    End If
                                End If
                            End If
                            If selectItem Is Nothing Then
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & TORTERIOTranslate.getStringTranslated("The value SectionDetailBorder-ID is not found in the drawing."), True, False, True)
                                Exit While
                            End If
                        Else
                            ' Any status other than OK or Keyword, including Cancel and None,
                            ' leaves the loop with selectItem still Nothing.
                            Exit While
                        End If
                    End If
                End While
            Catch ex As Exception
                ' Exceptions are swallowed and the method falls through with whatever was selected
                ' so far.
                System.Diagnostics.Debug.Print("")
            End Try
        End If
        If selectItem IsNot Nothing AndAlso selectItem.isValid = False Then selectItem = Nothing
    End Function
    ''' <summary>
    ''' Builds a SepChar-separated list of detail IDs by picks or keywords and saves it to the
    ''' settings. It returns "" when the user cancels.
    ''' </summary>
    Public Shared Function selectItemsMultiple(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal SepChar As String) As String
        selectItemsMultiple = ""
        Dim ExitPressed As Boolean = False

        ' Check if settings are already available
        If AcadDoc IsNot Nothing Then
            ' The saved list is reused as the starting value only if every ID in it still resolves
            ' in this drawing; a single unknown ID resets the start to "".
            If My.Settings.PositionBlock_AlongPath_LastSelectedSDBIDs.Trim.Length > 0 Then
                selectItemsMultiple = My.Settings.PositionBlock_AlongPath_LastSelectedSDBIDs.Trim
                'check with a DetailID
                Dim Ids() As String = Split(selectItemsMultiple, SepChar)
                For Each sID As String In Ids
                    If findDetailBorderBlock(sID) Is Nothing Then
                        selectItemsMultiple = ""
                        Exit For
                    End If
                Next
            End If

            ' ask user to select one item
            Try
                Dim PromptSECTIONDETAILBORDER As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(TORTERIOTranslate.getStringTranslated("Select SectionDetailBorder-Block or enter ID: "))
                PromptSECTIONDETAILBORDER.SetRejectMessage(vbCrLf & "Selected object is not a block" & vbCrLf)
                PromptSECTIONDETAILBORDER.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference), True)
                PromptSECTIONDETAILBORDER.AllowNone = True
                PromptSECTIONDETAILBORDER.Keywords.Add(TORTERIOTranslate.getStringTranslated("New"))
                PromptSECTIONDETAILBORDER.Keywords.Add(TORTERIOTranslate.getStringTranslated("Back"))
                PromptSECTIONDETAILBORDER.Keywords.Add(TORTERIOTranslate.getStringTranslated("eXit"))
                ' Loops until eXit, Cancel or any other non-OK and non-Keyword status. Each pass
                ' echoes the current list so the user sees the effect of the last step.
                While True
                    TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & TORTERIOTranslate.getStringTranslated("Currently selected ID's: ") & selectItemsMultiple & vbCrLf, True, False, True)
                    Dim res1 As Autodesk.AutoCAD.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(PromptSECTIONDETAILBORDER)
                    If res1 IsNot Nothing Then
                        If res1.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                            ' Picked borders append their DetailID. Duplicates are not filtered,
                            ' so picking the same border twice lists its ID twice.
                            Dim qDet As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.getCreateItem(res1.ObjectId)
                            If qDet IsNot Nothing AndAlso qDet.isValid Then
                                If selectItemsMultiple.Trim.Length = 0 Then
                                    selectItemsMultiple = qDet.DetailID
                                Else
                                    selectItemsMultiple = selectItemsMultiple & SepChar & qDet.DetailID
                                End If
                            Else
                                TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & TORTERIOTranslate.getStringTranslated("The selected block is not a SectionDetailBorder."), True, False, True)
                            End If
                        ElseIf res1.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Keyword Then
                            ' Keyword results are compared against the same translated strings
                            ' that were registered, so the branches stay consistent under
                            ' translation.
                            If res1.StringResult = TORTERIOTranslate.getStringTranslated("New") Then
                                selectItemsMultiple = ""
                            ElseIf res1.StringResult = TORTERIOTranslate.getStringTranslated("Back") Then
                                ' Back removes the last entry. For example, "A1,A2,A3" with ","
                                ' becomes "A1,A2", and a list with no separator becomes "".
                                ' Trailing separators are then stripped.
                                If selectItemsMultiple.Contains(SepChar) Then
                                    selectItemsMultiple = Left(selectItemsMultiple, selectItemsMultiple.LastIndexOf(SepChar))
                                Else
                                    selectItemsMultiple = ""
                                End If
                                While selectItemsMultiple.EndsWith(SepChar)
                                    selectItemsMultiple = Left(selectItemsMultiple, selectItemsMultiple.Length - 1)
                                End While
                            ElseIf res1.StringResult = TORTERIOTranslate.getStringTranslated("eXit") Then
                                Exit While
                            Else
                                If selectItemsMultiple.Trim.Length = 0 Then
                                    ' Any other keyword text is appended as if it were an ID,
                                    ' without checking that such a border exists.
                                    selectItemsMultiple = res1.StringResult
                                Else
                                    selectItemsMultiple = selectItemsMultiple & SepChar & res1.StringResult
                                End If
                            End If
                        ElseIf res1.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.Cancel Then
                            ' Cancel is remembered so that the list is still saved below but the
                            ' caller receives "".
                            ExitPressed = True
                            Exit While
                        Else
                            Exit While
                        End If
                    End If
                End While
            Catch ex As Exception
                System.Diagnostics.Debug.Print("")
            End Try
        End If
        'avoid space/repeating repeatingSEPCHAR
        While selectItemsMultiple.IndexOf(" " & SepChar) >= 0
            selectItemsMultiple = selectItemsMultiple.Replace(" " & SepChar, SepChar)
        End While
        While selectItemsMultiple.IndexOf(SepChar & " ") >= 0
            selectItemsMultiple = selectItemsMultiple.Replace(SepChar & " ", SepChar)
        End While
        While selectItemsMultiple.IndexOf(SepChar & SepChar) >= 0
            selectItemsMultiple = selectItemsMultiple.Replace(SepChar & SepChar, SepChar)
        End While
        While selectItemsMultiple.StartsWith(SepChar)
            selectItemsMultiple = Mid(selectItemsMultiple, 2)
        End While
        While selectItemsMultiple.EndsWith(SepChar)
            selectItemsMultiple = Left(selectItemsMultiple, selectItemsMultiple.Length - 1)
        End While
        ' The list is saved before the cancel check, so a cancelled session still keeps the list
        ' for the next call.
        My.Settings.PositionBlock_AlongPath_LastSelectedSDBIDs = selectItemsMultiple
        My.Settings.Save()
        If ExitPressed = True Then selectItemsMultiple = ""
        selectItemsMultiple = selectItemsMultiple.Trim
    End Function
#End Region

#Region "Graphics Related"
    ''' <summary>
    ''' Creates or refreshes the definition named getBlockName from copies of the detail, moved so the
    ''' border's insertion point becomes the definition's origin. Earlier content is replaced. Without
    ''' a transaction of the caller's, its own one is committed.
    ''' </summary>
    Friend Function getBlockTabRecFromSubEntities(Optional ByVal DocIsLocked As Boolean = False,
                                                  Optional ByVal TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing) As Autodesk.AutoCAD.DatabaseServices.ObjectId
        getBlockTabRecFromSubEntities = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
        If Me.isValid Then
            Dim AcadLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            ' A transaction passed in by the caller is neither committed nor disposed here; the
            ' caller keeps control of it.
            Dim ownTrAct As Boolean = TrAct Is Nothing
            Try
                ' The document is locked here unless the caller states it already holds a lock,
                ' because the block table and the definition are written.
                If DocIsLocked = False Then AcadLock = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LockDocument
                If ownTrAct Then TrAct = Me.Database.TransactionManager.StartTransaction
                ' The detail entities are gathered before the definition is touched, and the
                ' result is Nothing when nothing lies inside the border.
                Dim subEntIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Me.DetailSubEntities
                ' An existing definition with the generated name is opened for write so that its
                ' content can be replaced.
                Dim blDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, Me.Database, getBlockName, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                If blDef Is Nothing Then
                    blDef = New Autodesk.AutoCAD.DatabaseServices.BlockTableRecord
                    blDef.Name = getBlockName()
                    ' A new definition must be added to the block table and registered with the
                    ' transaction, or it would not persist on commit.
                    Dim bt As Autodesk.AutoCAD.DatabaseServices.BlockTable = TrAct.GetObject(Me.Database.BlockTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    bt.Add(blDef)
                    TrAct.AddNewlyCreatedDBObject(blDef, True)
                Else
                    ' Every entity already in an existing definition is erased, so the definition
                    ' mirrors only the current detail.
                    For Each oldID As Autodesk.AutoCAD.DatabaseServices.ObjectId In blDef
                        TrAct.GetObject(oldID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite).Erase()
                    Next
                End If
                If subEntIDs IsNot Nothing Then
                    Dim idMap As New Autodesk.AutoCAD.DatabaseServices.IdMapping
                    ' The detail entities are deep-cloned into the definition. The clones keep
                    ' their world positions, and idMap records the pairing from each original ID
                    ' to its clone.
                    Me.Database.DeepCloneObjects(subEntIDs, blDef.ObjectId, idMap, False)
                    ' The inverse of the border's transform maps world coordinates into the
                    ' border's own frame. For example, with an unrotated, unit-scale border
                    ' inserted at (100,50), a copy at (110,60) moves to (10,10).
                    Dim toOrigin As Autodesk.AutoCAD.Geometry.Matrix3d = Me.BlTransMat.Inverse
                    For Each subEntID As Autodesk.AutoCAD.DatabaseServices.ObjectId In subEntIDs
                        ' Each original ID is turned into its clone's ID through idMap, so only
                        ' the clones are moved and the original entities stay in place.
                        Dim copy As Autodesk.AutoCAD.DatabaseServices.Entity = TrAct.GetObject(idMap.Item(subEntID).Value, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                        copy.TransformBy(toOrigin)
                    Next
                End If
                ' The ObjectId is returned even when there was nothing to clone, which leaves an
                ' empty definition.
                getBlockTabRecFromSubEntities = blDef.ObjectId
                If ownTrAct Then TrAct.Commit()
            Catch ex As Exception
                Dim Msg As String = "Unknown error creating the block definition from the Detail-Border."
                TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(Msg), "TORTERIO.DraroVexDetailBorderBlock.getBlockTabRecFromSubEntities", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                ' On error the result is ObjectId.Null. An own transaction is then disposed
                ' without a commit, so its changes are rolled back.
                getBlockTabRecFromSubEntities = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
            Finally
                If ownTrAct AndAlso TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcadLock IsNot Nothing Then
                    AcadLock.Dispose()
                    AcadLock = Nothing
                End If
            End Try
        End If
    End Function
#End Region

#Region "private functions appToItem / Frees the ObjectId"
    ''' <summary>
    ''' Returns the cached wrapper when the reference is in the dictionary, or otherwise a new
    ''' wrapper that is not added to the cache. It returns Nothing for invalid or erased IDs and for
    ''' non-border blocks.
    ''' </summary>
    Friend Shared Function getCreateItem(ByRef BlRefID As Autodesk.AutoCAD.DatabaseServices.ObjectId) As DraroVexDetailBorderBlock
        getCreateItem = Nothing
        If BlRefID.IsValid AndAlso BlRefID.IsErased = False Then
            If DetailBorderBlocks IsNot Nothing AndAlso DetailBorderBlocks.ContainsKey(BlRefID) Then
                getCreateItem = DetailBorderBlocks(BlRefID)
            Else
                Dim qNew As New DraroVexDetailBorderBlock(BlRefID)
                If qNew.isValid Then
                    getCreateItem = qNew
                End If
            End If
        End If
    End Function
#End Region

#Region "new public functions needed for setting new ID's for manual created dtb (from autoprogram)"
    Friend Shared Function getNextID(ByRef AcadDocDB As Autodesk.AutoCAD.DatabaseServices.Database, ByRef TrAct As Autodesk.AutoCAD.DatabaseServices.Transaction) As String
        Dim HighestID As Integer = -1
        Dim ICount As Integer = -1

        ' Builds on the highest numeric suffix among the cached borders that carry the configured
        ' prefix.
        HighestID = findDetailBorderBlock_HighestID(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, TrAct, My.Settings.SectionDetailBorder_IDPrefix)
        ' The -1 returned when nothing matches becomes 0. For example, with prefix "D", no borders
        ' give "D0", while a highest ID of "D12" gives "D13".
        ICount = HighestID + 1
        Return My.Settings.SectionDetailBorder_IDPrefix & ICount.ToString
    End Function
#End Region
End Class
