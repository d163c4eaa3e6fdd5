' Wraps one AutoCAD block reference as a read-only snapshot that is taken once, in the
' constructor, inside a short transaction. That transaction reads the block name, owner space,
' layer, transform, insertion point and extents, plus the detail and station attribute values. The
' instance counts as usable only while the reference still exists and a non-empty detail value was
' read. setDetailID is the only member that writes back to the drawing, and it does so through a
' transaction the caller supplies. Two shared helpers, a 2D containment test and a cached culture,
' are available without an instance.
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput

Public Class DraroVexBaseObj

    ''' <summary>
    ''' These fields keep their defaults (null ObjectId, empty strings, default geometry) when the
    ''' constructor rejects its input, which makes isValid return False.
    ''' </summary>
    Private pBlRefID As ObjectId = New ObjectId()
    Private pBlName As String = ""
    Private pBlSpaceID As ObjectId = New ObjectId()
    Private pBlLayerID As ObjectId = New ObjectId()
    Private pBlTransMat As Matrix3d = New Matrix3d()
    Private pAttVal_DetailID As String = ""
    Private pAttVal_StationID As String = ""
    Private pBlRefInsPos As Point3d = New Point3d()
    Private pBlRefExtents As Extents3d = New Extents3d()
    ''' <summary>
    ''' -1 means no snapshot was taken; otherwise this holds the command counter value current at
    ''' construction, exposed through CacheCmdCountID.
    ''' </summary>
    Private pCacheCmdCountID As Integer = -1

    ''' <summary>
    ''' Friend, so other code in the assembly can replace the cached culture that SystemCultureInfo
    ''' would otherwise build.
    ''' </summary>
    Friend Shared pSystemCultureInfo As System.Globalization.CultureInfo = Nothing

    Public ReadOnly Property DetailID() As String
        Get
            ' The stored value is normally already trimmed and upper-cased, but setDetailID stores
            ' its argument unchanged, so normalisation is repeated here on every read.
            Return pAttVal_DetailID.Trim.ToUpper
        End Get
    End Property

    Public ReadOnly Property StationID() As String
        Get
            Return pAttVal_StationID.Trim.ToUpper
        End Get
    End Property

    Friend ReadOnly Property Database() As Database
        Get
            Database = pBlRefID.Database
        End Get
    End Property

    Friend Overridable ReadOnly Property isValid() As Boolean
        Get
            ' A reference whose detail attribute is blank or whitespace is treated as unusable
            ' even when the drawing object still exists.
            isValid = pBlRefID.IsValid AndAlso Not pBlRefID.IsErased AndAlso
                pBlRefID.Database IsNot Nothing AndAlso pAttVal_DetailID.Trim.Length > 0
        End Get
    End Property

    Friend ReadOnly Property BlRefID() As ObjectId
        Get
            BlRefID = pBlRefID
        End Get
    End Property

    Friend ReadOnly Property BlName() As String
        Get
            BlName = pBlName
        End Get
    End Property

    Friend ReadOnly Property BlSpaceID() As ObjectId
        Get
            BlSpaceID = pBlSpaceID
        End Get
    End Property

    Friend ReadOnly Property BlLayerID() As ObjectId
        Get
            BlLayerID = pBlLayerID
        End Get
    End Property

    Friend ReadOnly Property BlTransMat() As Matrix3d
        Get
            BlTransMat = pBlTransMat
        End Get
    End Property

    Friend ReadOnly Property AttVal_DetailID() As String
        Get
            AttVal_DetailID = pAttVal_DetailID
        End Get
    End Property

    Friend ReadOnly Property BlRefInsPnt() As Point3d
        Get
            Return pBlRefInsPos
        End Get
    End Property

    Friend ReadOnly Property BlRefExtents() As Extents3d
        Get
            BlRefExtents = pBlRefExtents
        End Get
    End Property

    Friend ReadOnly Property CacheCmdCountID() As Integer
        Get
            CacheCmdCountID = pCacheCmdCountID
        End Get
    End Property

    ''' <summary>
    ''' Requires an open transaction from the caller. Returns False when the snapshot is invalid or
    ''' the ID no longer opens as a block reference, and True when the value is unchanged or was
    ''' written.
    ''' </summary>
    Friend Function setDetailID(ByRef TrAct As Transaction,
                                ByVal NewID As String) As Boolean
        setDetailID = False

        If isValid Then
            ' The comparison is exact and case-sensitive against the normalised cache, so "abc"
            ' against a cached "ABC" counts as a change and triggers a write.
            If pAttVal_DetailID <> NewID Then
                Dim cBlRef As BlockReference = TryCast(TrAct.GetObject(pBlRefID, OpenMode.ForRead), BlockReference)
                If cBlRef IsNot Nothing Then
                    ' The cache takes NewID as given, without trimming or upper-casing. True is
                    ' returned once the reference opens, whatever the attribute helper does.
                    pAttVal_DetailID = NewID
                    Call TORTERIOAcTools.BlockRefSetAttValue(TrAct, cBlRef.AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID, NewID, False, False)
                    setDetailID = True
                End If
            Else
                setDetailID = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Inclusive 2D containment with Z ignored. Example: an entity spanning (0,0)-(10,5) lies
    ''' within (0,0)-(10,10) and gives True; one reaching x = 10.1 gives False.
    ''' </summary>
    Friend Shared Function isEntWithinExtents(ByRef Ent As Entity,
                                              ByRef Ext As Extents3d) As Boolean
        isEntWithinExtents = False

        Try
            ' GeometricExtents throws for entities that have no extents, such as empty geometry;
            ' the catch below logs this and reports False.
            Dim tEXT As Extents3d = Ent.GeometricExtents

            If tEXT.MinPoint.X >= Ext.MinPoint.X AndAlso tEXT.MinPoint.Y >= Ext.MinPoint.Y Then
                If tEXT.MaxPoint.X <= Ext.MaxPoint.X AndAlso tEXT.MaxPoint.Y <= Ext.MaxPoint.Y Then
                    isEntWithinExtents = True
                End If
            End If

        Catch ex As System.Exception
            Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Entity does not have valid extents."),
                                         "TORTERIO.DraroVexTools.isEntWithinExtents",
                                         ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
            isEntWithinExtents = False
        End Try

    End Function

    Public Sub New(ByRef BlRefID As ObjectId)

        ' The DXF name check limits the input to block references (INSERT) before any transaction
        ' is opened; other input only logs a message and leaves the defaults in place.
        If BlRefID.IsValid AndAlso BlRefID.ObjectClass.DxfName = "INSERT" AndAlso
            Not BlRefID.IsErased AndAlso BlRefID.Database IsNot Nothing Then

            ' The transaction is never committed, and disposing it ends it. That is enough here
            ' because the object is only read.
            Using Trans As Transaction = BlRefID.Database.TransactionManager.StartTransaction()
                Try
                    Dim blRef As BlockReference = TryCast(Trans.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
                    If blRef IsNot Nothing Then
                        pBlRefID = blRef.ObjectId
                        pBlName = TORTERIOAcTools.getBlockName(Trans, blRef, blRef.IsDynamicBlock).Trim.ToUpper
                        pBlSpaceID = blRef.OwnerId
                        pBlLayerID = blRef.LayerId
                        pBlTransMat = blRef.BlockTransform

                        ' Both attribute values are normalised once here, so DetailID and
                        ' StationID compare case-insensitively with values taken from other
                        ' snapshots.
                        pAttVal_DetailID = TORTERIOAcTools.BlockRefGetAttValue(Trans, blRef.AttributeCollection, My.Settings.AppGlobal_ATTNAME_DetailID).Trim.ToUpper
                        pAttVal_StationID = TORTERIOAcTools.BlockRefGetAttValue(Trans, blRef.AttributeCollection, My.Settings.AppGlobal_ATTNAME_StationID).Trim.ToUpper

                        ' Exact type match, so subclasses of DraroVexDetailBorderBlock take
                        ' the Bounds branch. Border blocks leave out attribute text so labels
                        ' do not widen the frame. If this fails, the extents stay at the
                        ' default Extents3d.
                        If Me.GetType().Equals(GetType(DraroVexDetailBorderBlock)) Then
                            'Bei Detail-Border Blöcken separat die Blockext ohne AttText Ref ermitteln
                            Dim LL, UR As Point3d
                            LL = New Point3d
                            UR = New Point3d

                            ' LL and UR are filled by the helper when it succeeds; on failure
                            ' pBlRefExtents keeps its default value.
                            If TORTERIOAcTools.getBlockRefExtentsWithoutAttReferences(blRef, LL, UR) Then
                                pBlRefExtents = New Extents3d(LL, UR)
                            Else
                                Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Error evaluating extents for Detail-Border block"),
                                                             "TORTERIO.DraroVexBaseObj.New",
                                                             Nothing, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
                            End If
                        Else
                            'Geändert am 13.09.2018: (neu) Statt GeometricExtents nun Bounds verwenden (z.B. bei Sh-Numbers 43)
                            pBlRefExtents = blRef.Bounds.GetValueOrDefault(New Extents3d)

                        End If

                        pBlRefInsPos = blRef.Position
                        ' Stamps the snapshot with the command counter value current at
                        ' construction, so later code can compare it with the current count.
                        pCacheCmdCountID = DraroVexLoad.DraroVexCommands.CommandCountID

                        blRef.Dispose()
                    Else
                        Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Invalid BlockRef-ObjectID (no valid blockreference) for new DraroVexBaseObj"),
                                                     "TORTERIO.DraroVexBaseObj.New",
                                                     Nothing, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
                        ' BlRefID is passed ByRef, so this also resets the caller's variable to a
                        ' null ObjectId.
                        BlRefID = Nothing
                    End If
                Catch ex As System.Exception
                    Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Unknown error creating DraroVexBaseObj-Instance from an existing block-reference."),
                                                 "TORTERIO.DraroVexBaseObj.New",
                                                 ex, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
                    ' Same reset of the caller's ObjectId after an unexpected error. Fields
                    ' assigned before the failure keep their values.
                    BlRefID = Nothing
                End Try
            End Using
        Else
            Call TORTERIOMessaging.MessageAdd(TORTERIOTranslate.getStringTranslated("Invalid BlockRef-ObjectID for new DraroVexBaseObj"),
                                         "TORTERIO.DraroVexBaseObj.New",
                                         Nothing, TORTERIOMessaging.MsgTypes.MsgErr, False, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Built lazily on first access from the current culture's name and then reused, so a later
    ''' change to the thread culture is not picked up.
    ''' </summary>
    Friend Shared ReadOnly Property SystemCultureInfo() As System.Globalization.CultureInfo
        Get
            If pSystemCultureInfo Is Nothing Then
                pSystemCultureInfo = System.Globalization.CultureInfo.GetCultureInfoByIetfLanguageTag(System.Globalization.CultureInfo.CurrentCulture.Name)
            End If
            Return pSystemCultureInfo
        End Get
    End Property

End Class
