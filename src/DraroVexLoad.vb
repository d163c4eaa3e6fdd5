' Loads an AutoCAD extension that checks its registration, connects to the host and builds a
' palette with a main control and a settings control. It also registers commands that insert,
' copy, lay out, renumber and export section-detail border blocks and position blocks, and that
' handle intersection solids. DraroVexInitialize.Initialize runs at load, sets the shared
' isRegistered flag and palette fields held by the outer class, and then calls the DraroVexLoad
' command to show the palette; myFinalize undoes the connection and event hooks. Each drawing
' command records the message counter, works inside a document lock and a transaction, then shows
' any new messages and restores the prompt.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' Holds the shared state that both nested classes and updateGuiToolstripTextoptions read: the
''' palette set, its two hosted controls and the registration flag. Because all of it is Shared,
''' there is one palette and one flag per AutoCAD session, not one per drawing.
''' </summary>
Public Class DraroVexLoad

    Const pAutoLoad As Boolean = True

    ''' <summary>
    ''' InitializeValues_UserInterface creates this once, and every DraroVexLoad call reuses it. It
    ''' is tested for Nothing and for IsDisposed before use, so a failed construction leaves it
    ''' Nothing and a later load tries again.
    ''' </summary>
    Private Shared WithEvents pMainPaletteSet As Autodesk.AutoCAD.Windows.PaletteSet

    ''' <summary>
    ''' These are the controls hosted as the two palette tabs. Each is created lazily and only while
    ''' still Nothing, so a repeated UI initialisation keeps the existing instances and their state.
    ''' </summary>
    Private Shared pMainUI As UC_SectionDetailEntityControl
    Private Shared pAppSettingsUI As UC_AppSettings

    ''' <summary>
    ''' Starts True so that Initialize performs the registration check at all. It becomes False only
    ''' when that check fails; Initialize then finalizes and throws, and the DraroVexLoad command
    ''' refuses to show the palette.
    ''' </summary>
    Private Shared isRegistered As Boolean = True

    ''' <summary>
    ''' The host calls this entry point on load and unload through IExtensionApplication. It owns
    ''' the document-collection subscription and the start-up sequence that the commands rely on.
    ''' </summary>
    Public Class DraroVexInitialize
        Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

        ''' <summary>
        ''' The document collection whose events are subscribed; a non-Nothing value means the
        ''' handlers are attached. removeDocColl_Eventhandlers resets it to Nothing, so the next
        ''' create call attaches the handlers again instead of adding them twice.
        ''' </summary>
        Private Shared pDocCollObj As Autodesk.AutoCAD.ApplicationServices.DocumentCollection = Nothing

        ''' <summary>
        ''' Runs the start-up steps in a fixed order: registration check, host connection, settings
        ''' path, status message, palette, UI culture, document events and finally the DraroVexLoad
        ''' command. Each step after the connection runs only while no error message has been
        ''' recorded since the method began. One failure therefore skips the remaining steps, but
        ''' the collected messages are still shown at the end.
        ''' </summary>
        Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
            ' Snapshot of the message counter. MessagesErrOccured(msgLastID) later asks whether an
            ' error was added after this point, which is how the steps below detect a failure in
            ' an earlier step without exceptions.
            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)


            ' The assembly file's last write time, formatted as yyyyMMdd, is passed to the
            ' registration check together with the major version number.
            Dim fil As New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

            ' The check runs only while the flag is still True, which on first load it always is
            ' because of its initial value.
            If isRegistered Then
                ' On one machine name the registration call is skipped, so isRegistered keeps its
                ' initial True there and loading continues.
                If (My.Computer.Name.ToUpper <> "DEV-WS01") Then
                    isRegistered = RegUpdate.Registration.Registration.TORTERIO_isregistered("TORTERIO_SectionMain", "5910", _
                        My.Application.Info.Version.Major.ToString, fil.LastWriteTime.ToString("yyyyMMdd"), False, False, "", False)
                Else
                End If
            End If
            ' If the host connection fails, isRegistered stays True. A message is queued and shown
            ' below, but no exception is thrown and myFinalize is not called.
            If isRegistered Then
                If TORTERIOAcadConn.TORTERIOAcConn.AcConnect Then
                    ' Strips the file name and then two more folder levels from the assembly path.
                    ' For C:\Apps\Tool\bin\x64\Mod.dll, sPath1 is C:\Apps\Tool\bin\x64, sPath2 is
                    ' C:\Apps\Tool\bin and sPath3 is C:\Apps\Tool, so the stored setting becomes
                    ' C:\Apps\Tool\ with a trailing backslash.
                    Dim sPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                    Dim sPath1 As String = Left(sPath, sPath.LastIndexOf("\"))
                    Dim sPath2 As String = Left(sPath1, sPath1.LastIndexOf("\"))
                    Dim sPath3 As String = Left(sPath2, sPath2.LastIndexOf("\"))
                    My.Settings.TORTERIOAcadAppsPath = sPath3 & "\"


                    ' The status message goes out before the palette is built, so it appears on
                    ' the command line even if building the palette fails.
                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgLastID) Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("Loading TORTERIO_Section-modules ..."), True, False, True)
                    End If
                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgLastID) Then
                        ' Builds the palette and its two controls. Failures inside are queued as
                        ' messages rather than thrown, so the checks that follow see them through
                        ' the counter.
                        InitializeValues_UserInterface()
                    End If
                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgLastID) Then
                        ' Makes the translator target the UI culture of the thread running
                        ' Initialize; later getStringTranslated calls in the commands translate
                        ' into it.
                        InitializeValues_setCultureInfo()
                    End If
                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgLastID) Then
                        ' Attaches the document-collection handlers. Its Boolean result is not
                        ' checked here; only the message counter decides whether the next step
                        ' runs.
                        InitializeValues_createDocColl_Eventhandlers()
                    End If


                    If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgLastID) Then
                        ' Calls the command method directly rather than through the command line,
                        ' so the palette is shown at load without the user typing DraroVexLoad.
                        DraroVexCommands.DraroVexLoad()
                    End If
                Else
                    ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Could not initialize TORTERIO_SectionMain"), "TORTERIO.DraroVexInitialize.Initialize",
                                                 Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                End If
            Else
                ' On a failed registration check the message is queued for display and the flag is
                ' forced to False, so the cleanup and the exception below run.
                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error activating the license for TORTERIO_SectionMain.") & vbNewLine &
                                                             TORTERIOTranslate.getStringTranslated("Please contact the vendor support (support@vendor.example)"),
                                         "License verification TORTERIO_SectionMain", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)

                isRegistered = False
            End If

            ' Shows every message queued since the snapshot, whichever step added it, before any
            ' exception is thrown below.
            If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgLastID) Then
                ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
            End If

            ' Only a failed registration check reaches this point. The connection and event hooks
            ' are released first, and then the exception propagates to the caller of Initialize.
            If Not isRegistered Then
                myFinalize()

                Throw New Exception(TORTERIOTranslate.getStringTranslated("Error during activation of module TORTERIO_SectionMain"))
            End If
        End Sub

        ''' <summary>
        ''' Unloading goes through the same cleanup as the unload command and the failed start-up
        ''' path.
        ''' </summary>
        Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
            myFinalize()
        End Sub

        ''' <summary>
        ''' Saves settings, detaches document events and disconnects from the host, in that order.
        ''' It is Shared and Public because the DraroVexUnLoad command and Initialize's failure path
        ''' also call it. It can run more than once, because the handler removal is guarded by a
        ''' Nothing check.
        ''' </summary>
        Public Shared Sub myFinalize()
            ' Resume Next lets each later step run even if an earlier one raises, so a failing
            ' settings save does not leave the handlers attached or the connection open.
            On Error Resume Next

            'options specific
            My.Settings.Save()
            'General - commands performed
            removeDocColl_Eventhandlers()
            TORTERIOAcadConn.TORTERIOAcConn.AcDisConnect()
            On Error GoTo 0
        End Sub

        Private Shared Sub InitializeValues_setCultureInfo()
            TORTERIOTranslate.DestCultureInfo = System.Threading.Thread.CurrentThread.CurrentUICulture
        End Sub

        ''' <summary>
        ''' Creates the two controls, and the palette set that hosts them, if they do not exist yet.
        ''' It then sets size and docking, adds both tabs and activates the first. Errors are caught
        ''' and queued as messages, not thrown, so callers detect failure through the message
        ''' counter or by finding pMainPaletteSet still Nothing.
        ''' </summary>
        Public Shared Sub InitializeValues_UserInterface()
            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
            Dim msg1 As String

            ' Progress marker copied into the outer error text. Pos:1 means creating the controls
            ' failed; Pos:2 means the failure came in the palette block but outside its own inner
            ' Try.
            Dim pos As Integer = 0
            Try
                pos += 1
                If pMainUI Is Nothing Then pMainUI = New UC_SectionDetailEntityControl
                If pAppSettingsUI Is Nothing Then pAppSettingsUI = New UC_AppSettings

                pos += 1
                ' Everything below runs only on the first construction. Once the palette set
                ' exists, later calls leave its configuration untouched.
                If pMainPaletteSet Is Nothing Then
                    Try
                        ' The fixed Guid gives the palette set a stable identity, which AutoCAD
                        ' uses to store the palette's layout between sessions.
                        pMainPaletteSet = New Autodesk.AutoCAD.Windows.PaletteSet("TORTERIO_Section", New Guid("C76823D4-462C-4AE3-AA01-8B6A92809EB1"))
                        ' The palette starts undocked with a minimum size of 180 by 500 pixels;
                        ' which docking is allowed is set next, based on the host version.
                        pMainPaletteSet.MinimumSize = New System.Drawing.Size(180, 500)
                        pMainPaletteSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
                        ' When the main host version compares below "18", the palette may not dock
                        ' at all; otherwise it may dock only to the left or right edge.
                        If TORTERIOAcadConn.TORTERIOAcConn.AcadApp_VersionMain < "18" Then
                            pMainPaletteSet.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.None
                        Else
                            pMainPaletteSet.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.Left Or Autodesk.AutoCAD.Windows.DockSides.Right
                        End If
                        msg1 = "DraroVex-Main"
                        ' The order in which tabs are added decides the index used by Activate(0):
                        ' the main control is tab 0 and the settings control is tab 1.
                        pMainPaletteSet.Add(TORTERIOTranslate.getStringTranslated(msg1), pMainUI)
                        msg1 = "App-Settings"
                        pMainPaletteSet.Add(TORTERIOTranslate.getStringTranslated(msg1), pAppSettingsUI)

                        ' Applies the label setting to the toolstrip buttons. The helper does
                        ' nothing unless the main control is already visible.
                        updateGuiToolstripTextoptions()

                        pMainPaletteSet.Activate(0)

                    Catch ex As Exception
                        ' Errors while configuring the palette are queued with source suffix (0).
                        ' pMainPaletteSet may already be assigned at this point, and in that case
                        ' it will not be rebuilt on a later call.
                        msg1 = "DraroVex loading - Error"
                        ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg1), "TORTERIO.DraroVexLoad.DraroVexInitialize.InitializeValues_UserInterface (0)", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                    End Try

                    ' This message follows the inner Try, so it is sent once the construction
                    ' block has run, whether or not that block queued an error.
                    msg1 = "DraroVex loaded"
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated(msg1), True, False, True)
                End If

            Catch ex As Exception
                ' Errors outside the inner block, such as while creating the controls, are queued
                ' with suffix (1) and the pos marker.
                msg1 = "DraroVex loading - Error"
                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated(msg1) & " (Pos:" & pos.ToString & ")",
                                                 "TORTERIO.DraroVexLoad.DraroVexInitialize.InitializeValues_UserInterface (1)", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Subscribes to DocumentToBeDestroyed and DocumentBecameCurrent on the host's document
        ''' collection once. The result is True whenever the method returns normally: either the
        ''' handlers were already attached or they have just been attached.
        ''' </summary>
        Private Shared Function InitializeValues_createDocColl_Eventhandlers() As Boolean
            InitializeValues_createDocColl_Eventhandlers = Not pDocCollObj Is Nothing

            'create collection-objects with eventhandler
            If pDocCollObj Is Nothing Then
                ' Storing the collection first makes the field both the marker for attached
                ' handlers and the object that removeDocColl_Eventhandlers later detaches from.
                pDocCollObj = TORTERIOAcadConn.TORTERIOAcConn.ACadDocCOLL
                AddHandler pDocCollObj.DocumentToBeDestroyed, AddressOf AcadDocDestroyed
                AddHandler pDocCollObj.DocumentBecameCurrent, AddressOf AcadDocBecameCurrent

                InitializeValues_createDocColl_Eventhandlers = True
            Else

            End If

        End Function

        ''' <summary>
        ''' Detaches both handlers from the stored collection. Removal errors are swallowed, and the
        ''' Finally clears the field in every case, so a later create attaches to the current
        ''' collection afresh.
        ''' </summary>
        Private Shared Sub removeDocColl_Eventhandlers()
            If Not pDocCollObj Is Nothing Then
                Try
                    Try
                        RemoveHandler pDocCollObj.DocumentToBeDestroyed, AddressOf AcadDocDestroyed
                        RemoveHandler pDocCollObj.DocumentBecameCurrent, AddressOf AcadDocBecameCurrent
                    Catch ex As Exception
                    End Try

                Finally
                    pDocCollObj = Nothing
                End Try
            End If
        End Sub

        Private Shared Sub AcadDocDestroyed(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        End Sub

        Private Shared Sub AcadDocBecameCurrent(ByVal sender As Object, ByVal e As Autodesk.AutoCAD.ApplicationServices.DocumentCollectionEventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the AutoCAD commands. Each drawing command increments CommandCountID and records the
    ''' message counter. It then works inside a document lock and transaction that are disposed in
    ''' Finally, and ends by showing any new messages and restoring the prompt.
    ''' </summary>
    Public Class DraroVexCommands

        ''' <summary>
        ''' Backing field for CommandCountID. It starts at 0 with the class and only grows, by one
        ''' at the start of each command below that increments it.
        ''' </summary>
        Private Shared pCommandCountID As Integer = 0
        Public Shared Property CommandCountID As Integer
            Get
                CommandCountID = pCommandCountID
            End Get
            Set(value As Integer)
                pCommandCountID = value
            End Set
        End Property

        ''' <summary>
        ''' Shows the palette, building it first if needed; Initialize also calls this at the end of
        ''' start-up. It refuses with a license message when isRegistered is False, so it stays
        ''' unusable after a failed check.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVexLoad")>
        Public Shared Sub DraroVexLoad()
            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)

            If isRegistered Then
                ' Covers a palette that was never built, for example when start-up stopped early
                ' or construction failed. A disposed palette is not rebuilt here.
                If pMainPaletteSet Is Nothing Then
                    DraroVexInitialize.InitializeValues_UserInterface()
                End If

                ' If building failed, the set is still Nothing, and a disposed set cannot be
                ' shown, so both cases fall through to the not-initialized message.
                If Not pMainPaletteSet Is Nothing AndAlso Not pMainPaletteSet.IsDisposed Then
                    Try
                        pMainPaletteSet.Activate(0)
                        pMainPaletteSet.Visible = True

                        ' On older hosts a docked palette is forced to float at screen point
                        ' 100,100 and docking is switched off. Newer hosts keep whatever dock
                        ' state the palette has.
                        If pMainPaletteSet.Dock <> Autodesk.AutoCAD.Windows.DockSides.None Then
                            If TORTERIOAcadConn.TORTERIOAcConn.AcadApp_VersionMain < "18" Then
                                'in old versions set to floating
                                pMainPaletteSet.DockEnabled = Autodesk.AutoCAD.Windows.DockSides.None
                                pMainPaletteSet.Dock = Autodesk.AutoCAD.Windows.DockSides.None
                                pMainPaletteSet.Location = New System.Drawing.Point(100, 100)
                            End If
                        End If

                    Catch ex As Exception
                        ISHtools.TORTERIOMessaging.MessageAdd("UserInterface could not be activated", "TORTERIO.Hmap.HMapLoad.HMapCommands.HMapLoad",
                                                             ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                    End Try
                Else
                    ISHtools.TORTERIOMessaging.MessageAdd("UserInterface not initialized", "TORTERIO.HMap.HMapLoad.HMapLoad",
                                                     Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                End If

            Else
                ' Only reached when isRegistered is False.
                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error activating TORTERIO_Sections-License") & vbNewLine &
                                                         TORTERIOTranslate.getStringTranslated("Please contact the vendor support (support@vendor.example)"),
                                         "License violation TORTERIO_Sections", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            End If

            ' Unlike the drawing commands, this shows messages only when an error was recorded,
            ' not for every new message.
            If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(msgLastID) Then
                ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
            End If
        End Sub

        ''' <summary>
        ''' Runs the same cleanup as Terminate: saves settings, detaches document events and
        ''' disconnects. The palette and isRegistered are left as they are.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVexUnLoad")>
        Public Shared Sub DraroVexUnLoad()
            DraroVexInitialize.myFinalize()
        End Sub

        ''' <summary>
        ''' Inserts one section-detail border block interactively, puts it on the configured layer
        ''' and gives it the next free detail ID. The command flags refuse it in paper space and in
        ''' the block editor.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_CreateSectionDetailBorder", Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace Or
                                                                                    Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub DraroVex_CreateSectionDetailBorder()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
            Try
                ' The insert helper drives the interactive insertion. Only a result holding
                ' exactly one ID is used; zero or several inserted objects leave pNewBlObjID Null,
                ' and the rest is skipped.
                Dim pObjIDColl As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = DraroVexTools.CommandINSERT(My.Settings.SectionDetailBorder_BLNAME, 1, 0, 0)
                Dim pNewBlObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                If Not pObjIDColl Is Nothing Then
                    If pObjIDColl.Count = 1 Then
                        pNewBlObjID = pObjIDColl(0)
                    End If
                End If
                ' A cancelled or failed insertion gives a Null or erased ID, and then nothing is
                ' locked or opened.
                If pNewBlObjID.IsValid AndAlso Not pNewBlObjID.IsErased Then
                    Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                    Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                    Try
                        pAcDocLock = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LockDocument
                        pAcTrans = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.TransactionManager.StartTransaction()

                        Dim pNewBl As Autodesk.AutoCAD.DatabaseServices.BlockReference = TryCast(pAcTrans.GetObject(pNewBlObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                        ' Exit Try leaves without Commit if the object is not a block reference or
                        ' its name differs from the configured border name (compared
                        ' case-insensitively). Finally then disposes the transaction, which rolls
                        ' back anything opened in it.
                        If pNewBl Is Nothing OrElse pNewBl.Name.ToUpper <> My.Settings.SectionDetailBorder_BLNAME.ToUpper Then Exit Try

                        ' A blank layer setting keeps the block on the layer it was inserted on.
                        If My.Settings.SectionDetailBorder_LAYNAME.Trim.Length > 0 Then
                            Dim playID As Autodesk.AutoCAD.DatabaseServices.ObjectId = DraroVexTools.createLayer(pAcTrans, TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, My.Settings.SectionDetailBorder_LAYNAME)
                            If playID.IsValid AndAlso Not playID.IsErased Then
                                ' Upgrades the open mode within the same transaction; the block
                                ' was first opened for read only to check its name.
                                If Not pNewBl.IsWriteEnabled Then
                                    pNewBl = TryCast(pAcTrans.GetObject(pNewBlObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                                End If
                                pNewBl.LayerId = playID
                            Else
                                ' A failed layer lookup is reported, but the detail ID is still
                                ' assigned and committed below.
                                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during Block-Insertion/Layer assignment"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreateSectionDefinition", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                            End If
                        End If

                        ' Asks for the highest existing detail number for the configured prefix,
                        ' and the new block gets that number plus one. For example, with prefix SD
                        ' and a returned 4, the new ID is SD5.
                        Dim detailId As Integer = DraroVexDetailBorderBlock.findDetailBorderBlock_HighestID(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, pAcTrans, My.Settings.SectionDetailBorder_IDPrefix)

                        detailId += 1
                        Dim newDetailId As String = My.Settings.SectionDetailBorder_IDPrefix & detailId.ToString

                        ' Writes the ID into the DetailID attribute of the new block through the
                        ' same transaction, so it becomes permanent only with the Commit below.
                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(pAcTrans, pNewBl.AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID, newDetailId, False, False)

                        pAcTrans.Commit()
                    Catch ex As Exception
                        ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during Block-Insertion/Layer assignment"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreateSectionDefinition", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                    Finally
                        If Not pAcTrans Is Nothing Then
                            ' The transaction is disposed before the document lock, so all
                            ' database work is closed while the document is still locked.
                            pAcTrans.Dispose()
                            pAcTrans = Nothing
                        End If
                        If Not pAcDocLock Is Nothing Then
                            pAcDocLock.Dispose()
                            pAcDocLock = Nothing
                        End If
                    End Try
                End If

            Catch ex As Exception
                ' An exception whose message is EUSERBREAK is treated as the user cancelling the
                ' insertion. It is queued with the throw-without-show and abort flags instead of
                ' MsgBox and echoed on the command line; any other exception is queued as an error
                ' box.
                If ex.Message.ToUpper = "EUSERBREAK" Then
                    ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("User-Break during Block-Insertion"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreateSectionDefinition",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIOMessagingThrowWithoutAnyShow Or TORTERIOTools.TORTERIOMessaging.MsgTypes.Abort, False, Nothing)
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("User-Break during Block-Insertion"), True, False, True)
                Else
                    ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during Block-Insertion"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreateSectionDefinition",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                End If
            Finally
                ' Shows all messages queued since the command started, including non-error ones,
                ' and then restores the command prompt whatever happened.
                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub

        ''' <summary>
        ''' Lets the user pick an existing border block and copies it together with its detail
        ''' sub-entities, then gives the copied border the next free detail ID.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_CopySectionDetailBorder", Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace Or
                                                                                    Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub DraroVex_CopySectionDetailBorder()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)

            Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Dim pSelBlID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
            Try
                ' Only blocks named like the configured border are accepted. The two message
                ' strings are the rejection texts for non-blocks and for other blocks.
                pSelBlID = DraroVexTools.selectBlockByUser(My.Settings.SectionDetailBorder_BLNAME, "Select SectionDetailBlock to copy: ", "This is not a block.", "This is not a Section-Detail-Block.", False)
                If pSelBlID.IsValid Then
                    Dim sddb As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.getCreateItem(pSelBlID)
                    ' A border with no sub-entities yields an empty collection, so only the border
                    ' itself is copied.
                    Dim eIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = If(sddb.DetailSubEntities, New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection)

                    ' VB arrays are declared by upper bound, so this array has Count+1 slots. With
                    ' 3 sub-entities, indexes 0 to 2 take them and the last index, 3, takes the
                    ' border itself.
                    Dim copyIDs(eIDs.Count) As Autodesk.AutoCAD.DatabaseServices.ObjectId
                    Dim e As Integer = 0
                    For Each eid As Autodesk.AutoCAD.DatabaseServices.ObjectId In eIDs
                        copyIDs(e) = eid
                        e += 1
                    Next
                    copyIDs(e) = pSelBlID
                    ' The copy helper returns the IDs of the new objects. An empty or Nothing
                    ' result means nothing was copied, and no ID is assigned.
                    Dim n_eIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = DraroVexTools.CommandCOPY(copyIDs)

                    If Not n_eIDs Is Nothing AndAlso n_eIDs.Count > 0 Then

                        Try
                            pAcDocLock = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LockDocument
                            pAcTrans = TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current.TransactionManager.StartTransaction()

                            For Each nid As Autodesk.AutoCAD.DatabaseServices.ObjectId In n_eIDs
                                If nid.IsValid AndAlso Not nid.IsErased Then
                                    ' Only INSERT entities are checked. The block name comes from
                                    ' the helper, which is told whether the reference is dynamic,
                                    ' and it is compared case-insensitively with the configured
                                    ' border name.
                                    If nid.ObjectClass.DxfName = "INSERT" Then
                                        Dim pblref As Autodesk.AutoCAD.DatabaseServices.BlockReference = TryCast(pAcTrans.GetObject(nid, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                                        If Not pblref Is Nothing Then
                                            Dim pblref_n = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(pAcTrans, pblref, pblref.IsDynamicBlock)
                                            If pblref_n.ToUpper = My.Settings.SectionDetailBorder_BLNAME.ToUpper Then
                                                ' getNextID runs inside this transaction, so it sees
                                                ' the drawing as it is after the copy.
                                                Dim newDetailId As String = DraroVexDetailBorderBlock.getNextID(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, pAcTrans)

                                                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(pAcTrans, pblref.AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID, newDetailId, False, False)
                                                ' Stops after the first matching reference. If the
                                                ' copied sub-entities themselves contain a border
                                                ' block, only the matching reference that comes
                                                ' first in the returned IDs is renumbered.
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            pAcTrans.Commit()

                        Catch ex As Exception
                            ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during copying SectionDefinitionBlock"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorder",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        Finally
                            If Not pAcTrans Is Nothing Then
                                pAcTrans.Dispose()
                                ' Setting the variables to Nothing here keeps the outer Finally
                                ' from disposing them a second time.
                                pAcTrans = Nothing
                            End If
                            If Not pAcDocLock Is Nothing Then
                                pAcDocLock.Dispose()
                                pAcDocLock = Nothing
                            End If
                        End Try

                    End If
                End If

            Catch ex As Exception
                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during copying SectionDefinitionBlock"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorder",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally
                If Not pAcTrans Is Nothing Then
                    pAcTrans.Dispose()
                    pAcTrans = Nothing
                End If
                If Not pAcDocLock Is Nothing Then
                    pAcDocLock.Dispose()
                    pAcDocLock = Nothing
                End If

                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub

        ''' <summary>
        ''' Inserts one position block interactively and moves it onto the configured position
        ''' layer. With a blank layer setting, the inserted block is left as inserted and no
        ''' transaction is opened.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_CreatePosition", Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace Or
                                                                            Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub DraroVex_CreatePosition()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
            Try
                ' The same single-result rule applies as for the border insert: anything other
                ' than exactly one returned ID leaves the ID Null.
                Dim pObjIDColl As ObjectIdCollection = DraroVexTools.CommandINSERT(My.Settings.PositionBlock_BLNAME, 1, 0, 1)
                Dim pNewBlObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
                If Not pObjIDColl Is Nothing Then
                    If pObjIDColl.Count = 1 Then
                        pNewBlObjID = pObjIDColl(0)
                    End If
                End If
                Dim plName As String = My.Settings.PositionBlock_LAYNAME.Trim
                If pNewBlObjID.IsValid AndAlso Not pNewBlObjID.IsErased AndAlso plName.Length > 0 Then
                    Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                    Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
                    Try
                        pAcDocLock = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LockDocument
                        pAcTrans = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.TransactionManager.StartTransaction()
                        Dim pNewBl As Autodesk.AutoCAD.DatabaseServices.BlockReference = TryCast(pAcTrans.GetObject(pNewBlObjID, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockReference)
                        ' The transaction is committed only when the layer ID is valid. Otherwise
                        ' it is disposed uncommitted, which discards the layer change, and an
                        ' error is queued.
                        Dim playID As Autodesk.AutoCAD.DatabaseServices.ObjectId = DraroVexTools.createLayer(pAcTrans, TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, My.Settings.PositionBlock_LAYNAME)
                        If playID.IsValid AndAlso Not playID.IsErased Then
                            pNewBl.LayerId = playID
                            pAcTrans.Commit()
                        Else
                            ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during Block-Insertion/Layer assignment"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreatePosition", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        End If
                    Catch ex As Exception
                        ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during Block-Insertion/Layer assignment"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreatePosition", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                    Finally
                        If Not pAcTrans Is Nothing Then
                            pAcTrans.Dispose()
                            pAcTrans = Nothing
                        End If
                        If Not pAcDocLock Is Nothing Then
                            pAcDocLock.Dispose()
                            pAcDocLock = Nothing
                        End If
                    End Try
                End If

            Catch ex As Exception
                If ex.Message.ToUpper = "EUSERBREAK" Then
                    ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("User-Break during Block-Insertion"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreatePosition",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.TORTERIOMessagingThrowWithoutAnyShow Or TORTERIOTools.TORTERIOMessaging.MsgTypes.Abort, False, Nothing)
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(TORTERIOTranslate.getStringTranslated("User-Break during Block-Insertion"), True, False, True)
                Else
                    ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during Block-Insertion"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CreatePosition",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                End If
            Finally
                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub

        ''' <summary>
        ''' Copies one picked position block with the interactive copy helper. Unlike the border
        ''' copy, no attribute is changed afterwards, so the copy carries the same IDs as its
        ''' source.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_CopyPosition", Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace Or
                                                                            Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub DraroVex_CopyPosition()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)

            Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Dim pSelBlID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
            Try
                pSelBlID = DraroVexTools.selectBlockByUser(My.Settings.PositionBlock_BLNAME, "Select Position-Block to copy: ", "This is not a block.", "This is not a Position-Block.", False)
                If pSelBlID.IsValid Then
                    Dim copyIDs() As Autodesk.AutoCAD.DatabaseServices.ObjectId = {pSelBlID}

                    Dim n_eIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = DraroVexTools.CommandCOPY(copyIDs)

                End If

            Catch ex As Exception
                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error during copying Position-Block"), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CopyPosition",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally
                If Not pAcTrans Is Nothing Then
                    pAcTrans.Dispose()
                    pAcTrans = Nothing
                End If
                If Not pAcDocLock Is Nothing Then
                    pAcDocLock.Dispose()
                    pAcDocLock = Nothing
                End If

                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub

        ''' <summary>
        ''' Places position blocks at a fixed spacing along a picked curve between two stations and
        ''' rotates them to the chosen orientation. It assigns detail IDs from picked border blocks
        ''' in rotation and can then build the blocks' detail displays. Every prompt answer is saved
        ''' in the settings as the default for the next run.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_CreatePositionAlongAlignment", Autodesk.AutoCAD.Runtime.CommandFlags.UsePickSet Or
                                                                                          Autodesk.AutoCAD.Runtime.CommandFlags.Redraw)>
        Public Shared Sub DraroVex_CreatePositionAlongAlignment()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
            Dim msg As String

            Dim pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
            Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Dim newPosList As New List(Of DraroVexPositionBlock)

            Try
                ' cont carries cancellation forward. Each prompt block runs only while every
                ' earlier one succeeded, so a failed prompt skips all later prompts and the
                ' placement.
                Dim cont As Boolean = True

                pAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

                ' Holds the length of the picked curve from its start to EndParam; the station
                ' prompts below are limited to 0 through maxStation.
                Dim maxStation As Double = -1

                'Alignment
                Dim alignSel As Autodesk.AutoCAD.EditorInput.PromptEntityResult
                Dim alignObjID As ObjectId

                If cont Then
                    alignSel = pAcadDoc.Editor.GetEntity(TORTERIOTranslate.getStringTranslated("Select Alignment: "))
                    If Not alignSel Is Nothing AndAlso alignSel.Status = PromptStatus.OK AndAlso alignSel.ObjectId.IsValid Then
                        ' A short transaction just to read the curve; it is disposed right after,
                        ' before the station prompts run.
                        If pAcTrans Is Nothing Then pAcTrans = pAcadDoc.TransactionManager.StartTransaction
                        Dim alignObj As Curve = TryCast(pAcTrans.GetObject(alignSel.ObjectId, OpenMode.ForRead), Curve)
                        ' Rejects objects that are not curves and curves of zero length. Only the
                        ' ObjectId is kept; the curve is reopened later in the placement
                        ' transaction.
                        If Not alignObj Is Nothing AndAlso alignObj.GetDistanceAtParameter(alignObj.EndParam) > 0 Then
                            maxStation = alignObj.GetDistanceAtParameter(alignObj.EndParam)
                            alignObjID = alignObj.ObjectId
                            alignObj.Dispose()
                        Else
                            msg = TORTERIOTranslate.getStringTranslated("Selected object can't be used as alignment (not a curve), function cancelled!")
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & msg, True, False, True)
                            cont = False
                        End If
                        If Not pAcTrans Is Nothing Then
                            pAcTrans.Dispose()
                            pAcTrans = Nothing
                        End If
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("No alignment selected, function cancelled!")
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & msg, True, False, True)
                        cont = False
                    End If
                End If

                Dim startStation As Double = -1
                If cont Then
                    Dim lastSelStationStart As Double = My.Settings.PositionBlock_AlongPath_LastSelectedDistStart
                    ' A remembered start beyond this curve's length is replaced by -1 before being
                    ' offered, so a value from a longer alignment is not reused. For example, a
                    ' stored 250 on a curve of length 180 passes -1.
                    If lastSelStationStart > maxStation Then lastSelStationStart = -1
                    Dim startStation1 As Double = DraroVexTools.getDistOnCurve(alignObjID, lastSelStationStart,
                                                                 TORTERIOTranslate.getStringTranslated("Select point on alignment to start the array: "),
                                                                 True, False, False)
                    ' The start station must lie between 0 and maxStation. It is saved at once, so
                    ' it is remembered even if a later prompt cancels.
                    If startStation1 >= 0 AndAlso startStation1 <= maxStation Then
                        startStation = startStation1
                        My.Settings.PositionBlock_AlongPath_LastSelectedDistStart = startStation1
                        My.Settings.Save()
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("No valid starting-station selected, function cancelled!")
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & msg, True, False, True)
                        cont = False
                    End If
                End If

                Dim endStation As Double = -1
                If cont Then
                    Dim lastSelStationEnd As Double = My.Settings.PositionBlock_AlongPath_LastSelectedDistEnd
                    If lastSelStationEnd > maxStation Then lastSelStationEnd = -1
                    Dim endStation1 As Double = DraroVexTools.getDistOnCurve(alignObjID, lastSelStationEnd,
                                                               TORTERIOTranslate.getStringTranslated("Select point on alignment for end of array: "),
                                                               False, True, False)
                    ' The end station must be at least the start station and within the curve.
                    ' Start equal to end is therefore allowed and places a single block.
                    If endStation1 >= startStation AndAlso endStation1 <= maxStation Then
                        endStation = endStation1
                        My.Settings.PositionBlock_AlongPath_LastSelectedDistEnd = endStation1
                        My.Settings.Save()
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("No valid end-station selected, function cancelled!")
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & msg, True, False, True)
                        cont = False
                    End If
                End If

                'distance
                Dim dist As Double = -1
                If cont Then
                    ' The prompt options refuse negative and zero distances, which keeps the For
                    ' loop below from running with a non-positive step. A stored distance above 0
                    ' becomes the default.
                    Dim pKeyOptions As New Autodesk.AutoCAD.EditorInput.PromptDistanceOptions(vbNewLine & TORTERIOTranslate.getStringTranslated("Specify distance: "))
                    If My.Settings.PositionBlock_AlongPath_LastSelectedDist > 0 Then
                        pKeyOptions.DefaultValue = My.Settings.PositionBlock_AlongPath_LastSelectedDist
                        pKeyOptions.UseDefaultValue = True
                    End If
                    pKeyOptions.AllowNegative = False
                    pKeyOptions.AllowZero = False
                    Dim distRes As PromptDoubleResult = pAcadDoc.Editor.GetDistance(pKeyOptions)
                    If distRes.Status = PromptStatus.OK Then
                        dist = distRes.Value
                        My.Settings.PositionBlock_AlongPath_LastSelectedDist = dist
                        My.Settings.Save()
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("Invalid distance, function cancelled!")
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & msg, True, False, True)
                        cont = False
                    End If
                End If

                'Orientation
                Dim orientation As String = ""
                If cont Then
                    ' Offers the keywords XY, XZ and YZ; the last choice, if one is stored, is the
                    ' default.
                    Dim pKeyOptions As New Autodesk.AutoCAD.EditorInput.PromptKeywordOptions(vbNewLine & TORTERIOTranslate.getStringTranslated("Select Orientation: [XY z...along alignment/XZ y...along alignment/YZ x...along alignment]"), "XY XZ YZ")
                    pKeyOptions.AppendKeywordsToMessage = True
                    pKeyOptions.AllowNone = False
                    If My.Settings.PositionBlock_AlongPath_LastSelectedOrientation.Trim.Length > 0 Then pKeyOptions.Keywords.Default = My.Settings.PositionBlock_AlongPath_LastSelectedOrientation
                    Dim pPrEntY As Autodesk.AutoCAD.EditorInput.PromptResult = pAcadDoc.Editor.GetKeywords(pKeyOptions)
                    If Not pPrEntY Is Nothing AndAlso pPrEntY.Status = Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then
                        orientation = pPrEntY.StringResult
                        My.Settings.PositionBlock_AlongPath_LastSelectedOrientation = pPrEntY.StringResult
                        My.Settings.Save()
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("Invalid orientation, function cancelled!")
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & msg, True, False, True)
                        cont = False
                    End If
                End If

                Dim detIDstart As String = ""
                Dim detIDStep As String = ";"
                If cont Then
                    ' Lets the user pick border blocks and returns their detail IDs joined by the
                    ' separator passed in, here ";".
                    detIDstart = DraroVexDetailBorderBlock.selectItemsMultiple(pAcadDoc, detIDStep)
                    ' Removing all separators and trimming shows whether any ID text came back at
                    ' all; for example, ";;" counts as no selection and cancels the command.
                    If detIDstart.Replace(detIDStep, "").Trim.Length = 0 Then
                        msg = TORTERIOTranslate.getStringTranslated("No valid SectionDetailBorder blocks selected, function cancelled!")
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbNewLine & msg, True, False, True)
                        cont = False
                    End If
                End If

                If cont Then

                    ' The lock and transaction are taken only now, after all prompts, and are held
                    ' until the display prompt and updates at the end are finished.
                    If pAcDocLock Is Nothing Then pAcDocLock = pAcadDoc.LockDocument
                    If pAcTrans Is Nothing Then pAcTrans = pAcadDoc.TransactionManager.StartTransaction()

                    Dim pAcMSpc As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcTools.getModelSpace(pAcTrans, pAcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                    ' DirectCast is used because the first transaction already confirmed this ID
                    ' is a curve.
                    Dim alignObj As Curve = DirectCast(pAcTrans.GetObject(alignObjID, OpenMode.ForRead), Curve)

                    ' Split keeps empty parts: "D1;;D2" gives three entries, the middle one empty.
                    Dim detIDsArr() As String = Split(detIDstart, detIDStep)
                    Dim detIDIdx As Integer = 0

                    ' Visits stations from startStation to endStation inclusive, in steps of dist.
                    ' With start 10, end 50 and dist 15, blocks go at 10, 25 and 40, since 55
                    ' exceeds the end.
                    For distOnCurve As Double = startStation To endStation Step dist

                        Dim pnts3d As Point3d = alignObj.GetPointAtDist(distOnCurve)
                        ' The tangent of the curve at the placement point; its direction gives the
                        ' block rotation.
                        Dim vec3d As Vector3d = alignObj.GetFirstDerivative(pnts3d)

                        Dim scl3d As New Scale3d(1, 1, 1)
                        Dim rot As Double = 0

                        ' New Plane() is the WCS XY plane through the origin, so rot is the
                        ' tangent's angle in plan from the X axis. A tangent along +Y gives π/2.
                        rot = vec3d.AngleOnPlane(New Plane())

                        ' XY and XZ turn the block a quarter turn clockwise from the tangent, so a
                        ' tangent along +X gives rot -π/2. YZ uses the tangent angle unchanged.
                        If orientation = "XY" Then
                            rot = rot - (Math.PI / 2)
                        ElseIf orientation = "XZ" Then
                            rot = rot - (Math.PI / 2)
                        ElseIf orientation = "YZ" Then
                            rot = rot
                        Else
                            msg = TORTERIOTranslate.getStringTranslated("Invalid orientation, function cancelled!")
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(msg, True, False, True)
                        End If

                        ' Inserts the block into model space on the current layer (Clayer) with
                        ' unit scale and rotation rot.
                        Dim newRotBl As Autodesk.AutoCAD.DatabaseServices.ObjectId = TORTERIOAcTools.BlockRefInsert(pAcTrans, pAcMSpc, My.Settings.PositionBlock_BLNAME,
                                                                                                               pnts3d, pAcadDoc.Database.Clayer, scl3d, rot, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
                        If newRotBl.IsValid Then
                            Dim pblref As Autodesk.AutoCAD.DatabaseServices.BlockReference = DirectCast(pAcTrans.GetObject(newRotBl, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockReference)

                            ' Detail IDs are handed out in rotation: with IDs A and B and five
                            ' stations, the blocks get A, B, A, B, A. An empty entry still uses up
                            ' its turn but leaves the attribute untouched.
                            If detIDIdx > detIDsArr.GetUpperBound(0) Then detIDIdx = 0
                            Dim detID As String = detIDsArr(detIDIdx)
                            detIDIdx += 1
                            If detID.Trim.Length > 0 Then
                                TORTERIOAcTools.BlockRefSetAttValue(pAcTrans, pblref.AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID, detID, False, False)
                            End If

                            ' For XY the block is also tipped a quarter turn about its own X axis
                            ' through its insertion point, after the plan rotation has been
                            ' applied.
                            If orientation = "XY" Then
                                pblref.TransformBy(Matrix3d.Rotation((Math.PI / 2), pblref.BlockTransform.CoordinateSystem3d.Xaxis, pblref.Position))
                            End If

                            ' Collects the new blocks so the optional display update can run after
                            ' the commit.
                            newPosList.Add(New DraroVexPositionBlock(newRotBl))
                        End If

                    Next

                    ' Commits before the Yes/No prompt, so the placed blocks stay even if the user
                    ' cancels the prompt or the display update fails.
                    pAcTrans.Commit()
                    pAcTrans.Dispose()
                    pAcTrans = Nothing

                    If cont Then
                        If newPosList.Count > 0 Then
                            msg = vbNewLine & TORTERIOTranslate.getStringTranslated("Create Detail-Display: [Yes/No]")
                            Dim p As New Autodesk.AutoCAD.EditorInput.PromptKeywordOptions(msg, "Y N")
                            p.AppendKeywordsToMessage = True
                            ' The default is the last answer, or Y when none is stored. The answer
                            ' is stored whenever a result came back, whatever its status, so an
                            ' empty answer makes the next default Y again.
                            Dim displayDetailsDef As String = My.Settings.PositionBlock_AlongPath_LastSelectedDisplayDetails
                            If displayDetailsDef.Trim.Length > 0 Then
                                p.Keywords.Default = displayDetailsDef
                            Else
                                p.Keywords.Default = "Y"
                            End If
                            p.AllowNone = False
                            Dim rp As PromptResult = pAcadDoc.Editor.GetKeywords(p)

                            If Not rp Is Nothing Then

                                If rp.Status = PromptStatus.OK OrElse rp.Status = PromptStatus.Keyword Then
                                    ' Any answer starting with Y, in any case, builds the detail
                                    ' display for every placed block. True is passed as the flag,
                                    ' as at the other call sites while the lock is held.
                                    If rp.StringResult.ToUpper.StartsWith("Y") Then
                                        For Each newPos As DraroVexPositionBlock In newPosList
                                            newPos.updateDisplayAtPosition(pAcadDoc, True)
                                        Next
                                    End If
                                End If
                            End If

                            If Not rp Is Nothing Then
                                My.Settings.PositionBlock_AlongPath_LastSelectedDisplayDetails = rp.StringResult
                                My.Settings.Save()
                            End If
                        End If  ' If newPosList.Count > 0 Then
                    End If
                End If

            Catch ex As Exception
                ' Catch-all for the whole command; a still-open transaction is disposed
                ' uncommitted in Finally.
                msg = TORTERIOTranslate.getStringTranslated("Unknown error in DraroVexArray.")
                ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVexArray",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally

                If Not pAcTrans Is Nothing Then
                    pAcTrans.Dispose()
                    pAcTrans = Nothing
                End If
                If Not pAcDocLock Is Nothing Then
                    pAcDocLock.Dispose()
                    pAcDocLock = Nothing
                End If

                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If

                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub

        ''' <summary>
        ''' Writes new station IDs into position blocks. The user sets a prefix, a start index and a
        ''' digit count, then either picks a curve to renumber all nearby positions in order along
        ''' it, or picks single positions one after another. The next index is saved, so a later run
        ''' continues the numbering.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_RenumberPositionIDs", Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace Or
                                                                            Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub DraroVex_RenumberPositionIDs()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
            Dim msg As String

            Dim cont As Boolean = True

            Try
                Dim prefix As String = ""
                If cont Then
                    ' Offers None and the last prefix as keywords but also accepts any typed text;
                    ' the translated None keyword means an empty prefix.
                    Dim p As New Autodesk.AutoCAD.EditorInput.PromptKeywordOptions(TORTERIOTranslate.getStringTranslated("Prefix to be used: "))
                    p.Keywords.Add(TORTERIOTranslate.getStringTranslated("None"))
                    p.Keywords.Add(My.Settings.PositionBlock_Renumber_Prefix)
                    p.AllowArbitraryInput = True
                    p.Keywords.Default = My.Settings.PositionBlock_Renumber_Prefix
                    Dim res As PromptResult = TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.GetKeywords(p)

                    If Not res Is Nothing AndAlso res.Status = PromptStatus.OK Then
                        If res.StringResult = TORTERIOTranslate.getStringTranslated("None") Then
                            prefix = ""
                        Else
                            prefix = res.StringResult.Trim
                        End If
                        My.Settings.PositionBlock_Renumber_Prefix = prefix
                        My.Settings.Save()
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("Invalid Prefix entered, function cancelled!")
                        ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        cont = False
                    End If
                End If

                Dim startIndex As Integer = -1
                If cont Then
                    ' The start index must be positive. The default is the last stored value,
                    ' which renumbering advances to the next free index.
                    Dim p As New Autodesk.AutoCAD.EditorInput.PromptIntegerOptions(TORTERIOTranslate.getStringTranslated("Start-Index and digits (001 means start at 1 and show 3 digits): "))
                    p.AllowNegative = False
                    p.AllowNone = False
                    p.AllowZero = False
                    If My.Settings.PositionBlock_Renumber_StartIndexValue > 0 Then
                        p.DefaultValue = My.Settings.PositionBlock_Renumber_StartIndexValue
                        p.UseDefaultValue = True
                    End If
                    Dim res As PromptIntegerResult = TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.GetInteger(p)

                    If Not res Is Nothing AndAlso res.Status = PromptStatus.OK AndAlso res.Value > 0 Then
                        My.Settings.PositionBlock_Renumber_StartIndexValue = res.Value
                        My.Settings.Save()
                        startIndex = res.Value
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("Invalid start-index entered, function cancelled!")
                        ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        cont = False
                    End If
                End If

                ' digits is a Format pattern of zeros. With 3 digits it is "000", so index 7
                ' becomes "007", while 1234 still prints in full as "1234".
                Dim digits As String = "000"
                If cont Then
                    Dim p As New Autodesk.AutoCAD.EditorInput.PromptIntegerOptions(TORTERIOTranslate.getStringTranslated("Number of digits: "))
                    p.Keywords.Add("1")
                    p.Keywords.Add("2")
                    p.Keywords.Add("3")
                    p.Keywords.Add("4")
                    p.AllowNegative = False
                    p.AllowNone = False
                    p.AllowZero = False
                    ' Keywords 1 to 4 are always offered; a stored count above 4 is offered as an
                    ' extra keyword so it can be chosen again.
                    If My.Settings.PositionBlock_Renumber_NumberOfDigits > 4 Then
                        p.Keywords.Add(My.Settings.PositionBlock_Renumber_NumberOfDigits.ToString)
                    End If
                    p.DefaultValue = My.Settings.PositionBlock_Renumber_NumberOfDigits
                    p.UseDefaultValue = True
                    Dim res As PromptIntegerResult = TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.GetInteger(p)

                    ' A keyword pick counts only if it yields a value above 0. The accepted count
                    ' is saved and turned into that many zeros.
                    If Not res Is Nothing AndAlso (res.Status = PromptStatus.OK OrElse res.Status = PromptStatus.Keyword) AndAlso res.Value > 0 Then
                        My.Settings.PositionBlock_Renumber_NumberOfDigits = res.Value
                        My.Settings.Save()
                        digits = StrDup(res.Value, "0")
                    Else
                        msg = TORTERIOTranslate.getStringTranslated("Invalid format/number of digits entered, function cancelled!")
                        ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        cont = False
                    End If
                End If

                Dim changesMade As Boolean = False
                Dim detailBorderFound As Boolean = False
                If cont Then
                    ' Curve is added with exactMatch False, so lines, polylines and other curve
                    ' subclasses are accepted. BlockReference is added with exactMatch True, which
                    ' admits only block references themselves.
                    Dim pPrEntOptY As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(TORTERIOTranslate.getStringTranslated("Select Position-block or Alignment: "))
                    pPrEntOptY.SetRejectMessage(TORTERIOTranslate.getStringTranslated("Entity selected is not a curve and not a block-insertion."))
                    pPrEntOptY.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Curve), False)
                    pPrEntOptY.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference), True)
                    pPrEntOptY.AllowNone = True
                    pPrEntOptY.AllowObjectOnLockedLayer = False

                    ' One lock and one transaction cover all picks in the loop; both are created
                    ' on the first valid pick.
                    Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
                    Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

                    Try
                        ' Repeats picks until the user presses Enter, cancels or picks a curve;
                        ' each valid single pick gets the next index.
                        Do While True
                            Dim pPrEntY As Autodesk.AutoCAD.EditorInput.PromptEntityResult = TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.GetEntity(pPrEntOptY)

                            Dim ent_Sel As ObjectId = ObjectId.Null
                            If Not pPrEntY Is Nothing AndAlso pPrEntY.Status = PromptStatus.OK AndAlso pPrEntY.ObjectId.IsValid Then
                                ent_Sel = pPrEntY.ObjectId
                            End If


                            If ent_Sel.IsValid Then
                                ' Set on any valid pick, even one that ends up renumbering
                                ' nothing; it decides whether the shared transaction is committed
                                ' after the loop.
                                changesMade = True


                                If pAcDocLock Is Nothing Then pAcDocLock = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LockDocument
                                If pAcTrans Is Nothing Then pAcTrans = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.TransactionManager.StartTransaction

                                Dim ent_Obj As Autodesk.AutoCAD.DatabaseServices.Entity = TryCast(pAcTrans.GetObject(pPrEntY.ObjectId, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)

                                If Not ent_Obj Is Nothing Then

                                    If TypeOf ent_Obj Is Curve Then
                                        'If the user selects an alignment/curve renumber all positions along it exceeding a certain TOL from the path
                                        Dim c As Autodesk.AutoCAD.DatabaseServices.Curve = TryCast(ent_Obj, Autodesk.AutoCAD.DatabaseServices.Curve)

                                        ' Positions are picked separately from the curve. Only
                                        ' those whose insertion point lies within
                                        ' PositionBlock_AlongPath_MaxDistToAlignment of the curve
                                        ' are renumbered.
                                        Dim spids As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = DraroVexPositionBlock.selectItems(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current,
                                                                                                                                                  TORTERIOTranslate.getStringTranslated("Select Position-blocks along alignment to renumber: "))

                                        If Not spids Is Nothing Then
                                            ' Keyed by distance along the curve, so iterating
                                            ' Values visits the positions from the curve's start
                                            ' to its end.
                                            Dim sDict As New SortedDictionary(Of Double, DraroVexPositionBlock)

                                            For Each spid As Autodesk.AutoCAD.DatabaseServices.ObjectId In spids
                                                Dim spvb As New DraroVexPositionBlock(spid)
                                                If Not spvb Is Nothing Then
                                                    ' Projects onto the curve without extending it. The
                                                    ' gap between insertion point and projection is
                                                    ' checked against the tolerance, and the distance
                                                    ' along the curve to the projection becomes the sort
                                                    ' key.
                                                    Dim pClosest As Point3d = c.GetClosestPointTo(spvb.BlRefInsPnt, False)
                                                    'if within a distance of ... units
                                                    If pClosest.DistanceTo(spvb.BlRefInsPnt) <= My.Settings.PositionBlock_AlongPath_MaxDistToAlignment Then
                                                        Dim d As Double = c.GetDistAtPoint(pClosest)
                                                        ' Two positions projecting to exactly the same
                                                        ' station cannot share a key. The second is reported
                                                        ' with its projected coordinates and left
                                                        ' unnumbered.
                                                        If sDict.ContainsKey(d) Then
                                                            msg = TORTERIOTranslate.getStringTranslated("Double Position-blocks at point on curve ")
                                                            ISHtools.TORTERIOMessaging.MessageAdd(msg & vbNewLine & "X: " & pClosest.X.ToString &
                                                                                                                                  vbNewLine & "Y: " & pClosest.Y.ToString &
                                                                                                                                  vbNewLine & "Z: " & pClosest.Z.ToString,
                                                                                                                                  "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                                                        Else
                                                            sDict.Add(d, spvb)
                                                        End If
                                                    Else
                                                        ' Positions beyond the tolerance are reported with
                                                        ' the suppressed message type and left unchanged.
                                                        msg = TORTERIOTranslate.getStringTranslated("Object to far away from alignment, ignored ")
                                                        ISHtools.TORTERIOMessaging.MessageAdd(msg & vbNewLine & "X: " & pClosest.X.ToString &
                                                                                                              vbNewLine & "Y: " & pClosest.Y.ToString &
                                                                                                              vbNewLine & "Z: " & pClosest.Z.ToString,
                                                                                                              "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBoxSuppressed, False, Nothing)
                                                    End If
                                                End If
                                            Next

                                            ' The border is looked up at the curve's start point,
                                            ' and the result applies to every position on this
                                            ' curve.
                                            Dim sddb As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.findDetailBorderBlock(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, c.StartPoint)

                                            If Not sddb Is Nothing AndAlso sddb.isValid Then
                                                detailBorderFound = True
                                            Else
                                                detailBorderFound = False
                                            End If

                                            For Each spvb As DraroVexPositionBlock In sDict.Values
                                                Dim pblRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = DirectCast(pAcTrans.GetObject(spvb.BlRefID, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockReference)

                                                ' The detail part of the new ID is each position's
                                                ' own DetailID attribute, not the ID of the border
                                                ' found above. The border only decides whether that
                                                ' part is included.
                                                Dim detailId As String = TORTERIOAcTools.BlockRefGetAttValue(pAcTrans, pblRef.AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID)
                                                Dim idCounter As String = Format(startIndex, digits)

                                                Dim idnew As String = ""

                                                If detailBorderFound Then
                                                    ' With prefix P, separator -, detail ID D3 and
                                                    ' counter 007, the result is P-D3-007; without a
                                                    ' border it is P-007.
                                                    idnew = prefix & My.Settings.AppGlobal_IDSeperator & detailId & My.Settings.AppGlobal_IDSeperator & idCounter
                                                Else
                                                    idnew = prefix & My.Settings.AppGlobal_IDSeperator & idCounter
                                                End If

                                                ' Strips leading separator characters left by an
                                                ' empty prefix, so with no prefix -007 becomes 007.
                                                ' An empty separator setting skips the loop.
                                                Do Until My.Settings.AppGlobal_IDSeperator = "" OrElse Not idnew.StartsWith(My.Settings.AppGlobal_IDSeperator)
                                                    idnew = Mid(idnew, 2)
                                                Loop

                                                TORTERIOAcTools.BlockRefSetAttValue(pAcTrans, pblRef.AttributeCollection, My.Settings.AppGlobal_ATTNAME_StationID, idnew, False, False)
                                                ' Marks the reference as graphically changed so the
                                                ' new attribute text is redrawn; the flush below
                                                ' queues the redraw.
                                                pblRef.RecordGraphicsModified(True)

                                                startIndex += 1

                                                changesMade = True
                                            Next
                                            If changesMade Then
                                                pAcTrans.TransactionManager.QueueForGraphicsFlush()
                                                ' Saved as the next start index, so the following
                                                ' run continues after the last number used.
                                                My.Settings.PositionBlock_Renumber_StartIndexValue = startIndex
                                                My.Settings.Save()
                                            End If

                                        End If  ' If Not spids Is Nothing Then

                                        ' Picking a curve ends the loop whether or not anything
                                        ' was renumbered.
                                        Exit Do

                                    ElseIf TypeOf ent_Obj Is BlockReference Then
                                        'If the user selects single positions just renumber them in defined order
                                        Dim pblRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = TryCast(pAcTrans.GetObject(ent_Obj.ObjectId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockReference)

                                        Dim spid As Autodesk.AutoCAD.DatabaseServices.ObjectId = ent_Obj.ObjectId
                                        ' Wraps the picked reference. If isValid is False it is
                                        ' not a position block and the pick is only reported, but
                                        ' it still counts as a change and the loop goes on.
                                        Dim spvb As New DraroVexPositionBlock(spid)

                                        If spvb Is Nothing OrElse Not spvb.isValid Then
                                            msg = TORTERIOTranslate.getStringTranslated("Selected object was not a Position-block.")
                                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(msg, True, False, True)
                                        Else

                                            'get DetailId (or create and store in object)
                                            Dim detailId As String = TORTERIOAcTools.BlockRefGetAttValue(pAcTrans, pblRef.AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID)
                                            Dim idCounter As String = Format(startIndex, digits)

                                            Dim idnew As String = ""

                                            ' For a single pick the border is looked up at the
                                            ' position's own insertion point, so each pick decides
                                            ' its own ID format.
                                            Dim sddb As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.findDetailBorderBlock(TORTERIOAcadConn.TORTERIOAcConn.AcadDocDatabase_Current, spvb.BlRefInsPnt)

                                            If Not sddb Is Nothing AndAlso sddb.isValid Then
                                                detailBorderFound = True
                                            Else
                                                detailBorderFound = False
                                            End If

                                            If detailBorderFound Then
                                                idnew = prefix & My.Settings.AppGlobal_IDSeperator & detailId & My.Settings.AppGlobal_IDSeperator & idCounter
                                            Else
                                                idnew = prefix & My.Settings.AppGlobal_IDSeperator & idCounter
                                            End If

                                            Do Until My.Settings.AppGlobal_IDSeperator = "" OrElse Not idnew.StartsWith(My.Settings.AppGlobal_IDSeperator)
                                                idnew = Mid(idnew, 2)
                                            Loop

                                            TORTERIOAcTools.BlockRefSetAttValue(pAcTrans, pblRef.AttributeCollection, My.Settings.AppGlobal_ATTNAME_StationID, idnew, False, False)
                                            pblRef.RecordGraphicsModified(True)
                                            pAcTrans.TransactionManager.QueueForGraphicsFlush()

                                            startIndex += 1

                                            changesMade = True

                                            ' Saved after each single pick, so the stored next
                                            ' index advances pick by pick.
                                            My.Settings.PositionBlock_Renumber_StartIndexValue = startIndex
                                            My.Settings.Save()
                                        End If
                                    End If

                                End If

                            Else
                                Exit Do
                            End If
                        Loop

                        ' All picks are committed together here. An exception in any pick skips
                        ' this, and the Finally disposes the transaction, discarding every
                        ' attribute change of this run.
                        If Not pAcTrans Is Nothing AndAlso changesMade Then
                            pAcTrans.Commit()
                        End If

                    Catch ex As Exception
                        msg = TORTERIOTranslate.getStringTranslated("Error during renumbering, function cancelled!")
                        ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        cont = False
                    Finally
                        If Not pAcTrans Is Nothing Then
                            pAcTrans.Dispose()
                            pAcTrans = Nothing
                        End If

                        If Not pAcDocLock Is Nothing Then
                            pAcDocLock.Dispose()
                            pAcDocLock = Nothing
                        End If
                    End Try

                    ' Cancelling, pressing Enter on the first pick, or picking nothing valid
                    ' before leaving the loop all end here with the nothing-selected message.
                    If Not changesMade Then
                        msg = TORTERIOTranslate.getStringTranslated("Nothing selected for renumbering, function cancelled!")
                        ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        cont = False
                    End If

                End If

            Catch ex As Exception
                msg = TORTERIOTranslate.getStringTranslated("Unknown error while renumber ID's.")
                ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_RenumberPositionIDs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally
                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If

                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub


        ''' <summary>
        ''' Gives a picked position block a new detail ID and copies its current border, with the
        ''' border's sub-entities, to the right of the drawing. The copy gets the new ID, so the
        ''' position now refers to it, and the position's display is then rebuilt.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_CopySectionDetailBorderForPosition", Autodesk.AutoCAD.Runtime.CommandFlags.UsePickSet Or
                                                                                                 Autodesk.AutoCAD.Runtime.CommandFlags.Redraw)>
        Public Shared Sub DraroVex_CopySectionDetailBorderForPosition()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)


            Dim pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing

            Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Try
                Dim cont As Boolean = True

                pAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current

                Dim selPosBl As DraroVexPositionBlock = Nothing
                Dim selPosBlDetailId As String = ""
                If cont Then
                    ' Picking nothing or a non-position ends the command without a message.
                    selPosBl = DraroVexPositionBlock.selectItem(pAcadDoc)
                    If Not selPosBl Is Nothing AndAlso selPosBl.isValid Then
                        ' The old detail ID is kept before it is replaced, because the border to
                        ' copy is looked up by it.
                        selPosBlDetailId = selPosBl.DetailID
                    Else
                        cont = False
                    End If
                End If

                Dim newDetId As String = ""

                If cont Then
                    If pAcDocLock Is Nothing Then pAcDocLock = pAcadDoc.LockDocument
                    If pAcTrans Is Nothing Then pAcTrans = pAcadDoc.Database.TransactionManager.StartTransaction
                    ' The next free ID and the position's new attribute value are both written in
                    ' this transaction. If setDetailID returns False, the command stops and
                    ' nothing is committed.
                    newDetId = DraroVexDetailBorderBlock.getNextID(pAcadDoc.Database, pAcTrans)
                    cont = selPosBl.setDetailID(pAcTrans, newDetId)
                End If

                If cont Then
                    ' If no border carries the old ID, cont becomes False and the transaction is
                    ' never committed, so the position's ID change is rolled back in Finally.
                    Dim sddb As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.findDetailBorderBlock(selPosBlDetailId)

                    If Not sddb Is Nothing Then

                        ' The border's own ID is added to the sub-entity IDs, so one clone call
                        ' copies the border and its contents together.
                        Dim eIDs As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = If(sddb.DetailSubEntities, New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection)
                        eIDs.Add(sddb.BlRefID)

                        ' Shifts the copy right so its left edge lies 10 units past the drawing
                        ' extents. With Extmax.X 500 and a border minimum X of 120, dist is 390
                        ' and the copy's minimum X lands at 510.
                        Dim dist As Double = pAcadDoc.Database.Extmax.X - sddb.BlRefExtents.MinPoint.X + 10

                        Dim mtx As Autodesk.AutoCAD.Geometry.Matrix3d = Autodesk.AutoCAD.Geometry.Matrix3d.Displacement(New Autodesk.AutoCAD.Geometry.Vector3d(dist, 0, 0))

                        'copy objects and transform them
                        Dim newidmap As New Autodesk.AutoCAD.DatabaseServices.IdMapping

                        ' Clones into the same owner space as the border. newidmap maps each
                        ' original ID to its clone, which the loop uses to move the clones and
                        ' find the copied border.
                        pAcadDoc.Database.DeepCloneObjects(eIDs, sddb.BlSpaceID, newidmap, False)


                        For Each oldid As Autodesk.AutoCAD.DatabaseServices.ObjectId In eIDs
                            ' Iterating the originals and looking up each clone in the map moves
                            ' only the clones and leaves the originals in place.
                            Dim idToTransform As Autodesk.AutoCAD.DatabaseServices.ObjectId = newidmap.Item(oldid).Value
                            Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = TryCast(pAcTrans.GetObject(newidmap.Item(oldid).Value, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Entity)

                            ent.TransformBy(mtx)

                            ' Compares handles to find the original border among the cloned IDs;
                            ' only its clone gets the new detail ID.
                            If oldid.Handle.Value = sddb.BlRefID.Handle.Value Then

                                TORTERIOAcTools.BlockRefSetAttValue(pAcTrans, DirectCast(ent, Autodesk.AutoCAD.DatabaseServices.BlockReference).AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID, newDetId, False, False)
                                ' Refreshes the shared DetailBorderBlocks cache. The entry for the
                                ' original is removed and rebuilt, and the clone is added under
                                ' its own ID, so later lookups by ID see both borders.
                                If DraroVexDetailBorderBlock.DetailBorderBlocks.ContainsKey(oldid) Then
                                    DraroVexDetailBorderBlock.DetailBorderBlocks.Remove(oldid)
                                End If
                                Dim origBorder As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.getCreateItem(oldid)
                                If Not origBorder Is Nothing AndAlso origBorder.isValid Then
                                    DraroVexDetailBorderBlock.DetailBorderBlocks.Add(oldid, origBorder)
                                End If
                                Dim cloneBorder As DraroVexDetailBorderBlock = DraroVexDetailBorderBlock.getCreateItem(idToTransform)
                                If Not cloneBorder Is Nothing AndAlso cloneBorder.isValid Then
                                    DraroVexDetailBorderBlock.DetailBorderBlocks.Add(idToTransform, cloneBorder)
                                End If

                                Diagnostics.Debug.Print("")
                            End If
                        Next


                        ' Commits before the display update, so that update sees the committed
                        ' clone.
                        pAcTrans.Commit()
                        pAcTrans.Dispose()
                        pAcTrans = Nothing


                        ' The flag passed is True here, since the lock taken above is still held.
                        selPosBl.updateDisplayAtPosition(pAcadDoc, Not pAcDocLock Is Nothing)
                    Else
                        cont = False
                    End If
                End If


            Catch ex As Exception
                Dim msg As String = TORTERIOTranslate.getStringTranslated("Unknown error in DraroVex_CopySectionDetailBorderForPosition.")
                ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_CopySectionDetailBorderForPosition",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally

                If Not pAcTrans Is Nothing Then
                    pAcTrans.Dispose()
                    pAcTrans = Nothing
                End If
                If Not pAcDocLock Is Nothing Then
                    pAcDocLock.Dispose()
                    pAcDocLock = Nothing
                End If

                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If

                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub

        ''' <summary>
        ''' Delegates to DraroVexSolidTools.SolidIntersections; only the error handling and message
        ''' display happen here.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_findIntersections", Autodesk.AutoCAD.Runtime.CommandFlags.UsePickSet Or
                                                                               Autodesk.AutoCAD.Runtime.CommandFlags.Redraw)>
        Public Shared Sub DraroVex_findIntersections()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
            Try
                DraroVexSolidTools.SolidIntersections()
            Catch ex As Exception
                ISHtools.TORTERIOMessaging.MessageAdd("Unknown error in 'findIntersections'.", "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_findIntersections",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            End Try
            If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
            End If
            TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
        End Sub

        ''' <summary>
        ''' Erases every 3D solid on the intersection result layer, whose name getLayernameCombined
        ''' builds from the DisplayResultIntersection_LAYNAME setting.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_eraseIntersections", Autodesk.AutoCAD.Runtime.CommandFlags.UsePickSet Or
                                                                                Autodesk.AutoCAD.Runtime.CommandFlags.Redraw)>
        Public Shared Sub DraroVex_eraseIntersections()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)

            Dim pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing

            Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Try
                pAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                pAcDocLock = pAcadDoc.LockDocument
                pAcTrans = pAcadDoc.Database.TransactionManager.StartTransaction

                Dim pLayerNameTarget As String = DraroVexTools.getLayernameCombined(My.Settings.DisplayResultIntersection_LAYNAME)
                ' The helper builds a selection set of 3DSOLID objects restricted to that layer.
                ' With no match the loop is skipped and the empty transaction is committed.
                Dim acSSet As Autodesk.AutoCAD.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(pAcadDoc.Editor, "3DSOLID", pLayerNameTarget, True, False, "")

                If Not acSSet Is Nothing AndAlso acSSet.Count > 0 Then
                    For Each soid As Autodesk.AutoCAD.DatabaseServices.ObjectId In acSSet.GetObjectIds()
                        If soid.IsValid AndAlso Not soid.IsErased Then
                            Dim sol As Autodesk.AutoCAD.DatabaseServices.DBObject = pAcTrans.GetObject(soid, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)
                            ' Opened for write in the shared transaction; the erasures become
                            ' permanent only with the Commit below.
                            sol.Erase()
                        End If
                    Next
                End If

                pAcTrans.Commit()
                pAcTrans.Dispose()
                pAcTrans = Nothing
            Catch ex As Exception
                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error while erasing the intersection solids."), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_eraseIntersections", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally
                If Not pAcTrans Is Nothing Then
                    pAcTrans.Dispose()
                    pAcTrans = Nothing
                End If
                If Not pAcDocLock Is Nothing Then
                    pAcDocLock.Dispose()
                    pAcDocLock = Nothing
                End If


                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try

        End Sub

        ''' <summary>
        ''' Rebuilds the displays of picked position blocks and section-detail borders, then
        ''' regenerates the drawing once.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_UpdateDisplay", Autodesk.AutoCAD.Runtime.CommandFlags.UsePickSet Or
                                                                            Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace Or
                                                                            Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub DraroVex_UpdateDisplay()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)

            Dim pAcadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Nothing

            Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Try
                pAcadDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                pAcDocLock = pAcadDoc.LockDocument
                pAcTrans = pAcadDoc.TransactionManager.StartTransaction

                ' Both block names are passed as one string joined with ";", so one selection can
                ' hold references of either kind.
                Dim acSSet As ObjectIdCollection = TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(pAcadDoc.Editor, pAcTrans,
                                                                                                  My.Settings.PositionBlock_BLNAME & ";" & My.Settings.SectionDetailBorder_BLNAME, "*",
                                                                                                  True, True,
                                                                                                  TORTERIOTranslate.getStringTranslated("Select Position block(s) and/or SectionDetailBorder object(s) to update: "))
                If Not acSSet Is Nothing AndAlso acSSet.Count > 0 Then
                    If Not pAcTrans Is Nothing Then
                        ' The transaction is only needed for the selection and is disposed before
                        ' the updates; the lock stays held through the loop.
                        pAcTrans.Dispose()
                        pAcTrans = Nothing
                    End If
                    Dim gotSectionInfo As Boolean = False
                    For Each soid As Autodesk.AutoCAD.DatabaseServices.ObjectId In acSSet
                        ' Each ID is tried first as a position block and, if not valid as one, as
                        ' a border block; IDs that are neither are skipped silently.
                        Dim pos As New DraroVexPositionBlock(soid)
                        If Not pos Is Nothing AndAlso pos.isValid Then
                            pos.updateDisplayAtPosition(pAcadDoc, True)
                            gotSectionInfo = True
                        Else
                            Dim sec As New DraroVexDetailBorderBlock(soid)
                            If Not sec Is Nothing AndAlso sec.isValid Then
                                sec.getBlockTabRecFromSubEntities(False, Nothing)
                                gotSectionInfo = True
                            Else
                            End If
                        End If
                    Next
                    If gotSectionInfo Then
                        ' Regenerates all viewports once, and only when at least one object was
                        ' updated.
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendCommand("_REGENALL" & vbCr)
                    Else
                        ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("No valid objects selected, function cancelled."), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                    End If
                Else
                    ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("No valid objects selected, function cancelled."), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                End If
                If Not pAcTrans Is Nothing Then
                    pAcTrans.Dispose()
                    pAcTrans = Nothing
                End If

            Catch ex As Exception
                ISHtools.TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error in DraroVex_UpdateDisplay."), "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_UpdateDisplay",
                                                         ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally


                If Not pAcDocLock Is Nothing Then
                    pAcDocLock.Dispose()
                    pAcDocLock = Nothing
                End If


                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try

        End Sub

        ''' <summary>
        ''' Finds the position blocks near a picked curve and asks getAttPositions for the start and
        ''' end coordinates and length of each one's display block. It writes these to a CSV file in
        ''' station order.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("DraroVex_exportCoordinates", Autodesk.AutoCAD.Runtime.CommandFlags.UsePickSet Or
                                                                                Autodesk.AutoCAD.Runtime.CommandFlags.Redraw)>
        Public Shared Sub DraroVex_exportCoordinates()
            CommandCountID += 1

            Dim msgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox)
            Dim msg As String

            Dim pAcDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Dim pAcTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing

            Try
                ' The lock and transaction span the whole command, including the file dialog. The
                ' transaction is never committed, so it serves only for reading and is discarded
                ' in Finally.
                pAcDocLock = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.LockDocument
                pAcTrans = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.TransactionManager.StartTransaction()

                Dim cont As Boolean = True

                If cont Then
                    Dim pPrEntOptY As New Autodesk.AutoCAD.EditorInput.PromptEntityOptions(TORTERIOTranslate.getStringTranslated("Select Alignment: "))
                    pPrEntOptY.SetRejectMessage(TORTERIOTranslate.getStringTranslated("The selected entity is not a curve like object."))
                    pPrEntOptY.AddAllowedClass(GetType(Autodesk.AutoCAD.DatabaseServices.Curve), False)
                    pPrEntOptY.AllowNone = False
                    Dim pPrEntY As Autodesk.AutoCAD.EditorInput.PromptEntityResult = TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.GetEntity(pPrEntOptY)

                    ' With AllowNone False, pressing Enter does not return None; cancelling leaves
                    ' the command with no message.
                    If Not pPrEntY Is Nothing AndAlso pPrEntY.Status = PromptStatus.OK AndAlso pPrEntY.ObjectId.IsValid Then
                        Dim ent_Obj As Curve = TryCast(pAcTrans.GetObject(pPrEntY.ObjectId, OpenMode.ForRead), Curve)
                        If Not ent_Obj Is Nothing Then
                            Dim spids As ObjectIdCollection = DraroVexPositionBlock.selectItems(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current,
                                                                                                  TORTERIOTranslate.getStringTranslated("Select Position-blocks along alignment: "))

                            If Not spids Is Nothing Then
                                ' Uses the same projection and tolerance rules as the renumbering.
                                ' Positions are ordered by distance along the curve, exact
                                ' duplicate stations keep only the first, and distant ones are
                                ' skipped.
                                Dim sDict As New SortedDictionary(Of Double, DraroVexPositionBlock)

                                For Each spid As ObjectId In spids
                                    Dim spvb As New DraroVexPositionBlock(spid)
                                    If Not spvb Is Nothing Then
                                        Dim pClosest As Point3d = ent_Obj.GetClosestPointTo(spvb.BlRefInsPnt, False)
                                        'if within a distance of ... units
                                        If pClosest.DistanceTo(spvb.BlRefInsPnt) <= My.Settings.PositionBlock_AlongPath_MaxDistToAlignment Then
                                            Dim d As Double = ent_Obj.GetDistAtPoint(pClosest)
                                            If sDict.ContainsKey(d) Then
                                                msg = TORTERIOTranslate.getStringTranslated("Double Position-blocks at point on curve ")
                                                ISHtools.TORTERIOMessaging.MessageAdd(msg & vbNewLine & "X: " & pClosest.X.ToString &
                                                                                                          vbNewLine & "Y: " & pClosest.Y.ToString &
                                                                                                          vbNewLine & "Z: " & pClosest.Z.ToString,
                                                                                                          "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                                            Else
                                                sDict.Add(d, spvb)
                                            End If
                                        Else
                                            msg = TORTERIOTranslate.getStringTranslated("Object to far away from alignment, ignored ")
                                            ISHtools.TORTERIOMessaging.MessageAdd(msg & vbNewLine & "X: " & pClosest.X.ToString &
                                                                                                  vbNewLine & "Y: " & pClosest.Y.ToString &
                                                                                                  vbNewLine & "Z: " & pClosest.Z.ToString,
                                                                                                  "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBoxSuppressed, False, Nothing)
                                        End If
                                    End If
                                Next

                                Dim myPosInfo As New List(Of DraroVexPositionBlock.myAttPositions)

                                ' An empty sorted set only queues a suppressed message; myPosInfo
                                ' then stays empty and no dialog opens.
                                If Not sDict Is Nothing AndAlso sDict.Count > 0 Then
                                    Dim mSpc As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcTools.getModelSpace(pAcTrans, TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                                    For Each sb1 As DraroVexPositionBlock In sDict.Values

                                        ' Positions without a display block produce no rows.
                                        Dim pblRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = sb1.findDisplayAtPosition(TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current, pAcTrans)

                                        If Not pblRef Is Nothing Then
                                            ' Appends entries for this position to myPosInfo,
                                            ' tagged with the position's StationID.
                                            DraroVexPositionBlock.getAttPositions(pAcTrans, mSpc, pblRef, sb1.StationID, myPosInfo)
                                        Else
                                        End If
                                    Next
                                Else
                                    msg = TORTERIOTranslate.getStringTranslated("No objects found to export.")
                                    ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBoxSuppressed, False, Nothing)
                                End If


                                If Not myPosInfo Is Nothing AndAlso myPosInfo.Count > 0 Then
                                    ' A CSV filter with default extension csv; CheckFileExists is
                                    ' False so a new file name can be typed.
                                    Dim mySaveDiag As New System.Windows.Forms.SaveFileDialog
                                    mySaveDiag.CheckFileExists = False
                                    mySaveDiag.AddExtension = True
                                    mySaveDiag.CheckPathExists = True
                                    mySaveDiag.CreatePrompt = False
                                    mySaveDiag.DefaultExt = "csv"
                                    mySaveDiag.Filter = "CSV-files (*.csv)|*.csv"
                                    mySaveDiag.OverwritePrompt = True
                                    Dim myDiagRes As System.Windows.Forms.DialogResult
                                    myDiagRes = mySaveDiag.ShowDialog()
                                    ' Nothing is written when the dialog is cancelled.
                                    If myDiagRes = Windows.Forms.DialogResult.OK Then
                                        Dim fileName As String = mySaveDiag.FileName
                                        ' The dialog has already asked before overwriting, so an
                                        ' existing file is deleted. If the file is still there
                                        ' afterwards, the export stops with a message.
                                        If My.Computer.FileSystem.FileExists(fileName) Then My.Computer.FileSystem.DeleteFile(fileName)
                                        If Not My.Computer.FileSystem.FileExists(fileName) Then

                                            Dim filePath As String = My.Computer.FileSystem.GetParentPath(mySaveDiag.FileName)
                                            ' A missing folder is created; if it still does not
                                            ' exist afterwards, the export stops with a message
                                            ' naming the folder.
                                            If Not My.Computer.FileSystem.DirectoryExists(filePath) Then
                                                My.Computer.FileSystem.CreateDirectory(filePath)
                                            End If
                                            If My.Computer.FileSystem.DirectoryExists(filePath) Then
                                                Dim CsvSep As String = My.Settings.PntExport_CsvSep
                                                ' Chr(34) is the double quote that wraps the header
                                                ' names and the two ID columns; the separator comes
                                                ' from the PntExport_CsvSep setting.
                                                Dim CsvChar As String = Chr(34)

                                                Dim fil As System.IO.StreamWriter = Nothing
                                                Try
                                                    ' Opened with append False, so the file is written
                                                    ' fresh; the header row that follows names nine
                                                    ' columns.
                                                    fil = My.Computer.FileSystem.OpenTextFileWriter(fileName, False)

                                                    'write header
                                                    fil.WriteLine(CsvChar & "Station-ID" & CsvChar & CsvSep & _
                                                                  CsvChar & "Anker" & CsvChar & CsvSep & _
                                                                  CsvChar & "Start X" & CsvChar & CsvSep & _
                                                                  CsvChar & "Start Y" & CsvChar & CsvSep & _
                                                                  CsvChar & "Start Z" & CsvChar & CsvSep & _
                                                                  CsvChar & "Ende X" & CsvChar & CsvSep & _
                                                                  CsvChar & "Ende Y" & CsvChar & CsvSep & _
                                                                  CsvChar & "Ende Z" & CsvChar & CsvSep & _
                                                                  CsvChar & "Laenge" & CsvChar)

                                                    For Each sta1 As DraroVexPositionBlock.myAttPositions In myPosInfo
                                                        ' Entries without attribute positions produce no
                                                        ' row.
                                                        If sta1.hasAttPositions Then
                                                            ' Each row holds the quoted AlignmentStationID and
                                                            ' the quoted StationID, followed unquoted by the
                                                            ' start and end coordinate strings and the length
                                                            ' string as the entries format them.
                                                            Dim txtLine As String = CsvChar & sta1.AlignmentStationID & CsvChar & CsvSep
                                                            txtLine = txtLine & CsvChar & sta1.StationID & CsvChar & CsvSep
                                                            txtLine = txtLine & sta1.AttPosStart_XYZ & CsvSep
                                                            txtLine = txtLine & sta1.AttPosEnd_XYZ & CsvSep
                                                            txtLine = txtLine & sta1.AttDistLengthStr
                                                            fil.WriteLine(txtLine)
                                                        End If
                                                    Next

                                                    fil.Close()

                                                Catch ex As Exception
                                                    ' Closes the writer on error so the partly written
                                                    ' file is not left open.
                                                    If fil IsNot Nothing Then fil.Close()
                                                    msg = TORTERIOTranslate.getStringTranslated("Error writing CSV-file, function cancelled!" & vbNewLine & fileName)
                                                    ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                                                End Try
                                            Else
                                                msg = TORTERIOTranslate.getStringTranslated("Folder can't be created, function cancelled.")
                                                ISHtools.TORTERIOMessaging.MessageAdd(msg & vbNewLine & filePath, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                                            End If
                                        Else
                                            msg = TORTERIOTranslate.getStringTranslated("File already exists and can't be overwritten, function cancelled.")
                                            ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                                        End If
                                    End If
                                End If

                            End If

                        Else
                            msg = TORTERIOTranslate.getStringTranslated("Selected object is not a valid curve/alignment, function cancelled!")
                            ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
                        End If
                    End If

                End If

            Catch ex As Exception
                msg = TORTERIOTranslate.getStringTranslated("Unknown error while exporting coordinates.")
                ISHtools.TORTERIOMessaging.MessageAdd(msg, "TORTERIO.DraroVexLoad.DraroVexCommands.DraroVex_exportCoordinates", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, False, Nothing)
            Finally
                If Not pAcTrans Is Nothing Then
                    pAcTrans.Dispose()
                    pAcTrans = Nothing
                End If
                If Not pAcDocLock Is Nothing Then
                    pAcDocLock.Dispose()
                    pAcDocLock = Nothing
                End If

                If msgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox) Then
                    ISHtools.TORTERIOMessaging.MessagesShow(msgLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.MsgBox, Nothing, False, False)
                End If
                TORTERIOAcadConn.TORTERIOAcConn.AcSendCommandPrompt()
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Switches every toolstrip button on the three main toolstrips between icon-only and
    ''' icon-with-label to match AppGlobal_MenuShowLabels. Buttons in any other display style and
    ''' non-button items are left alone, and nothing happens until the main control is visible.
    ''' </summary>
    Friend Shared Sub updateGuiToolstripTextoptions()
        If Not pMainUI Is Nothing AndAlso pMainUI.Visible Then

            Dim tstripList As System.Windows.Forms.ToolStrip() = {pMainUI.TSTRIP_SectionDetailBorder, pMainUI.TSTRIP_SectionPosition, pMainUI.TSTRIP_SectionDisplayResults}

            For Each tstrip As System.Windows.Forms.ToolStrip In tstripList
                For Each itm As System.Windows.Forms.ToolStripItem In tstrip.Items
                    Dim btn As System.Windows.Forms.ToolStripButton = TryCast(itm, System.Windows.Forms.ToolStripButton)
                    If Not btn Is Nothing Then
                        ' A button changes only when its current style disagrees with the setting,
                        ' so running this twice changes nothing the second time.
                        If btn.DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.ImageAndText AndAlso Not My.Settings.AppGlobal_MenuShowLabels Then
                            btn.DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.Image
                        ElseIf btn.DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.Image AndAlso My.Settings.AppGlobal_MenuShowLabels Then
                            btn.DisplayStyle = Windows.Forms.ToolStripItemDisplayStyle.ImageAndText
                        End If
                    End If
                Next
            Next

        End If
    End Sub
End Class
