' Lets the user view and edit the application's stored settings in a property grid, and export
' them to or import them from an XML file. The nested settings class holds no setting values of
' its own. Each property getter reads My.Settings, and each setter checks the value, writes
' My.Settings and saves at once, so the grid, the XML serializer and the rest of the program all
' see the same stored values. Export serializes an instance, which calls every getter. Import
' deserializes a file, which calls the setters and so writes the file's values into My.Settings.
' Both buttons note the last error-message ID before starting and, when finished, show only the
' error messages added after it.
Imports TORTERIO.TORTERIOTools
Public Class UC_AppSettings

    ''' <summary>
    ''' Settings wrapper shown in the grid and used for export. It is created on first Load and
    ''' replaced on import. Because it only forwards to My.Settings, replacing it does not change
    ''' which values are stored or displayed.
    ''' </summary>
    Private pSharedAppSettings As DraroVex_AppSettings = Nothing

#Region "  Control-Handling"

    Private Sub UC_AppSettings_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The instance is created only while the field is still Nothing, so a repeated Load keeps
        ' the existing instance and the grid stays bound to it.
        If pSharedAppSettings Is Nothing Then
            pSharedAppSettings = New DraroVex_AppSettings
        End If
        ' The grid builds its categories and labels from the attributes on DraroVex_AppSettings.
        ' Each accepted edit calls a setter that saves at once, so there is no separate save step.
        PG_AppSettings.SelectedObject = pSharedAppSettings
    End Sub

    ''' <summary>
    ''' Splits the panel into two equal-width buttons with a 5-pixel gap. The import button's Left
    ''' is computed from the export width alone, so the layout assumes the export button sits at the
    ''' panel's left edge.
    ''' </summary>
    Private Sub PAN_CmdButtons_Resize(sender As Object, e As EventArgs) Handles PAN_CmdButtons.Resize
        ' Worked example for a 200-pixel panel: the export width is CInt(100) - 3 = 97, the import
        ' Left is 97 + 5 = 102 and the import width is 97. CInt rounds halves to even, so a
        ' 201-pixel panel gives CInt(100.5) = 100 and the same widths.
        CMD_SettingsExport.Width = CInt(PAN_CmdButtons.Width / 2) - 3
        CMD_SettingsImport.Left = CMD_SettingsExport.Width + 5
        CMD_SettingsImport.Width = CMD_SettingsExport.Width
    End Sub

#End Region

#Region "  Data-Export and -Import"

    ''' <summary>
    ''' Asks for a target XML file, removes any existing file at that path, makes sure the folder
    ''' exists and writes the current settings with XmlSerializer. Failures are added to the message
    ''' list rather than shown directly. The Finally block closes the stream and then shows only the
    ''' errors raised during this click.
    ''' </summary>
    Private Sub CMD_SettingsExport_Click(sender As Object, e As EventArgs) Handles CMD_SettingsExport.Click

        ' Baseline for error reporting: any error message with a higher ID was raised by this
        ' export and is shown in the Finally block.
        Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.MsgError)
        ' Declared outside both Try blocks so the Finally block can close the stream whether
        ' serialization succeeded, failed or was never reached.
        Dim tFile As IO.FileStream = Nothing

        ' The inner Try/Catch logs a failure first. This outer Finally then does the cleanup, so a
        ' caught exception is already in the message list when the IDs are compared below.
        Try
            Dim tSerializer As System.Xml.Serialization.XmlSerializer
            Dim tFBDialog As System.Windows.Forms.SaveFileDialog
            Dim tDlgResult As System.Windows.Forms.DialogResult
            Dim tFile2Save As String
            Dim tDirect2Create As String

            Try
                tFBDialog = New System.Windows.Forms.SaveFileDialog
                ' CheckFileExists = False allows a new file name. OverwritePrompt makes the dialog
                ' ask before an existing file is reused. AddExtension with DefaultExt appends .xml
                ' when the user types a name without an extension.
                tFBDialog.CheckFileExists = False
                tFBDialog.AddExtension = True
                tFBDialog.CheckPathExists = True
                tFBDialog.CreatePrompt = False
                tFBDialog.DefaultExt = "xml"
                tFBDialog.Filter = "XML-files (*.xml)|*.xml"
                tFBDialog.OverwritePrompt = True
                tDlgResult = tFBDialog.ShowDialog()

                ' Cancelling or closing the dialog skips everything, so no file is written and no
                ' message is logged.
                If tDlgResult = DialogResult.OK Then
                    tFile2Save = tFBDialog.FileName
                    ' The user has already confirmed the overwrite in the dialog. The delete is
                    ' still required because the stream below is opened with FileMode.CreateNew,
                    ' which throws if the file already exists.
                    If My.Computer.FileSystem.FileExists(tFile2Save) Then
                        ' delete exists file
                        My.Computer.FileSystem.DeleteFile(tFile2Save)
                    End If
                    ' Checked again after the delete, so writing is attempted only when the path
                    ' is free. Otherwise the "already exists" error is logged.
                    If My.Computer.FileSystem.FileExists(tFile2Save) = False Then
                        ' file does not exist, create folder if necessary
                        tDirect2Create = My.Computer.FileSystem.GetParentPath(tFBDialog.FileName)
                        If My.Computer.FileSystem.DirectoryExists(tDirect2Create) = False Then
                            My.Computer.FileSystem.CreateDirectory(tDirect2Create)
                        End If
                        ' Checked again after the create attempt, so a folder that still does not
                        ' exist is reported as its own error rather than failing when the stream
                        ' is opened.
                        If My.Computer.FileSystem.DirectoryExists(tDirect2Create) Then
                            ' Serializing reads every public read/write property through its
                            ' getter, so the file holds the current My.Settings values. The
                            ' private message-title field is not written.
                            tSerializer = New System.Xml.Serialization.XmlSerializer(GetType(DraroVex_AppSettings))
                            ' CreateNew both creates and opens the file. The stream is left open
                            ' here and closed in the Finally block.
                            tFile = New System.IO.FileStream(tFile2Save, IO.FileMode.CreateNew)
                            tSerializer.Serialize(tFile, pSharedAppSettings)
                        Else
                            ' Logged as an error with no exception, so the Finally block shows it
                            ' together with any other new errors.
                            TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Folder can't be created, function cancelled.") & vbNewLine & tDirect2Create,
                                                    "TORTERIO.UC_AppSettings.CMD_SettingsExport", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("File already exists and can't be overwritten, function cancelled."),
                                                "TORTERIO.UC_AppSettings.CMD_SettingsExport", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                    End If
                End If
            Catch ex As Exception
                ' Any exception from the dialog, the file system or the serializer ends up here.
                ' The exception object is passed along with the translated text.
                TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error exporting application settings to XML-file."),
                                        "TORTERIO.UC_AppSettings.CMD_SettingsExport", ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            End Try

        Finally
            ' The stream is closed first, so the file is released before any collected messages
            ' are displayed.
            If tFile IsNot Nothing Then
                tFile.Close()
                tFile.Dispose()
                tFile = Nothing
            End If

            ' The message display appears only when this click added errors. A successful or
            ' cancelled export ends silently.
            If lastMsgID < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.MsgError) Then
                TORTERIOMessaging.MessagesShow(lastMsgID, TORTERIOMessaging.MsgTypes.MsgError, Nothing, False, False)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads a chosen XML file into a new settings instance. Deserialization assigns each element
    ''' it finds to the matching property, and that property's setter validates the value and saves
    ''' it to My.Settings. Importing therefore behaves like typing those values into the grid one by
    ''' one: an invalid value shows its message box and keeps the current setting, and properties
    ''' missing from the file are left unchanged.
    ''' </summary>
    Private Sub CMD_SettingsImport_Click(sender As Object, e As EventArgs) Handles CMD_SettingsImport.Click

        Dim tFile As IO.FileStream = Nothing
        ' Same baseline as in the export: error messages with a higher ID were raised during this
        ' import.
        Dim lastMsgID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.MsgError)

        Try
            Dim tFBDialog As System.Windows.Forms.OpenFileDialog
            Dim tDlgResult As System.Windows.Forms.DialogResult
            Dim Serializer As System.Xml.Serialization.XmlSerializer
            Dim tFile2Load As String

            Try
                tFBDialog = New System.Windows.Forms.OpenFileDialog
                ' CheckFileExists makes the dialog refuse names that do not exist, so OK normally
                ' comes back only with an existing file.
                tFBDialog.CheckFileExists = True
                tFBDialog.AddExtension = True
                tFBDialog.CheckPathExists = True
                tFBDialog.DefaultExt = "xml"
                tFBDialog.Filter = "XML-files (*.xml)|*.xml"
                tDlgResult = tFBDialog.ShowDialog

                If tDlgResult = DialogResult.OK Then
                    tFile2Load = tFBDialog.FileName
                    ' The file can still disappear between closing the dialog and this check. That
                    ' case is logged as an error instead of throwing.
                    If My.Computer.FileSystem.FileExists(tFile2Load) Then
                        Serializer = New System.Xml.Serialization.XmlSerializer(GetType(DraroVex_AppSettings))
                        ' The file is opened read-only. The stream is closed in the Finally block.
                        tFile = New IO.FileStream(tFile2Load, IO.FileMode.Open, IO.FileAccess.Read)
                        ' The grid still points at the previous instance. Since both instances
                        ' forward to My.Settings, the grid shows the imported values after the
                        ' refresh below.
                        pSharedAppSettings = CType(Serializer.Deserialize(tFile), DraroVex_AppSettings)

                        ' The setters have already saved each accepted value. This call saves once
                        ' more after the whole file has been read.
                        My.Settings.Save()
                        ' Makes the grid read every property through its getter again, and the
                        ' getters now return the imported values.
                        PG_AppSettings.Refresh()
                    Else
                        TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("File does  not exist or can't be opened for read, function cancelled."),
                                                "TORTERIO.UC_AppSettings.CMD_SettingsImport", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                    End If
                End If
            Catch ex As Exception
                ' A failure here, such as a file that is not valid settings XML, is shown directly
                ' in a message box. It is not added to the message list, so the check in the
                ' Finally block does not include it.
                MsgBox("Unbekannter Fehler bei Import der HMap-ConfigDaten" & vbNewLine & ex.Message)
            End Try

        Finally
            ' Releases the file before any logged messages are displayed.
            If tFile IsNot Nothing Then
                tFile.Close()
                tFile.Dispose()
                tFile = Nothing
            End If

            ' Shows only the errors logged during this import, such as the missing-file case.
            If lastMsgID < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.MsgError) Then
                TORTERIOMessaging.MessagesShow(lastMsgID, TORTERIOMessaging.MsgTypes.MsgError, Nothing, False, False)
            End If
        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Property-grid and XML view of the settings. Every getter reads My.Settings, and every setter
    ''' either rejects the value with a message box, leaving the stored setting unchanged, or writes
    ''' it and calls My.Settings.Save. Any number of instances can exist at once and all of them
    ''' show the same values.
    ''' </summary>
    <Serializable()>
    Public Class DraroVex_AppSettings


        ''' <summary>
        ''' Title for the rejection message boxes, translated once when an instance is created.
        ''' Because the field is private, XmlSerializer neither writes nor reads it.
        ''' </summary>
        Private pMsgBoxTitleStr_ERROR As String = TORTERIOTranslate.getStringTranslated("DraroVex - Error")

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to build an instance on import.
        ''' It touches no settings, so a new instance reflects whatever My.Settings holds at that
        ''' moment.
        ''' </summary>
        Sub New()
        End Sub

#Region "App-Settings"

#Region "  appSetting_AppGlobal_MenuShowLabels"
        ''' <summary>
        ''' Show Lables in menuetext, if true
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Menu - show labels")>
        <System.ComponentModel.Description("Selection to show the lables (true) or hide them (false) in the menu.")>
        <System.ComponentModel.Category("App-Settings")>
        Public Property AppGlobal_MenuShowLabels() As Boolean
            Get
                ' Read straight from My.Settings on every call. Nothing is cached in the instance.
                Return My.Settings.AppGlobal_MenuShowLabels
            End Get
            Set(ByVal value As Boolean)
                ' Only a real change saves and triggers the GUI update, so applying the same value
                ' again, for example during an import, does nothing.
                If value <> My.Settings.AppGlobal_MenuShowLabels Then
                    My.Settings.AppGlobal_MenuShowLabels = value
                    My.Settings.Save()

                    ' Runs after saving, once the new value is already stored in My.Settings.
                    DraroVexLoad.updateGuiToolstripTextoptions()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The global layer prefix may be empty. The character check runs on the untrimmed value,
        ''' while the value is stored trimmed, so leading and trailing blanks never reach the
        ''' setting as long as the check accepts them.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Layer Prefix (global)")>
        <System.ComponentModel.Description("Prefix for all layers created by the application (can be empty).")>
        <System.ComponentModel.Category("App-Settings")>
        Public Property AppGlobal_LayerPrefix() As String
            Get
                Return My.Settings.AppGlobal_LAYNAME_PREFIX
            End Get
            Set(ByVal value As String)
                ' On rejection the stored prefix stays as it was. The message lists the characters
                ' from DraroVexTools.pNotAllowedLayerChars.
                If DraroVexTools.containsInvalidLayerCharacters(value) Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Invalid characters in Layer Prefix. Not allowed characters are: ") & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.AppGlobal_LAYNAME_PREFIX = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Follows the same rules as the prefix: empty is allowed, the character check runs on the
        ''' untrimmed value, and the value is stored trimmed.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Layer Suffix (global)")>
        <System.ComponentModel.Description("Suffix for all layers created by the application (can be empty).")>
        <System.ComponentModel.Category("App-Settings")>
        Public Property AppGlobal_LayerSuffix() As String
            Get
                Return My.Settings.AppGlobal_LAYNAME_SUFFIX
            End Get
            Set(ByVal value As String)
                If DraroVexTools.containsInvalidLayerCharacters(value) Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Invalid characters in Layer Suffix. Not allowed characters are: ") & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.AppGlobal_LAYNAME_SUFFIX = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Selectable Units, specified in the application settings, comma separated list.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Angular Units")>
        <System.ComponentModel.Description("Angular units (only for application, not a replacement for the drawing setting!).")>
        <System.ComponentModel.Category("App-Settings")>
        <System.ComponentModel.TypeConverterAttribute(GetType(AngleTypeConverter))>
        Public Property AppGlobal_UnitSettings() As String
            Get
                ' The grid shows this value through AngleTypeConverter, which offers the options
                ' from My.Settings.AppGlobal_AngUnitOptions as a list.
                Return My.Settings.AppGlobal_AngUnits
            End Get
            Set(ByVal value As String)
                ' There is no check here, and every assignment saves, even an unchanged value.
                ' Grid input has already passed through AngleTypeConverter, which only produces a
                ' listed option or the current unit. An import, however, assigns the XML text as
                ' it is, because XmlSerializer does not use type converters.
                My.Settings.AppGlobal_AngUnits = value
                My.Settings.Save()
            End Set
        End Property

#End Region


#Region "  appSetting_PositionBlock_AlongPath_MaxDistToAlignment"

        ''' <summary>
        ''' Maximal distance an object can have from the alignment path/section line that will be taken into account for processing.
        ''' When an object has a greater distance to the alignment this object will be ignored for the current alignment.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Max. Distance to Alignment (selection)")>
        <System.ComponentModel.Description("This setting is used for selection of objects, if a distance between an object and an alignment is greater than this value it will be ignored for the current alignment.")>
        <System.ComponentModel.Category("App-Settings")>
        Public Property AppGlobal_MaxDistToAlignment() As Double
            Get
                Return My.Settings.PositionBlock_AlongPath_MaxDistToAlignment
            End Get
            Set(ByVal value As Double)
                ' Zero is accepted and negatives are rejected: -0.5 shows the message and keeps
                ' the old distance, while 0 is stored.
                If value < 0 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Max.-Dist to Alignment for selection has to be >= 0.0"),
                           MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.PositionBlock_AlongPath_MaxDistToAlignment = value
                    My.Settings.Save()
                End If
            End Set
        End Property

#End Region

#Region "  appSetting_SectionDetailBorder"

        ''' <summary>
        ''' Blockname to be used for inserting a section-detail-border block 
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("BlockName")>
        <System.ComponentModel.Description("Blockname that is used for inserting a section-detail-border block or to identify them in the drawing.")>
        <System.ComponentModel.Category("SectionDetailBorder")>
        Public Property SectionDetailBorder_BLNAME() As String
            Get
                Return My.Settings.SectionDetailBorder_BLNAME
            End Get
            Set(ByVal value As String)
                ' Blank or whitespace-only names are rejected. Other names are stored trimmed, so
                ' " ABC " is saved as "ABC".
                If value.Trim.Length = 0 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Blockname for DetailBorderBlock can't be empty"),
                           MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.SectionDetailBorder_BLNAME = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Layername to be used for inserting a section-detail-border block, global prefix and suffix will be added to that string.  
        ''' If this property is empty the section-border-block will be inserted onto the current layer.
        ''' If the layer does not exist in the current drawing, it will be created with the default settings.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("LayerName")>
        <System.ComponentModel.Description("Layername to be used for inserting a section-detail-border block, global prefix and suffix will be added to that string." & vbNewLine &
             "If this property is empty the SectionBorder-block will be inserted onto the current layer." & vbNewLine &
             "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("SectionDetailBorder")>
        Public Property SectionDetailBorder_LAYNAME() As String
            Get
                Return My.Settings.SectionDetailBorder_LAYNAME
            End Get
            Set(ByVal value As String)
                ' Unlike the block name, an empty value passes here. Only the character check can
                ' reject a value, and the stored value is trimmed.
                If DraroVexTools.containsInvalidLayerCharacters(value) Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Invalid characters in LayerName - SectionDetailBorder. Not allowed characters are: ") & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.SectionDetailBorder_LAYNAME = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Listed under SectionDetailBorder in the grid but stored in an AppGlobal setting. An
        ''' empty value is accepted, the character check runs on the untrimmed value, and the value
        ''' is stored trimmed.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("LayerName Detail")>
        <System.ComponentModel.Description("Layer used for creation of details within SectionDetailBorder, " &
                                           "these details will be transferred to the 3D displayed objects.")>
        <System.ComponentModel.Category("SectionDetailBorder")>
        Public Property AppGlobal_LayerDetail() As String
            Get
                Return My.Settings.AppGlobal_LAYNAME_Detail
            End Get
            Set(ByVal value As String)
                If DraroVexTools.containsInvalidLayerCharacters(value) Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Invalid characters in LayerName Detail. Not allowed characters are: ") & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.AppGlobal_LAYNAME_Detail = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("LayerName Detail-Hidden")>
        <System.ComponentModel.Description("Layer used for creation of details within SectionDetailBorder, " &
                                           "these details will NOT be transferred to the 3D displayed objects, so they are only displayed within the SectionDetailBorder.")>
        <System.ComponentModel.Category("SectionDetailBorder")>
        Public Property AppGlobal_LayerDetailHidden() As String
            Get
                Return My.Settings.AppGlobal_LAYNAME_DetailHidden
            End Get
            Set(ByVal value As String)
                ' Uses the same checks as the visible detail layer, and a rejection reuses that
                ' layer's message text.
                If DraroVexTools.containsInvalidLayerCharacters(value) Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Invalid characters in LayerName Detail. Not allowed characters are: ") & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.AppGlobal_LAYNAME_DetailHidden = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Prefix to the Section-ID, General-Usage
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("ID-Prefix")>
        <System.ComponentModel.Description("Prefix for Section-ID values." & vbNewLine &
                                           "Whenever the application creates a new Section-Detail-Block, it will give that a new ID, counted automatically, and use this prefix to fill the attribute.")>
        <System.ComponentModel.Category("SectionDetailBorder")>
        Public Property SectionDetailBorder_IDPrefix() As String
            Get
                Return My.Settings.SectionDetailBorder_IDPrefix
            End Get
            Set(ByVal value As String)
                ' Accepts any value, including an empty one. Only the surrounding blanks are
                ' removed before saving.
                My.Settings.SectionDetailBorder_IDPrefix = value.Trim
                My.Settings.Save()
            End Set
        End Property

#End Region

#Region "  appSetting_PositionBlock"

        ''' <summary>
        ''' Blockname to be used for inserting a position block 
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("BlockName")>
        <System.ComponentModel.Description("Blockname that is used for inserting a position block or to identify them in the drawing.")>
        <System.ComponentModel.Category("Position")>
        Public Property PositionBlock_BLNAME() As String
            Get
                Return My.Settings.PositionBlock_BLNAME
            End Get
            Set(ByVal value As String)
                ' Same rule as the section-detail-border block name: a blank value is rejected and
                ' a non-blank value is stored trimmed.
                If value.Trim.Length = 0 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Blockname for PositionBlock can't be empty"),
                           MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.PositionBlock_BLNAME = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Layername to be used for inserting a position block, global prefix and suffix will be added to that string.  
        ''' If this property is empty the position-block will be inserted onto the current layer.
        ''' If the layer does not exist in the current drawing, it will be created with the default settings.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("LayerName")>
        <System.ComponentModel.Description("Layername to be used for inserting a position block, global prefix and suffix will be added to that string." & vbNewLine &
             "If this property is empty the position-block will be inserted onto the current layer." & vbNewLine &
             "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("Position")>
        Public Property PositionBlock_LAYNAME() As String
            Get
                Return My.Settings.PositionBlock_LAYNAME
            End Get
            Set(ByVal value As String)
                ' Same rules as the other layer names: an empty value is accepted, disallowed
                ' characters are rejected, and the value is stored trimmed.
                If DraroVexTools.containsInvalidLayerCharacters(value) Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Invalid characters in LayerName - Position. Not allowed characters are: ") & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.PositionBlock_LAYNAME = value.Trim
                    My.Settings.Save()
                End If
            End Set
        End Property

#End Region

#Region "  appSetting_SolidIntersection"

        ''' <summary>
        ''' Layername to be used for inserting solidIntersections, global prefix and suffix will be added to that string.  
        ''' If the layer does not exist in the current drawing, it will be created with the default settings.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("3D-Solid Intersection LayerName")>
        <System.ComponentModel.Description("Layername to be used for 3D-Solid-Intersections, global prefix and suffix will be added to that string." & vbNewLine & _
             "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("Solid-Intersection")>
        Public Property SolidIntersection_LAYNAME() As String
            Get
                Return My.Settings.DisplayResultIntersection_LAYNAME
            End Get
            Set(ByVal value As String)
                Dim resString As String
                ' The empty check comes first, so a blank name always gets the "can't be empty"
                ' message. A non-empty name must also pass the character check before it is stored
                ' trimmed.
                If value.Trim.Length = 0 Then
                    resString = "3D-Solid Intersection LayerName can't be empty."
                    MsgBox(TORTERIOTranslate.getStringTranslated(resString) & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    If DraroVexTools.containsInvalidLayerCharacters(value) Then
                        resString = "Invalid characters in 3D-Solid Intersection LayerName. Not allowed characters are: "
                        MsgBox(TORTERIOTranslate.getStringTranslated(resString) & vbNewLine &
                                New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                    Else
                        My.Settings.DisplayResultIntersection_LAYNAME = value.Trim
                        My.Settings.Save()
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' LayerColor to be used for layer Solidintersection
        ''' If the layer does not exist in the current drawing, it will be created with the default settings.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("3D-Solid Intersection LayerColor")>
        <System.ComponentModel.Description("LayerColor to be used for Layer (for 3D-Solid-Intersection creation)." & vbNewLine &
          "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("Solid-Intersection")>
        Public Property SolidIntersection_LAYCOLOR() As Short
            Get
                Return My.Settings.DisplayResultIntersection_LAYCOLOR
            End Get
            Set(ByVal value As Short)
                ' Accepts only 1 to 255. For example, 0, -3 and 256 are rejected, while 7 is
                ' stored.
                If value <= 0 OrElse value > 255 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("3D-Solid Intersection LayerColor has to be in the range 1-255."),
                           MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.DisplayResultIntersection_LAYCOLOR = value
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Layername to be used for creation of centerlines, global prefix and suffix will be added to that string.
        ''' These centerlines are used to find intersections faster.
        ''' If the layer does not exist in the current drawing, it will be created with the default settings.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Centerline Layername")>
        <System.ComponentModel.Description("Layername to be used for the Centerline (Centerlines are needed to find intersections faster), global prefix and suffix will be added to that string." & vbNewLine & _
             "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("Solid-Intersection")>
        Public Property SolidIntersection_SupportLine_LAYNAME() As String
            Get
                Return My.Settings.DisplayResultIntersection_SupportLine_LAYNAME
            End Get
            Set(ByVal value As String)
                Dim resString As String
                ' Same two-step check as the intersection layer name: the empty check comes first,
                ' then the character check, and the value is stored trimmed.
                If value.Trim.Length = 0 Then
                    resString = "LayerName for Centerline can't be empty."
                    MsgBox(TORTERIOTranslate.getStringTranslated(resString) & vbNewLine &
                           New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    If DraroVexTools.containsInvalidLayerCharacters(value) Then
                        resString = "Invalid characters in LayerName for Centerline. Not allowed characters are: "
                        MsgBox(TORTERIOTranslate.getStringTranslated(resString) & vbNewLine &
                               New String(DraroVexTools.pNotAllowedLayerChars), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                    Else
                        My.Settings.DisplayResultIntersection_SupportLine_LAYNAME = value.Trim
                        My.Settings.Save()
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' This distance is used to find 3D-Solid intersections faster.
        ''' Centerlines are needed to find intersections.
        ''' These centerlines are used to find intersections faster.
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Centerline SearchDist.")>
        <System.ComponentModel.Description("This distance is used to find matching 3D-Solids faster (Centerlines are needed to find intersections faster).")>
        <System.ComponentModel.Category("Solid-Intersection")>
        Public Property SolidIntersection_SupportLine_Dist() As Double
            Get
                Return My.Settings.DisplayResultIntersection_SupportLine_PreselectionDist
            End Get
            Set(ByVal value As Double)
                ' The value must be strictly positive. Unlike the alignment distance, 0 is
                ' rejected here.
                If value <= 0 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("SearchDist for Centerline has to be > 0.0"),
                           MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.DisplayResultIntersection_SupportLine_PreselectionDist = value
                    My.Settings.Save()
                End If
            End Set
        End Property

#End Region

#Region "  appSetting_CSV-Export"

        ''' <summary>
        ''' Filter to find Points for export of the attribute/values of these blocks
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Attribute Tag Filter")>
        <System.ComponentModel.Description("Filter to find Attributes for CSV-Export, " &
                                           "the Attribute-TAG and WildChars should be used to find the attributes to be exported." & vbNewLine &
                                           "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("CSV-Export")>
        Public Property AttNameFilter() As String
            Get
                Return My.Settings.PntExport_AttTagFilter
            End Get
            Set(ByVal value As String)
                ' Whitespace-only input is rejected. An accepted value is stored without trimming,
                ' so " A* " keeps its blanks, unlike the layer and block names.
                If value.Trim.Length <= 0 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Attribute Tag Filter has to be assigned.") & vbNewLine &
                           TORTERIOTranslate.getStringTranslated("WildChars are ? and *"), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.PntExport_AttTagFilter = value
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Name/Tag of Attribute that specifies the start-point for length calculation
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Attribute Tag - Startpoint")>
        <System.ComponentModel.Description("Name/Tag of Attribute that specifies the start-point for length calculation." & vbNewLine &
                                           "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("CSV-Export")>
        Public Property AttTag_START() As String
            Get
                Return My.Settings.PntExport_AttTag_START
            End Get
            Set(ByVal value As String)
                ' Same rule as the tag filter: whitespace-only input is rejected, and an accepted
                ' value is stored without trimming.
                If value.Trim.Length <= 0 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Attribute Tag - Startpoint has to be assigned.") & vbNewLine &
                           TORTERIOTranslate.getStringTranslated("WildChars are ? and *"), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.PntExport_AttTag_START = value
                    My.Settings.Save()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Name/Tag of Attribute that specifies the end-point for length calculation
        ''' </summary>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.DisplayName("Attribute Tag - Endpoint")>
        <System.ComponentModel.Description("Name/Tag of Attribute that specifies the start-point for length calculation." & vbNewLine &
                                           "If the layer does not exist in the current drawing, it will be created with the default settings.")>
        <System.ComponentModel.Category("CSV-Export")>
        Public Property AttTag_END() As String
            Get
                Return My.Settings.PntExport_AttTag_END
            End Get
            Set(ByVal value As String)
                ' Same rule as the start tag: whitespace-only input is rejected, and an accepted
                ' value is stored without trimming.
                If value.Trim.Length <= 0 Then
                    MsgBox(TORTERIOTranslate.getStringTranslated("Attribute Tag - Endpoint has to be assigned.") & vbNewLine &
                           TORTERIOTranslate.getStringTranslated("WildChars are ? and *"), MsgBoxStyle.Critical, Me.pMsgBoxTitleStr_ERROR)
                Else
                    My.Settings.PntExport_AttTag_END = value
                    My.Settings.Save()
                End If
            End Set
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Turns the angular-units property into a drop-down of the options listed in
        ''' My.Settings.AppGlobal_AngUnitOptions, and maps grid text back to one of those options.
        ''' The option list is read in the constructor, so a converter instance keeps the list it
        ''' started with.
        ''' </summary>
        Private Class AngleTypeConverter
            Inherits System.ComponentModel.StringConverter

            Dim pAngUnitOptions() As String

            Public Sub New()
                'get angular units from settings (Values are stored as string, separated by ; 
                pAngUnitOptions = Split(My.Settings.AppGlobal_AngUnitOptions, ";")
            End Sub

            Public Overloads Overrides Function GetStandardValuesSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
                ' Returning True makes the grid offer the values from GetStandardValues as a
                ' drop-down. GetStandardValuesExclusive is not overridden, so the list is not
                ' exclusive and free text can still be typed; ConvertFrom handles that text.
                Return True
            End Function

            Public Overloads Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
                ' The drop-down shows exactly the split option array, in stored order.
                Return New StandardValuesCollection(pAngUnitOptions)
            End Function

            ' Set Value if acceptable 
            Public Overloads Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo,
                                                            value As Object) As Object
                ' Starts from the current stored unit so that text matching no option converts
                ' back to it. For example, with options "A;B" and a current unit of "A", typing
                ' "X" yields "A", and the setter saves "A" again.
                Dim result As String = My.Settings.AppGlobal_AngUnits
                ' Linear search where the first whole-string match wins, so duplicate options
                ' behave as one.
                For i As Integer = pAngUnitOptions.GetLowerBound(0) To pAngUnitOptions.GetUpperBound(0)
                    If pAngUnitOptions(i) = CStr(value) Then
                        result = pAngUnitOptions(i)
                        Exit For
                    End If
                Next
                Return result
            End Function 'ConvertFrom


            Public Overloads Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo,
                                                          value As Object,
                                                          destinationType As System.Type) As Object

                ' This initial value is always replaced: either by the matching option or, when
                ' nothing matches, by the base StringConverter result.
                Dim result As String = My.Settings.AppGlobal_AngUnits
                Dim notFound As Boolean = True
                For i As Integer = pAngUnitOptions.GetLowerBound(0) To pAngUnitOptions.GetUpperBound(0)
                    If pAngUnitOptions(i) = CStr(value) Then
                        result = pAngUnitOptions(i)
                        notFound = False
                        Exit For
                    End If
                Next
                ' A value outside the option list, such as a stored unit that was later removed
                ' from the options, is still converted for display by the base class instead of
                ' being swapped for a listed option.
                If notFound = True Then
                    result = MyBase.ConvertTo(context, culture, value, destinationType)
                End If
                Return result
            End Function 'ConvertTo
        End Class

    End Class


End Class
