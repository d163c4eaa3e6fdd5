' Finds where 3D solids held inside selected block references overlap and adds the overlap volumes
' to model space. SolidIntersections drives the run: getSubObjects explodes each selected insert,
' recursing into nested blocks, into AppSubEnt entries that each hold one support line and one
' solid. Every pair of entries is then tested: the line distance acts as a cheap prefilter before
' the solid interference check, and clones of each partner's solid are stored on both sides.
' createIntersectionSolid then unites an entry's partner clones and intersects its own solid with
' that union. Exploded copies and clones that never reach the database are disposed by myFinalize
' after the transaction ends; AppLineEnt and AppSolidEnt follow a similar pairwise scheme over
' shared static lists, for lines or solids alone.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Public Class DraroVexSolidTools

    ''' <summary>
    ''' Pairs the single support line and single solid exploded from one block reference with clones
    ''' of every solid found to interfere with it. The line and solid are exploded copies, not
    ''' database objects, so this entry owns them until createIntersectionSolid appends the solid or
    ''' myFinalize disposes them.
    ''' </summary>
    Private Class AppSubEnt
        ''' <summary>
        ''' Only used to identify the block by handle in the exception messages of the setters.
        ''' </summary>
        Private pBaseBlRefID As ObjectId
        Private pLineObj As Line = Nothing
        Private pSolidObj As Solid3d = Nothing
        ''' <summary>
        ''' Filled by testIntersection from either side of a pair; read by createIntersectionSolid
        ''' and disposed by myFinalize.
        ''' </summary>
        Private pSolidObjectsInterfering As New DBObjectCollection()

        Public Sub New(ByRef BlRefID As ObjectId)
            pBaseBlRefID = BlRefID
        End Sub

        ''' <summary>
        ''' Called for every collected entry after the transaction in SolidIntersections is
        ''' disposed, and in getSubObjects for entries rejected as incomplete.
        ''' </summary>
        Public Sub myFinalize()
            For fcnt As Integer = 0 To pSolidObjectsInterfering.Count - 1
                pSolidObjectsInterfering.Item(fcnt).Dispose()
            Next fcnt

            If pSolidObj IsNot Nothing Then pSolidObj.Dispose()
            If pLineObj IsNot Nothing Then pLineObj.Dispose()
        End Sub

        ''' <summary>
        ''' The exception is caught by the loop in getSubObjects, which then stops reading the
        ''' remaining exploded objects of that block.
        ''' </summary>
        Public Sub setLineEnt(ByRef LineObj As Line)
            If pLineObj Is Nothing Then
                pLineObj = LineObj
            Else
                ' The handle is shown in hexadecimal, so a handle value of 673 appears as "&h2A1".
                Throw New Exception("More than one LINE-object in Block (Handle = &h" & Hex(pBaseBlRefID.Handle.Value) & ")")
            End If
        End Sub

        Public Sub setSolidEnt(ByRef SolidObj As Solid3d)
            If pSolidObj Is Nothing Then
                pSolidObj = SolidObj
            Else
                Throw New Exception("More than one 3DSOLID-object in Block (Handle = &h" & Hex(pBaseBlRefID.Handle.Value) & ")")
            End If
        End Sub

        ''' <summary>
        ''' Only entries with both a line and a solid are added to the list that takes part in the
        ''' pair tests.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return pLineObj IsNot Nothing AndAlso pSolidObj IsNot Nothing
            End Get
        End Property

        Public Function testIntersection(ByRef SubEnt2 As AppSubEnt) As Boolean
            Dim SolidToBeCloned As Solid3d
            Dim SolidClone As Solid3d
            Dim IsIntersecting As Boolean = False

            ' The line distance is checked first because it is far cheaper than the solid
            ' interference test.
            If pLineObj.GetGeCurve.GetDistanceTo(SubEnt2.pLineObj.GetGeCurve) < My.Settings.DisplayResultIntersection_SupportLine_PreselectionDist Then

                If pSolidObj.CheckInterference(SubEnt2.pSolidObj) Then

                    ' Clones are stored rather than the partner's own solid, because
                    ' createIntersectionSolid changes both its union target and pSolidObj by
                    ' Boolean operations and would otherwise alter the partner's solid.
                    SolidToBeCloned = SubEnt2.pSolidObj
                    SolidClone = SolidToBeCloned.Clone()
                    pSolidObjectsInterfering.Add(SolidClone)

                    SolidToBeCloned = pSolidObj
                    SolidClone = SolidToBeCloned.Clone()
                    SubEnt2.pSolidObjectsInterfering.Add(SolidClone)

                    IsIntersecting = True
                End If
            End If
            Return IsIntersecting
        End Function

        ''' <summary>
        ''' Returns the part of this entry's solid that overlaps any partner: partner clones A, B
        ''' and C become A united with B and C, and this solid is then intersected with A. Returns 1
        ''' when that solid was appended to Space, and 0 when the entry had no partners.
        ''' </summary>
        Public Function createIntersectionSolid(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord,
                                                ByRef DestLayerID As ObjectId, DestMatName As String) As Integer
            Dim pCountCreatedObjects As Integer = 0
            Dim TargetSolid As Solid3d = Nothing

            If pSolidObjectsInterfering.Count > 0 Then
                TargetSolid = pSolidObjectsInterfering.Item(0)
                If TargetSolid.RecordHistory Then
                    TargetSolid.RecordHistory = False
                End If
            End If

            ' Index 0 is the union target, so uniting starts at index 1; with a single partner the
            ' loop is skipped and the clone is used as it is.
            If pSolidObjectsInterfering.Count > 1 Then
                For scnt As Integer = 1 To pSolidObjectsInterfering.Count - 1
                    Try
                        Dim TargetSolidSource As Solid3d = pSolidObjectsInterfering.Item(scnt)
                        If TargetSolidSource.RecordHistory Then
                            TargetSolidSource.RecordHistory = False
                        End If

                        ' dies ist die Vereinigungsmethode, die zuverlässig funktioniert
                        TargetSolid.BooleanOperation(BooleanOperationType.BoolUnite, TargetSolidSource)
                    Catch ex As Exception
                        ' A failed union is reported; that partner's overlap is then missing
                        ' from the result while the rest continues.
                        TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error running _UNION for 3D-Solids"), "TORTERIO.DraroVexSolidTools.createIntersectionSolid", ex,
                                                                 TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                    End Try
                Next scnt
            End If

            If TargetSolid IsNot Nothing Then
                If pSolidObj.RecordHistory Then
                    pSolidObj.RecordHistory = False
                End If
                ' The entry's own solid is modified in place and then handed to the database. The
                ' union target stays in pSolidObjectsInterfering until myFinalize.
                pSolidObj.BooleanOperation(BooleanOperationType.BoolIntersect, TargetSolid)
                pSolidObj.LayerId = DestLayerID
                ' An empty or whitespace-only material setting leaves the solid's material
                ' unchanged.
                If DestMatName.Trim.Length > 0 Then
                    pSolidObj.Material = DestMatName
                End If
                Space.AppendEntity(pSolidObj)
                TrAct.AddNewlyCreatedDBObject(pSolidObj, True)
                pCountCreatedObjects = 1
            End If

            Return pCountCreatedObjects
        End Function

    End Class


    ''' <summary>
    ''' Wraps one exploded line and collects clones of other lines closer than a given distance.
    ''' Instances live in a shared list that is filled by addObj and read by index through getObj.
    ''' </summary>
    Private Class AppLineEnt
        Private pFromBlRefID As ObjectId
        Private pLineObj As Line
        Private pPnt1 As Point3d
        Private pPnt2 As Point3d
        Private pLineVec As Vector3d
        Private pLineInterections As DBObjectCollection
        ''' <summary>
        ''' Shared by all instances and created on the first addObj call.
        ''' </summary>
        Private Shared pLineEntsList As List(Of AppLineEnt) = Nothing

        Public Sub New(ByRef BlRefID As ObjectId, ByRef LineObj As Line)
            pLineInterections = New DBObjectCollection()
            pFromBlRefID = BlRefID
            pLineObj = LineObj
            pPnt1 = LineObj.StartPoint
            pPnt2 = LineObj.EndPoint
            pLineVec = pPnt1.GetVectorTo(pPnt2)
        End Sub

        ''' <summary>
        ''' Symmetric: when the two line curves are closer than minDist, each side receives a clone
        ''' of the other's line.
        ''' </summary>
        Public Sub testIntersection(ByRef LineObj2 As AppLineEnt, minDist As Double)
            Dim pDist As Double = pLineObj.GetGeCurve.GetDistanceTo(LineObj2.pLineObj.GetGeCurve)

            If pDist < minDist Then
                pLineInterections.Add(LineObj2.pLineObj.Clone())
                LineObj2.pLineInterections.Add(pLineObj.Clone())
            Else

            End If
        End Sub

        ''' <summary>
        ''' A line that has close partners adds their clones on layer "_CALCRES". A line without
        ''' partners has its own object erased, if it is transaction-resident, and is then disposed.
        ''' </summary>
        Public Sub addResObjToModSp(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord)
            Dim cloneLine As Line
            If pLineInterections.Count > 0 Then
                For fcnt As Integer = 0 To pLineInterections.Count - 1
                    cloneLine = pLineInterections.Item(fcnt)
                    cloneLine.Layer = "_CALCRES"
                    Space.AppendEntity(cloneLine)
                    TrAct.AddNewlyCreatedDBObject(cloneLine, True)
                Next
            Else
                If pLineObj.IsTransactionResident Then pLineObj.Erase()
                pLineObj.Dispose()
            End If
        End Sub

        Public Shared Sub addObj(ByRef BlRefID As ObjectId, ByRef LineObj As Line)
            If pLineEntsList Is Nothing Then pLineEntsList = New List(Of AppLineEnt)
            pLineEntsList.Add(New AppLineEnt(BlRefID, LineObj))
        End Sub

        Public Shared Function getObj(Index As Integer) As AppLineEnt
            Dim pLineObj As AppLineEnt = Nothing
            ' An empty list or an index at or beyond the count yields Nothing instead of an
            ' exception.
            If pLineEntsList IsNot Nothing AndAlso Index < pLineEntsList.Count Then pLineObj = pLineEntsList.Item(Index)
            Return pLineObj
        End Function

        Public Shared ReadOnly Property LineEntCount As Integer
            Get
                Return IIf(pLineEntsList Is Nothing, 0, pLineEntsList.Count)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Solid-only counterpart of AppLineEnt. testIntersection stores the actual overlap volume on
    ''' both entities, and addResObjToModSp unites an entity's overlaps into one solid that is
    ''' appended to Space.
    ''' </summary>
    Private Class AppSolidEnt
        Private pFromBlRefID As ObjectId
        Private pSolidObj As Solid3d
        Private pSolidInterections As DBObjectCollection
        Private Shared pSolidEntsList As List(Of AppSolidEnt) = Nothing

        Public Sub New(ByRef BlRefID As ObjectId, ByRef SolidObj As Solid3d)
            pSolidInterections = New DBObjectCollection()
            pFromBlRefID = BlRefID
            pSolidObj = SolidObj
        End Sub

        Public ReadOnly Property SolidObj As Solid3d
            Get
                Return pSolidObj
            End Get
        End Property

        Public Sub testIntersection(ByRef SolObj2 As AppSolidEnt)
            ' Both solids are cloned so that the wrapped originals remain unchanged. The first
            ' clone becomes the overlap when one is found; the second is always disposed.
            Dim SolidClone1 As Solid3d = pSolidObj.Clone()
            Dim SolidClone2 As Solid3d = SolObj2.SolidObj.Clone()

            If SolidClone1.CheckInterference(SolidClone2) Then
                SolidClone1.BooleanOperation(BooleanOperationType.BoolIntersect, SolidClone2)
                pSolidInterections.Add(SolidClone1)
                ' The partner gets its own copy, so the two collections never share an object.
                SolObj2.pSolidInterections.Add(SolidClone1.Clone())
            Else
                SolidClone1.Dispose()
            End If
            SolidClone2.Dispose()

        End Sub

        Public Sub addResObjToModSp(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord)
            If pSolidInterections.Count > 0 Then
                ' The first overlap is the union target. Each later overlap is disposed after
                ' uniting, even when the union throws; three overlaps become one appended solid.
                Dim rSolid As Solid3d = pSolidInterections.Item(0)
                For fcnt As Integer = 1 To pSolidInterections.Count - 1
                    Dim cSolid As Solid3d = pSolidInterections.Item(fcnt)
                    Try
                        If Not rSolid.CheckInterference(cSolid) Then Debug.Print("XX")
                        rSolid.BooleanOperation(BooleanOperationType.BoolUnite, cSolid)
                    Catch ex As Exception
                        Debug.Print("Error: " & ex.Message & " / Interfere: " & rSolid.CheckInterference(cSolid).ToString)
                    End Try
                    cSolid.Dispose()
                Next
                Space.AppendEntity(rSolid)
                TrAct.AddNewlyCreatedDBObject(rSolid, True)
            End If
        End Sub

        Public Shared Sub addObj(ByRef BlRefID As ObjectId, ByRef SolidObj As Solid3d)
            If pSolidEntsList Is Nothing Then pSolidEntsList = New List(Of AppSolidEnt)
            pSolidEntsList.Add(New AppSolidEnt(BlRefID, SolidObj))
        End Sub

        Public Shared Function getObj(Index As Integer) As AppSolidEnt
            Dim pSolidObj As AppSolidEnt = Nothing
            If pSolidEntsList IsNot Nothing AndAlso Index < pSolidEntsList.Count Then pSolidObj = pSolidEntsList.Item(Index)
            Return pSolidObj
        End Function

        ''' <summary>
        ''' Disposes each wrapped solid that is not already disposed, then drops the list so the
        ''' next addObj starts a new one.
        ''' </summary>
        Public Shared Sub clearSolidEnts()
            If pSolidEntsList IsNot Nothing Then
                For Each fSol As AppSolidEnt In pSolidEntsList
                    If fSol.pSolidObj IsNot Nothing AndAlso Not fSol.pSolidObj.IsDisposed Then
                        fSol.pSolidObj.Dispose()
                    End If
                Next
                pSolidEntsList = Nothing
            End If
        End Sub

        Public Shared ReadOnly Property SolidEntCount As Integer
            Get
                Return IIf(pSolidEntsList Is Nothing, 0, pSolidEntsList.Count)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Runs in stages guarded by cont (selection, collection, pair tests, result layer, result
    ''' solids), so a stage that finds nothing stops the later ones. All work happens in one
    ''' transaction under a document lock. The commit at the end of the Try runs whether or not cont
    ''' is still True; an exception skips it.
    ''' </summary>
    Public Shared Sub SolidIntersections()
        Dim pDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim pDocLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing
        Dim pAppSubEntList As New List(Of AppSubEnt)
        Dim OpStartTime As Date = Now

        Try
            pDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            pDocLock = pDoc.LockDocument
            TrAct = pDoc.Database.TransactionManager.StartTransaction

            Dim pModSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, pDoc.Database, OpenMode.ForWrite)

            Dim cont As Boolean = True
            If cont Then

                ' The block name filter is prefix, wildcard, suffix; for example, prefix "P_" and
                ' suffix "_A" give "P_*_A".
                Dim lBlNames As String = My.Settings.DetailBlNameAUTO_Prefix & "*" & My.Settings.DetailBlNameAUTO_Suffix
                Dim pSelSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(pDoc.Editor, lBlNames, "*", True, True, vbCrLf & "Select objects to check for intersection: ")
                If pSelSet IsNot Nothing AndAlso pSelSet.Count > 0 Then
                    For Each pID As ObjectId In pSelSet.GetObjectIds
                        ' The DXF class name "INSERT" limits the processing to block references.
                        If pID.IsValid AndAlso Not pID.IsErased AndAlso pID.ObjectClass.DxfName = "INSERT" Then
                            Dim pBlRef As BlockReference = TrAct.GetObject(pID, OpenMode.ForRead)
                            getSubObjects(pBlRef, pAppSubEntList)
                        End If
                    Next
                Else
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("No objects selected, process cancelled."), True, False, True)
                    cont = False
                End If

            End If

            Dim pSubEntsFound As Integer = pAppSubEntList.Count
            ' cont also becomes False when the blocks were selected but none of them yielded both
            ' a line and a solid.
            If cont Then cont = pSubEntsFound > 0
            If cont Then
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("SubEnts found: ") & pSubEntsFound.ToString, True, False, True)
            Else
                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("No valid SubEnts found, process cancelled."), True, False, True)
            End If

            If cont Then
                cont = False
                ' The inner loop starts after fcnt, so each unordered pair is tested once: 4
                ' entries give 6 tests. cont becomes True if any pair intersects.
                For fcnt As Integer = 0 To pSubEntsFound - 1
                    Dim SubEnt1 As AppSubEnt = pAppSubEntList.Item(fcnt)
                    For ncnt As Integer = fcnt + 1 To pSubEntsFound - 1
                        Dim SubEnt2 As AppSubEnt = pAppSubEntList.Item(ncnt)

                        If SubEnt1.testIntersection(SubEnt2) Then
                            cont = True
                        End If

                    Next ncnt
                Next fcnt

                If Not cont Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("No Lines found with a distance < ") & My.Settings.DisplayResultIntersection_SupportLine_PreselectionDist.ToString & TORTERIOTranslate.getStringTranslated(", process cancelled."), True, False, True)
                End If

            End If

            Dim pDstLayerID As ObjectId = ObjectId.Null
            If cont Then
                Dim pDstLayerName As String = DraroVexTools.getLayernameCombined(My.Settings.DisplayResultIntersection_LAYNAME)
                pDstLayerID = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, pDoc.Database, pDstLayerName, My.Settings.DisplayResultIntersection_LAYCOLOR, -1, 0.0, "", True, True, 0S)
                ' The result solids are only created when createLayer returned a valid, non-erased
                ' layer.
                cont = pDstLayerID.IsValid AndAlso Not pDstLayerID.IsErased
            End If

            If cont Then
                Dim pCreatedEntCount As Integer = 0
                Dim pMaterialName As String = My.Settings.DisplayResultIntersection_MATNAME

                ' Each entry builds its own result, so two entries that overlap each other produce
                ' two solids and add 2 to the count.
                For fcnt As Integer = 0 To pSubEntsFound - 1
                    Dim fSubEnt As AppSubEnt = pAppSubEntList.Item(fcnt)
                    pCreatedEntCount += fSubEnt.createIntersectionSolid(TrAct, pModSpace, pDstLayerID, pMaterialName)
                Next

                TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Number of intersecting objects found: " & pCreatedEntCount.ToString, True, False, True)

            End If

            TrAct.Commit()
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error occured while searching for intersecting 3D-Solids."),
                                             "TORTERIO.DraroVexSolidTools.SolidIntersections03", ex.Message,
                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose() : TrAct = Nothing
            End If
            If pDocLock IsNot Nothing Then
                pDocLock.Dispose() : pDocLock = Nothing
            End If
        End Try

        ' remove SolidCopies that still exist outside the transaction
        Try
            ' This runs even after an exception in the block above, because the Finally block only
            ' disposes the transaction and the lock.
            For fcnt As Integer = 0 To pAppSubEntList.Count - 1
                pAppSubEntList.Item(fcnt).myFinalize()
            Next fcnt
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error occured while clearing memory allocation."),
                                             "TORTERIO.DraroVexSolidTools.SolidIntersections03", ex.Message,
                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
        End Try


        ' The elapsed time of the whole command goes to the debug output only.
        Debug.Print((Now - OpStartTime).ToString)

        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
    End Sub

    ''' <summary>
    ''' Explodes a block reference recursively and adds each Solid3d found at any nesting depth to
    ''' DestColl. Nested references are disposed after their recursion and other objects at once, so
    ''' the caller owns only the solids. A failed explode is only printed; DestColl keeps whatever
    ''' was added before.
    ''' </summary>
    Private Shared Sub getSolidObjects(ByRef BlRef As BlockReference, ByRef DestColl As DBObjectCollection)
        Dim ExplodedObjects As DBObjectCollection
        Dim Obj As DBObject
        Dim pBlockObj As BlockReference

        If BlRef IsNot Nothing Then
            ExplodedObjects = New DBObjectCollection()
            Try
                BlRef.Explode(ExplodedObjects)

                For Each Obj In ExplodedObjects
                    If Obj.GetType.Equals(GetType(Solid3d)) Then
                        ' 3DSOLID found
                        DestColl.Add(Obj)
                    ElseIf Obj.GetType.Equals(GetType(BlockReference)) Then
                        pBlockObj = Obj
                        getSolidObjects(pBlockObj, DestColl)
                        Obj.Dispose()
                    Else
                        Obj.Dispose()
                    End If
                Next
            Catch ex As Exception
                Debug.Print("Explode failed: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Same recursion as getSolidObjects, but it keeps only lines on one fixed layer, compared in
    ''' upper case so that case does not matter.
    ''' </summary>
    Private Shared Sub getLineObjects(ByRef BlRef As BlockReference, ByRef DestColl As DBObjectCollection)
        Dim ExplodedObjects As DBObjectCollection
        Dim Obj As DBObject
        Dim pBlockObj As BlockReference

        If BlRef IsNot Nothing Then
            ExplodedObjects = New DBObjectCollection()
            Try
                BlRef.Explode(ExplodedObjects)

                For Each Obj In ExplodedObjects
                    If Obj.GetType.Equals(GetType(Line)) Then
                        ' LINE found
                        If CType(Obj, Line).Layer.ToUpper = "ANKERBEREICH" Then DestColl.Add(Obj) Else Obj.Dispose()
                    ElseIf Obj.GetType.Equals(GetType(BlockReference)) Then
                        pBlockObj = Obj
                        getLineObjects(pBlockObj, DestColl)
                        Obj.Dispose()
                    Else
                        Obj.Dispose()
                    End If
                Next
            Catch ex As Exception
                Debug.Print("Explode failed: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Turns one block reference into an AppSubEnt. A nested block reference recurses into its own
    ''' AppSubEnt entry rather than adding to its parent. For example, an outer block with a line, a
    ''' solid and a nested block that has its own line and solid yields two entries.
    ''' </summary>
    Private Shared Sub getSubObjects(ByRef BlRef As BlockReference, ByRef DestColl As List(Of AppSubEnt))
        Dim ExplodedObjects As DBObjectCollection
        Dim Obj As DBObject
        ' Application objects
        Dim pAppSubEnt As AppSubEnt
        Dim pBlockObj As BlockReference

        If BlRef IsNot Nothing Then
            ExplodedObjects = New DBObjectCollection()
            pAppSubEnt = New AppSubEnt(BlRef.ObjectId)
            Dim ExplodeOK As Boolean = True
            If ExplodeOK Then
                Try
                    ' When the explode fails, this block adds nothing to DestColl and its entry
                    ' holds no objects.
                    BlRef.Explode(ExplodedObjects)
                Catch ex As Exception
                    Debug.Print("Explode failed: " & ex.Message)
                    ExplodeOK = False
                End Try
            End If

            If ExplodeOK Then
                ' Both sides of the comparison are in upper case, so the layer name match ignores
                ' case.
                Dim pLayer As String = DraroVexTools.getLayernameCombined(My.Settings.DisplayResultIntersection_SupportLine_LAYNAME).ToUpper

                Try
                    For Each Obj In ExplodedObjects
                        If Obj.GetType.Equals(GetType(Line)) Then
                            ' LINE found
                            If CType(Obj, Line).Layer.ToUpper = pLayer Then pAppSubEnt.setLineEnt(Obj) Else Obj.Dispose()
                        ElseIf Obj.GetType.Equals(GetType(Solid3d)) Then
                            ' 3DSOLID found
                            pAppSubEnt.setSolidEnt(Obj)
                        ElseIf Obj.GetType.Equals(GetType(BlockReference)) Then
                            pBlockObj = Obj
                            getSubObjects(pBlockObj, DestColl)
                            Obj.Dispose()
                        Else
                            Obj.Dispose()
                        End If
                    Next
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error getting SubEnts: ") & ex.Message, "TORTERIO.DraroVexSolidTools.getSubObjects", ex,
                                                             TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                End Try

                If pAppSubEnt.IsValid Then
                    DestColl.Add(pAppSubEnt)
                Else
                    ' An incomplete entry disposes whatever line or solid it did receive.
                    pAppSubEnt.myFinalize()
                End If
            End If
        End If
    End Sub


End Class
