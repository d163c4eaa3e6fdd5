' Supplies shared AutoCAD helpers: picking a block reference with a required name, reading a
' distance along a curve from a pick or keyword, running COPY or -INSERT while collecting the
' objects they append, building layer names from the settings prefix and suffix, and fetching the
' last entity. CommandCOPY and CommandINSERT share pObjectsCreated and pObjectsCreated_BlockName
' with the ObjectAppended handler. Each call resets both fields, attaches the handler just before
' running the command and detaches it in Finally, so the handler records only during that command.
' The interactive helpers catch their own exceptions and report them through the messaging class.
' They then return a fallback result: ObjectId.Null, -1 or Nothing.
Imports Autodesk.AutoCAD
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

'########################################################################################################################
Public Class DraroVexTools

#Region "Constants"

    ''' <summary>
    ''' Characters rejected in layer names; containsInvalidLayerCharacters tests for any of them and
    ''' getFullLayerName replaces each one with "_", which is not in the list.
    ''' </summary>
    Friend Shared pNotAllowedLayerChars() As Char = {"<", ">", "/", "\", ",", ":", ";", "?", "*", "|", "=", "‘", """"}

#End Region


#Region "Methods"

#Region "Selection"

    ''' <summary>
    ''' Returns the ObjectId of a picked block reference only when its block name equals BlockName
    ''' ignoring case. A wrong name prints the rejection message and prompts again. Enter, cancel or
    ''' an exception leave ObjectId.Null.
    ''' </summary>
    Friend Shared Function selectBlockByUser(ByVal BlockName As String, ByVal SelectionMessage As String, _
                                            ByVal SelRejectMsg_NOBLOCK As String, ByVal SelRejectMsg_INCORRECTBLOCKNAME As String, _
                                            ByVal showErrAsCritical As Boolean) As ObjectId

        Dim RetBID As ObjectId = ObjectId.Null
        Dim TrAct As Transaction = Nothing

        Try

            ' One read transaction serves every pass of the selection loop and is disposed in
            ' Finally without a commit, so nothing is written to the drawing.
            TrAct = TORTERIOAcConn.AcadDocument_Current.TransactionManager.StartTransaction()

            Dim SelectionObj_Options As New PromptEntityOptions(TORTERIOTranslate.getStringTranslated(SelectionMessage))
            SelectionObj_Options.SetRejectMessage(vbCrLf & TORTERIOTranslate.getStringTranslated(SelRejectMsg_NOBLOCK))
            ' With exact match set to True, only BlockReference itself is accepted; the editor
            ' refuses other entities with the reject message before control returns here.
            SelectionObj_Options.AddAllowedClass(GetType(BlockReference), True)
            ' Pressing Enter ends the prompt with status None, which skips every branch below,
            ' leaves RetBID Null and ends the loop.
            SelectionObj_Options.AllowNone = True
            SelectionObj_Options.AllowObjectOnLockedLayer = True

            'selection with retry-loop
            Dim contSelect As Boolean = False
            Do Until contSelect
                ' Every pass starts as the last one; only the wrong-name branch resets contSelect
                ' and causes another prompt.
                contSelect = True
                Dim SelectionRes_SelObj As PromptEntityResult = TORTERIOAcConn.AcadDocEditor_Current.GetEntity(SelectionObj_Options)

                If SelectionRes_SelObj IsNot Nothing Then

                    If SelectionRes_SelObj.Status = PromptStatus.OK Then
                        If SelectionRes_SelObj.ObjectId.IsValid Then

                            If TrAct Is Nothing Then
                                TrAct = TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.StartTransaction()
                            End If

                            Dim blRef_Selected As BlockReference = TryCast(TrAct.GetObject(SelectionRes_SelObj.ObjectId, OpenMode.ForRead), BlockReference)

                            If blRef_Selected IsNot Nothing Then

                                Dim blName_Selected As String = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TrAct, blRef_Selected, blRef_Selected.IsDynamicBlock)

                                ' The comparison is case-insensitive, so a requested "Pipe"
                                ' accepts a block named "PIPE".
                                If blName_Selected.ToUpper = BlockName.ToUpper Then
                                    RetBID = blRef_Selected.ObjectId
                                Else
                                    TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated(SelRejectMsg_INCORRECTBLOCKNAME), True, False, True)
                                    contSelect = False
                                End If

                            End If

                        End If
                    End If

                End If
            Loop

        Catch ex As Exception
            ' The flag changes only the severity of the logged message; in both cases the
            ' exception is swallowed and ObjectId.Null is returned.
            If showErrAsCritical = True Then
                Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error selecting block."), "TORTERIO.DraroVexTools.selectBlockByUser", _
                                                     ex, TORTERIOMessaging.MsgTypes.CriticalError, False)
            Else
                Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error selecting block."), "TORTERIO.DraroVexTools.selectBlockByUser", _
                                                     ex, TORTERIOMessaging.MsgTypes.Error_Normal, False)
            End If
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try

        Return RetBID

    End Function

    '-----------------------------------------------------------------------------------------------------
    Friend Shared Function getDistOnCurve(ByRef CurveID As ObjectId, ByVal DefaultValue As Double, ByVal MsgStr As String, _
                                          ByVal ShowStartPntOpt As Boolean, ByVal ShowEndPntOpt As Boolean, _
                                          ByVal showErrAsCritical As Boolean) As Double
        ' -1 is the result when the curve can't be opened, the pick returns another status, or
        ' manual input is cancelled; every accepted result is >= 0.
        Dim retDist As Double = -1
        Dim OSMODE_orig As Integer = -1
        Dim tr As Transaction = Nothing
        Dim LineCurve As Curve = Nothing

        ' Keywords offered: Startpoint and Endpoint when requested, Manual-input always, and the
        ' default value when one is given.
        Dim SelectionObj_Options As New PromptPointOptions(MsgStr)
        If ShowStartPntOpt = True Then
            SelectionObj_Options.Keywords.Add(TORTERIOTranslate.getStringTranslated("Startpoint"))
        End If
        If ShowEndPntOpt = True Then
            SelectionObj_Options.Keywords.Add(TORTERIOTranslate.getStringTranslated("Endpoint"))
        End If
        SelectionObj_Options.Keywords.Add(TORTERIOTranslate.getStringTranslated("Manual-input"))
        ' The default is offered only when it is >= 0. It becomes a keyword with up to four
        ' decimals, so 3.14159265 shows as "3.1416", and Enter returns status None, which is then
        ' read as DefaultValue.
        If DefaultValue >= 0 Then
            SelectionObj_Options.AllowNone = True
            SelectionObj_Options.Keywords.Add(Format(DefaultValue, "0.####"))
            SelectionObj_Options.Keywords.Default = Format(DefaultValue, "0.####")
        Else
            SelectionObj_Options.AllowNone = False
        End If
        SelectionObj_Options.AppendKeywordsToMessage = True


        Try

            tr = TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.StartTransaction()

            '------- Get Curve to measure on ------------------------
            LineCurve = TryCast(tr.GetObject(CurveID, OpenMode.ForRead), Curve)
            ' The curve stays highlighted during the prompts so the user sees what is measured;
            ' Finally removes the highlight.
            If LineCurve IsNot Nothing Then
                LineCurve.Highlight()

                ' The current object snap mode is saved and replaced by 513 for the pick. Finally
                ' restores it only when OSMODE_orig is no longer -1, meaning it was actually read.
                OSMODE_orig = Val(Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("OSMODE"))
                Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", 513)

                Dim RetPoint As PromptPointResult = TORTERIOAcConn.AcadDocEditor_Current.GetPoint(SelectionObj_Options)
                If RetPoint IsNot Nothing Then
                    If RetPoint.Status = PromptStatus.Keyword Then
                        If RetPoint.StringResult = TORTERIOTranslate.getStringTranslated("Startpoint") Then
                            retDist = 0
                        ElseIf RetPoint.StringResult = TORTERIOTranslate.getStringTranslated("Endpoint") Then
                            ' The distance at EndParam is the full curve length.
                            retDist = LineCurve.GetDistanceAtParameter(LineCurve.EndParam)
                        ElseIf RetPoint.StringResult = Format(DefaultValue, "0.####") Then
                            retDist = DefaultValue
                        ElseIf RetPoint.StringResult = TORTERIOTranslate.getStringTranslated("Manual-input") Then
                            Dim SelectionObj_Options2 As New PromptDoubleOptions(TORTERIOTranslate.getStringTranslated("Distance on alignment: "))
                            ' Negative entries are refused by the prompt itself. Values above the
                            ' curve length are refused below with the limit printed, and the
                            ' prompt repeats. A status other than OK, such as cancel, leaves the
                            ' loop with retDist still -1.
                            SelectionObj_Options2.AllowNegative = False
                            SelectionObj_Options2.AllowNone = False
                            Do
                                Dim RetDist2 As PromptDoubleResult = TORTERIOAcConn.AcadDocEditor_Current.GetDouble(SelectionObj_Options2)
                                If RetDist2 IsNot Nothing Then
                                    If RetDist2.Status = PromptStatus.OK Then
                                        If RetDist2.Value <= LineCurve.GetDistanceAtParameter(LineCurve.EndParam) Then
                                            retDist = RetDist2.Value
                                            Exit Do
                                        Else
                                            TORTERIOAcConn.AcSendMessage(vbCrLf & TORTERIOTranslate.getStringTranslated("Value has to be <= length of curve ") & _
                                                                          "(" & Format(LineCurve.GetDistanceAtParameter(LineCurve.EndParam), "#.##") & ")", _
                                                                          True, False, True)
                                        End If
                                    Else
                                        Exit Do
                                    End If
                                End If
                            Loop
                        End If
                    ElseIf RetPoint.Status = PromptStatus.None Then
                        retDist = DefaultValue
                    ElseIf RetPoint.Status = PromptStatus.OK Then
                        ' A pick off the curve is projected to the nearest point on it without
                        ' extending the curve, and the distance from the curve start to that point
                        ' is returned.
                        Dim ptOnCurve As Point3d = LineCurve.GetClosestPointTo(RetPoint.Value, False)
                        retDist = LineCurve.GetDistAtPoint(ptOnCurve)
                    End If
                End If
            End If

        Catch ex As Exception
            If showErrAsCritical = True Then
                Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error getting point on curve or dist along curve."), "TORTERIO.DraroVexTools.getPositionOnCurve", _
                                                     ex, TORTERIOMessaging.MsgTypes.CriticalError, False)
            Else
                Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error getting point on curve or dist along curve."), "TORTERIO.DraroVexTools.getPositionOnCurve", _
                                                     ex, TORTERIOMessaging.MsgTypes.Error_Normal, False)
            End If
        Finally
            If LineCurve IsNot Nothing Then
                LineCurve.Unhighlight()
                LineCurve.Dispose()
                LineCurve = Nothing
            End If
            If tr IsNot Nothing Then
                tr.Dispose()
                tr = Nothing
            End If
            If OSMODE_orig <> -1 Then Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("OSMODE", OSMODE_orig)

        End Try

        Return retDist

    End Function


#End Region

#Region "Commands"

    'Copy-Command report
    Private Shared pObjectsCreated As ObjectIdCollection = Nothing
    ''' <summary>
    ''' When empty, every appended object is recorded. When set, only block references with that
    ''' name are recorded, ignoring case. Both fields are reset at the start of each CommandCOPY or
    ''' CommandINSERT call.
    ''' </summary>
    Private Shared pObjectsCreated_BlockName As String = ""

    ''' <summary>
    ''' General function to run the COPY command and have all created objects logged.
    ''' </summary>
    Public Shared Function CommandCOPY(ByVal ObjIDs As ObjectId()) As ObjectIdCollection

        Dim retOIDs As ObjectIdCollection = Nothing

        ' The given ids become the selection set handed to COPY as the objects to copy.
        Dim selSet As SelectionSet = SelectionSet.FromObjectIds(ObjIDs)
        Dim EnableEventMonitoring_For_ObjectAppended As Boolean = False

        Try

            ' The previous result collection is disposed here. A collection returned by an earlier
            ' call is therefore invalid once CommandCOPY or CommandINSERT runs again.
            If pObjectsCreated IsNot Nothing Then
                pObjectsCreated.Dispose()
            End If
            pObjectsCreated = New ObjectIdCollection
            pObjectsCreated_BlockName = ""

            AddHandler TORTERIOAcConn.AcadDocDatabase_Current.ObjectAppended, AddressOf CommandXXXX_ObjectsCreated
            ' The flag is set only after AddHandler succeeds, so Finally removes only a handler
            ' that was actually added.
            EnableEventMonitoring_For_ObjectAppended = True

            'Run Command
            TORTERIOAcConn.AcadDocEditor_Current.Command("_COPY", selSet, "", "\", "\")

            ' In the command call, "" ends object selection and each "\" pauses for a user pick of
            ' the base point and the destination. The returned collection is the shared field
            ' itself, holding every object appended during the copy.
            retOIDs = pObjectsCreated

        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during copying objects."), "TORTERIO.DraroVexLoad.DraroVexCommands.CommandCOPY", ex, TORTERIOMessaging.MsgTypes.Error_Normal, False)
        Finally
            If EnableEventMonitoring_For_ObjectAppended = True Then
                RemoveHandler TORTERIOAcConn.AcadDocDatabase_Current.ObjectAppended, AddressOf CommandXXXX_ObjectsCreated
            End If
            If selSet IsNot Nothing Then
                selSet.Dispose()
                selSet = Nothing
            End If
        End Try

        Return retOIDs

    End Function

    ''' <summary>
    ''' Inserts BlName at a point picked by the user, with the given scale and rotation. ATTREQ is
    ''' set to AttReq for the duration. Only appended block references named BlName are returned;
    ''' failure or cancel returns Nothing.
    ''' </summary>
    Public Shared Function CommandINSERT(ByVal BlName As String, ByVal Scale As Double, ByVal Rot As Double, ByVal AttReq As Integer) As ObjectIdCollection

        Dim retOIDs As ObjectIdCollection = Nothing
        Dim AttReq_Orig As Integer = -1
        Dim EnableEventMonitoring_For_ObjectAppended As Boolean = False

        Try

            ' ATTREQ is read before it is changed. Finally restores it only when AttReq_Orig is no
            ' longer -1, so a failed read does not overwrite it.
            AttReq_Orig = Autodesk.AutoCAD.ApplicationServices.Core.Application.GetSystemVariable("ATTREQ")
            Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("ATTREQ", AttReq) 'To disable standard Attribution-Dialog

            If pObjectsCreated IsNot Nothing Then
                pObjectsCreated.Dispose()
            End If
            pObjectsCreated = New ObjectIdCollection
            pObjectsCreated_BlockName = BlName

            AddHandler TORTERIOAcConn.AcadDocDatabase_Current.ObjectAppended, AddressOf CommandXXXX_ObjectsCreated
            EnableEventMonitoring_For_ObjectAppended = True

            'Run Command
            TORTERIOAcConn.AcadDocEditor_Current.Command("_-INSERT", BlName, "\", Scale, Rot)

            retOIDs = pObjectsCreated

        Catch ex As Exception
            ' A user cancel arrives as an exception with message "EUSERBREAK" and is logged as a
            ' normal error and echoed to the command line. Any other failure is logged as
            ' critical.
            If ex.Message.ToUpper = "EUSERBREAK" Then
                Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("User-Break during Block-Insertion"), "TORTERIO.DraroVexTools.CommandINSERT", _
                    ex, TORTERIOMessaging.MsgTypes.Error_Normal, False)
                Call TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("User-Break during Block-Insertion"), True, False, True)
            Else
                Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during Block-Insertion"), "TORTERIO.DraroVexTools.CommandINSERT", _
                                              ex, TORTERIOMessaging.MsgTypes.CriticalError, False)
            End If
        Finally
            If EnableEventMonitoring_For_ObjectAppended = True Then
                RemoveHandler TORTERIOAcConn.AcadDocDatabase_Current.ObjectAppended, AddressOf CommandXXXX_ObjectsCreated
            End If
            If AttReq_Orig <> -1 Then Autodesk.AutoCAD.ApplicationServices.Core.Application.SetSystemVariable("ATTREQ", AttReq_Orig)

        End Try

        Return retOIDs

    End Function

    ''' <summary>
    ''' Records each appended object once. With a block-name filter set, a block reference named
    ''' "valve" passes the filter "VALVE", while other entity types and other names are skipped.
    ''' </summary>
    Private Shared Sub CommandXXXX_ObjectsCreated(ByVal sender As Object, e As ObjectEventArgs)

        If pObjectsCreated.Contains(e.DBObject.ObjectId) = False Then
            If pObjectsCreated_BlockName.Trim.Length = 0 Then
                pObjectsCreated.Add(e.DBObject.ObjectId)
            Else
                Dim blRef As BlockReference = TryCast(e.DBObject, BlockReference)
                If blRef IsNot Nothing Then
                    If blRef.Name.ToUpper = pObjectsCreated_BlockName.ToUpper Then
                        pObjectsCreated.Add(e.DBObject.ObjectId)
                    End If
                End If
            End If
        End If

    End Sub

#End Region

#Region "Layers"
    ''' <summary>
    ''' Joins the trimmed prefix, name and suffix, then trims the result again. Each pass finds the
    ''' first forbidden character and replaces all its occurrences with "_". Example: "X-" &amp;
    ''' "a/b:c" &amp; "-1" gives "X-a/b:c-1", then "X-a_b:c-1", then "X-a_b_c-1".
    ''' </summary>
    Friend Shared Function getFullLayerName(ByVal DetailLayerName As String) As String

        Dim LayerName_Full As String = Trim(My.Settings.AppGlobal_LAYNAME_PREFIX.Trim & DetailLayerName.Trim & My.Settings.AppGlobal_LAYNAME_SUFFIX.Trim)
        Do While DraroVexTools.containsInvalidLayerCharacters(LayerName_Full)
            Dim pos_invalidChar As Integer = LayerName_Full.IndexOfAny(pNotAllowedLayerChars)
            Dim invalidChar As String = Mid(LayerName_Full, pos_invalidChar + 1, 1)
            LayerName_Full = LayerName_Full.Replace(invalidChar, "_")
        Loop        'Clean layername from invalid characters

        Return LayerName_Full

    End Function
    ''' <summary>
    ''' True as soon as any character from pNotAllowedLayerChars occurs in the name.
    ''' </summary>
    Friend Shared Function containsInvalidLayerCharacters(ByVal LayerName As String) As Boolean

        Dim retBool As Boolean = False
        If LayerName.IndexOfAny(pNotAllowedLayerChars) >= 0 Then retBool = True
        Return retBool

    End Function
    ''' <summary>
    ''' Passes the combined name from getLayernameCombined, which is neither cleaned of forbidden
    ''' characters nor trimmed at prefix or suffix, unlike getFullLayerName.
    ''' </summary>
    Friend Shared Function createLayer(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal MidLayerName As String) As ObjectId
        Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, getLayernameCombined(MidLayerName), 7, -1, 0, "", True, True, 0)
    End Function

    ''' <summary>
    ''' Only the middle part is trimmed; the prefix and suffix are used exactly as stored in the
    ''' settings.
    ''' </summary>
    Friend Shared Function getLayernameCombined(ByVal MidLayerName As String) As String
        Return My.Settings.AppGlobal_LAYNAME_PREFIX & MidLayerName.Trim & My.Settings.AppGlobal_LAYNAME_SUFFIX
    End Function

#End Region

#Region "Entities"

    ''' <summary>
    ''' Returns the first id from the editor's last-object selection. When the selection fails or is
    ''' empty, or an exception is logged, ObjectId.Null is returned.
    ''' </summary>
    Friend Shared Function getEntLast() As ObjectId

        Dim retID As ObjectId = ObjectId.Null

        Try

            Dim selRes As PromptSelectionResult = TORTERIOAcConn.AcadDocEditor_Current.SelectLast()
            If (selRes IsNot Nothing) AndAlso (selRes.Status = PromptStatus.OK) AndAlso (selRes.Value IsNot Nothing) Then
                If selRes.Value.Count > 0 Then
                    retID = selRes.Value(0).ObjectId
                End If
            End If
        Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error getting last object."), "TORTERIO.DraroVexLoad.DraroVexCommands.getEntLast", _
                                         ex, TORTERIOMessaging.MsgTypes.Error_Normal, False)
        End Try

        Return retID

    End Function

#End Region

#End Region


End Class
'########################################################################################################################
