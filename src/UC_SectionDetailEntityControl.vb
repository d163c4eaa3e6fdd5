Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' A docked panel whose buttons queue drawing commands through sendCommand. Rotation of a selected
''' Position block is done directly in this control.
''' </summary>
Public Class UC_SectionDetailEntityControl

    '-----------------------------------------
    ' Variables
    '-----------------------------------------
    Dim pIsCommandActive As Boolean = False
    ''' <summary>
    ''' This is set by the SEL button and is used by every rotate click until another block is
    ''' selected. While it is still Null, rotation only reports that no valid block is selected.
    ''' </summary>
    Dim pSelectedObjID As ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null

    '---------------------------------------------------------------------------------------------
    ' USER-CONTROL-MAIN-TASKS
    '---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Load/Initialize: User-Control
    ''' </summary><remarks></remarks>
    Private Sub UC_SectionDetailEntityControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '----------------------------------------------------
        ' Init values
        TXT_DeltaAngle.Text = Format(My.Settings.FORM_DeltaAng, "#0.00").Replace(",", ".")

    End Sub

    ''' <summary>
    ''' This returns True while the flag is set or AutoCAD has a command running. With no active
    ''' document it returns False and logs a message.
    ''' </summary>
    Private Function isCommandActive() As Boolean
        ' Initialize
        Const moduleName As String = "UC_SectionDetailEntityControl.isCommandActive" '<not translated>
        ' ----------------
        ' CHECK existing command

        Dim retBool As Boolean = False
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Try
            ' Get the Document-object of the active drawing window
            doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing AndAlso doc.Editor IsNot Nothing Then
                retBool = pIsCommandActive OrElse (doc.CommandInProgress.Trim.Length <> 0)
            Else
                Dim msg As String = "No current Document or Editor to start command."
                TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg), moduleName)
            End If
        Catch ex As Exception
            Dim msg As String = "Unknown error while sending command."
            TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg), moduleName, ex)
        End Try
        Return retBool

    End Function

    ''' <summary>
    ''' This queues a command string only when no other command is running. Otherwise it prints a
    ''' notice on the command line. Callers end the string with vbCr so the command runs instead of
    ''' waiting at the prompt.
    ''' </summary>
    Private Function sendCommand(CmdStr As String) As Boolean
        ' Initialize
        Const moduleName As String = "UC_SectionDetailEntityControl.sendCommand" '<not translated>
        ' ----------------
        ' SEND COMMAND:
        Dim retBool As Boolean = False
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Try
            ' Get the Document-object of the active drawing window
            doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            ' There must be an active drawing with an Editor to receive the string.
            If doc IsNot Nothing AndAlso doc.Editor IsNot Nothing Then
                ' check command
                If doc.CommandInProgress.Trim.Length = 0 Then
                    ' if no active command, start it
                    doc.SendStringToExecute(CmdStr, True, False, False)
                    ' send command prompt
                    TORTERIOAcConn.AcSendCommandPrompt()
                Else
                    Dim msg As String = "A Command is already active."
                    TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated(msg), True)
                End If
            Else
                Dim msg As String = "No current Document or Editor to start command."
                TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg), moduleName)
            End If
        Catch ex As Exception
            Dim msg As String = "Unknown error while sending command."
            TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg), moduleName, ex)
        End Try
        Return retBool

    End Function

#Region "SECTION POSITION AND SECTION DETAIL BORDER"


    ''' <summary>
    ''' Insert command for SectionDetail
    ''' </summary><remarks></remarks>
    Private Sub TSTRIP_SDB_Insert_Click(sender As Object, e As EventArgs) Handles TSTRIP_SDB_Insert.Click
        '----------------------------------------------------
        ' set new command and run
        sendCommand("DraroVex_CreateSectionDetailBorder" & vbCr)
    End Sub

    Private Sub TSTRIP_SDB_Copy_Click(sender As Object, e As EventArgs) Handles TSTRIP_SDB_Copy.Click
        '----------------------------------------------------
        ' copy an existing SectionDetail
        '----------------------------------------------------
        ' set new command and run
        sendCommand("DraroVex_CopySectionDetailBorder" & vbCr)
    End Sub

    Private Sub TSTRIP_SDB_CreateNewFromPosition_Click(sender As Object, e As EventArgs) Handles TSTRIP_SDB_CreateNewFromPosition.Click
        '----------------------------------------------------
        ' create SectionDetail-Border for a single Position-block
        '----------------------------------------------------
        ' set new command and run
        sendCommand("DraroVex_CopySectionDetailBorderForPosition" & vbCr)
    End Sub

    Private Sub TSTRIP_SP_Insert_Click(sender As Object, e As EventArgs) Handles TSTRIP_SP_Insert.Click
        '----------------------------------------------------
        ' set new command and run
        sendCommand("DraroVex_CreatePosition" & vbCr)
    End Sub

    Private Sub TSTRIP_SP_Copy_Click(sender As Object, e As EventArgs) Handles TSTRIP_SP_Copy.Click
        '----------------------------------------------------
        ' copy an existing PositionBlock
        '----------------------------------------------------
        ' set new command and run
        sendCommand("DraroVex_CopyPosition" & vbCr)
    End Sub

    Private Sub TSTRIP_SP_Alignment_Click(sender As Object, e As EventArgs) Handles TSTRIP_SP_Alignment.Click
        '----------------------------------------------------
        ' copy single Position-block along alignment
        '----------------------------------------------------
        ' set new command and run
        sendCommand("DraroVex_CreatePositionAlongAlignment" & vbCr)
    End Sub

    Private Sub TSTRIP_SP_RenumberStationID_Click(sender As Object, e As EventArgs) Handles TSTRIP_SP_RenumberStationID.Click
        '----------------------------------------------------
        ' renumber Position-blocks for Station-ID
        '----------------------------------------------------
        ' set new command and run
        sendCommand("DraroVex_RenumberPositionIDs" & vbCr)
    End Sub

#End Region

#Region "SECTION POSITION: ITEM ROTATION"

    Private Sub CMD_ItemSelect_Click(sender As Object, e As EventArgs) Handles CMD_ItemSelect.Click
        '----------------------------------------------------
        ' Position-Block Edit: Select Block
        '----------------------------------------------------

        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        ' This transaction is only used to read during selection. Nothing is written, so it is
        ' disposed without Commit.
        Dim tr As Transaction = Nothing
        Try
            ' Get the Document-object from the AutoCAD MdiActiveDocument
            doc = TORTERIOAcConn.AcadDocument_Current
            ' Start the transaction on the selected document
            tr = doc.Database.TransactionManager.StartTransaction()
            '------------------------
            ' Get the name of the Block
            Dim BlockNameStr As String = My.Settings.PositionBlock_BLNAME
            ' Get AutoCAD Selection-Set:
            ' select an object to modify
            Dim objID As ObjectId
            Dim promptStr As String = "Select item to modify (Position Block): "
            objID = TORTERIOAcTools.selectSingle_byBlockName(tr, doc, BlockNameStr, TORTERIOTranslate.getStringTranslated(promptStr))
            ' Store selected object
            If objID.IsValid Then
                ' A cancelled or invalid selection leaves the previous selection in place.
                pSelectedObjID = objID
            End If

        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error while selecting an object."), "TORTERIO.UC_SectionDetailEntityControl.CMD_ItemSelect_Click", ex, TORTERIOMessaging.MsgTypes.MsgBox, True)
        Finally
            If tr IsNot Nothing Then
                tr.Dispose()
                tr = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The Z+ button passes deltaX = -1, which rotate code turns into a positive angle about Z.
    ''' </summary>
    Private Sub CMD_ItemRotateZP_Click(sender As Object, e As EventArgs) Handles CMD_ItemRotateZP.Click
        '----------------------------------------------------
        ' ITEM ROTATION
        ' - a single rotation movement will be set to the item
        '----------------------------------------------------
        rotPosBlock(-1.0, 0.0)
    End Sub
    ''' <summary>
    ''' The X- button passes deltaY = -1, a negative angle about X.
    ''' </summary>
    Private Sub CMD_ItemRotateXM_Click(sender As Object, e As EventArgs) Handles CMD_ItemRotateXM.Click
        '----------------------------------------------------
        ' ITEM ROTATION
        ' - a single rotation movement will be set to the item
        '----------------------------------------------------
        rotPosBlock(0, -1.0)
    End Sub
    ''' <summary>
    ''' The Z- button passes deltaX = +1, a negative angle about Z.
    ''' </summary>
    Private Sub CMD_ItemRotateZM_Click(sender As Object, e As EventArgs) Handles CMD_ItemRotateZM.Click
        '----------------------------------------------------
        ' ITEM ROTATION
        ' - a single rotation movement will be set to the item
        '----------------------------------------------------
        rotPosBlock(1.0, 0.0)
    End Sub
    ''' <summary>
    ''' The X+ button passes deltaY = +1, a positive angle about X.
    ''' </summary>
    Private Sub CMD_ItemRotateXP_Click(sender As Object, e As EventArgs) Handles CMD_ItemRotateXP.Click
        '----------------------------------------------------
        ' ITEM ROTATION
        ' - a single rotation movement will be set to the item
        '----------------------------------------------------
        rotPosBlock(0, 1.0)
    End Sub

    ''' <summary>
    ''' This applies one rotation step to the last selected Position block. Exactly one of deltaX or
    ''' deltaY is expected to be non-zero, and deltaX wins if both are set. A deltaX of ±1 rotates
    ''' about Z, a deltaY of ±1 rotates about X.
    ''' </summary>
    Private Sub rotPosBlock(deltaX As Double, deltaY As Double)
        '----------------------------------------------------
        ' ITEM ROTATION
        ' - a single rotation movement will be set to the item
        '----------------------------------------------------
        ' --------------
        ' Initialize
        ' RUN command counter
        DraroVexLoad.DraroVexCommands.CommandCountID += 1

        ' Get last messagID
        Dim lastMessageID As Long = TORTERIOMessaging.MessagesLastID()

        ' Get the Delta-Angle from the Command-Settings
        Dim deltaAngle As Double = Val(TXT_DeltaAngle.Text.Replace(",", "."))
        Dim deltaAngleAutoCadUnits As Double
        Dim NeedsRegen As Boolean = False
        ' The direction comes only from the sign of deltaX or deltaY, so the step must be
        ' positive. Val returns 0 for text it cannot parse, so empty or non-numeric input stops
        ' here with a message and leaves the block untouched.
        If deltaAngle > 0.0 Then
            ' The stored id can outlive the drawing it came from, or the block may have been
            ' erased since it was selected. It is only used when it belongs to the current
            ' drawing's database.
            If pSelectedObjID.IsValid AndAlso Not pSelectedObjID.IsErased AndAlso TORTERIOAcConn.AcadDocDatabase_Current IsNot Nothing AndAlso TORTERIOAcConn.AcadDocDatabase_Current = pSelectedObjID.Database Then
                ' Start global transaction, will end at resulting block
                ' get document object
                Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
                Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                Dim tr As Transaction = Nothing

                Try
                    ' Get the Document-object from the AutoCAD MdiActiveDocument
                    doc = TORTERIOAcConn.AcadDocument_Current
                    ' The edit runs from a modeless panel, outside any command, so AutoCAD
                    ' requires the document to be locked before writing. The lock is released in
                    ' Finally.
                    docLock = doc.LockDocument()
                    ' Start the transaction on the selected document
                    tr = doc.Database.TransactionManager.StartTransaction()
                    ' check Deg-Unit for rad-calculation:
                    deltaAngleAutoCadUnits = 1.0
                    ' The unit setting is matched by a substring of its text. If none of the three
                    ' markers is found, the factor stays 1.0 and the entered value is taken as
                    ' radians.
                    If My.Settings.AppGlobal_AngUnits.Contains("(90)") Then ' Degree = 90
                        ' This factor is PI/180, for degrees. A step of 0.2 becomes 0.2 ×
                        ' 0.0174533 ≈ 0.00349 rad, which is what Matrix3d.Rotation expects.
                        deltaAngleAutoCadUnits = 0.017453292519943295
                    ElseIf My.Settings.AppGlobal_AngUnits.Contains("(100)") Then '!<-Grad->
                        ' This factor is PI/200, for gon. A step of 0.2 becomes 0.2 × 0.0157080 ≈
                        ' 0.00314 rad.
                        deltaAngleAutoCadUnits = 0.015707963267948967
                    ElseIf My.Settings.AppGlobal_AngUnits.Contains("(PI)") Then '!<-Rad->
                        deltaAngleAutoCadUnits = 1.0
                    End If

                    ' load object
                    Dim objPosBlock As BlockReference = TryCast(tr.GetObject(pSelectedObjID, OpenMode.ForWrite), BlockReference)
                    ' Update Anchor-rotation coordinates:
                    ' Calculate direction-dependent angle-value

                    If deltaX <> 0.0 Then
                        ' get Z-transfomation
                        objPosBlock.TransformBy(Matrix3d.Rotation((-1.0 * deltaAngle * deltaX * deltaAngleAutoCadUnits), objPosBlock.BlockTransform.CoordinateSystem3d.Zaxis, objPosBlock.Position))

                    ElseIf deltaY <> 0.0 Then
                        ' get X-transfomation
                        objPosBlock.TransformBy(Matrix3d.Rotation((deltaAngle * deltaY * deltaAngleAutoCadUnits), objPosBlock.BlockTransform.CoordinateSystem3d.Xaxis, objPosBlock.Position))
                    End If

                    ' SELECTION FINISHED WITH OK
                    ' save all objects to current database
                    tr.Commit()
                    ' release the transaction
                    tr.Dispose()
                    ' Setting this to Nothing keeps Finally from disposing the committed
                    ' transaction a second time. The display update below opens its own
                    ' transaction.
                    tr = Nothing
                    ' redraw modifed objects
                    doc.Editor.UpdateScreen()

                    ' update the block display: need a new transaction
                    Dim posBlock As DraroVexPositionBlock = New DraroVexPositionBlock(pSelectedObjID)
                    If posBlock IsNot Nothing Then
                        posBlock.updateDisplayAtPosition(doc)
                    End If

                    ' Try to find a SectionDetail on location of object:
                    ' The Position-block has no reference to it's parent SectionDetail!
                    Dim detailBorderBlock As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.findDetailBorderBlock(doc.Database, posBlock.BlRefInsPnt)
                    If detailBorderBlock IsNot Nothing Then
                        ' ok, found a SectionDetail
                        ' check if block is valid
                        Dim blockTabRecID As ObjectId = detailBorderBlock.getBlockTabRecFromSubEntities()
                        If blockTabRecID.IsValid AndAlso Not blockTabRecID.IsErased Then
                            ' The regen is only flagged here. It runs after the transaction and
                            ' the document lock have been released.
                            NeedsRegen = True
                        End If
                    End If

                Catch ex As System.Exception
                    Dim msg As String = "Unknown error during PositionBlock-Rotation."
                    TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg), "TORTERIO.UC_SectionDetailEntityControl.rotPosBlock", ex)
                Finally
                    If tr IsNot Nothing Then
                        tr.Dispose()
                        tr = Nothing
                    End If
                    ' unlock
                    If docLock IsNot Nothing Then
                        docLock.Dispose()
                        docLock = Nothing
                    End If
                End Try

            Else
                Dim msg As String = "No valid PositionBlock selected."
                TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg), "TORTERIO.UC_SectionDetailEntityControl.rotPosBlock")
            End If


        Else
            Dim msg As String = "Value of DeltaAngle has to be > 0.0"
            TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated(msg), True)
        End If

        If NeedsRegen Then
            ' This is sent after the lock is gone, so it can run as a normal command.
            TORTERIOAcConn.AcSendCommand("_REGENALL" & vbCr)
        End If

        ' Check new entry in Message-stack
        If lastMessageID < TORTERIOMessaging.MessagesLastID() Then
            ' open Message-Window
            Call TORTERIOMessaging.MessagesShow(lastMessageID)
        End If

    End Sub

#End Region

#Region "SECTION POSITION"

#End Region

#Region "SECTION DISPLAY RESULTS"

    Private Sub TSTRIP_SDR_UpdateDisplay_Click(sender As Object, e As EventArgs) Handles TSTRIP_SDR_UpdateDisplay.Click
        ' extract values and set display for active blockref (PositionBlock)
        sendCommand("DraroVex_UpdateDisplay" & vbCr)

    End Sub


    Private Sub TSTRIP_SDR_3DIntersectionsCreate_Click(sender As Object, e As EventArgs) Handles TSTRIP_SDR_3DIntersectionsCreate.Click
        sendCommand("DraroVex_findIntersections" & vbCr)
    End Sub

    Private Sub TSTRIP_SDR_3DIntersectionsDelete_Click(sender As Object, e As EventArgs) Handles TSTRIP_SDR_3DIntersectionsDelete.Click
        sendCommand("DraroVex_eraseIntersections" & vbCr)
    End Sub

    Private Sub TSTRIP_SDR_ExportCoords_Click(sender As Object, e As EventArgs) Handles TSTRIP_SDR_ExportCoords.Click

        sendCommand("DraroVex_exportCoordinates" & vbCr)

    End Sub

#End Region

#Region "REFERENCE RESOURCES"

#End Region

#Region "RESIZE events"
    Private Sub TSTRIP_SectionDetailBorder_Resize(sender As Object, e As EventArgs) Handles TSTRIP_SectionDetailBorder.Resize

        ' The toolstrip uses Flow layout and wraps its buttons when the panel narrows, so the
        ' panel height follows the strip's bottom edge. With the designer values that is 18 + 23 =
        ' 41.
        If Not PAN_SectionDetailBorder.Height = TSTRIP_SectionDetailBorder.Height + TSTRIP_SectionDetailBorder.Top Then
            PAN_SectionDetailBorder.Height = TSTRIP_SectionDetailBorder.Height + TSTRIP_SectionDetailBorder.Top
        End If

    End Sub

    Private Sub TSTRIP_SectionPosition_SizeChanged(sender As Object, e As EventArgs) Handles _
        TSTRIP_SectionPosition.Resize, TSTRIP_SectionPositionEdit.Resize

        ' The panel height follows the bottom of the edit strip plus the image panel. With the
        ' designer values this is 64 + 25 + 165 - 10 = 244.
        If Not PAN_SectionPosition.Height = TSTRIP_SectionPositionEdit.Top + TSTRIP_SectionPositionEdit.Height + PAN_AnkerRotateImage.Height - 10 Then
            PAN_SectionPosition.Height = TSTRIP_SectionPositionEdit.Top + TSTRIP_SectionPositionEdit.Height + PAN_AnkerRotateImage.Height - 10
        End If

    End Sub


#End Region

End Class
