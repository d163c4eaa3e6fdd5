' Stand-in for the CAD host's managed API (Autodesk.AutoCAD.DatabaseServices): an in-memory drawing written
' from the plug-in's calls. Objects, symbol tables, block references with attributes, curves and transactions
' that undo on dispose without commit. A 3D solid is a union of axis-aligned boxes; a transform keeps the box
' around the moved corners, so a turned solid grows.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>
    ''' Each ObjectId holds the object itself, so id equality is reference identity and a null id
    ''' has no object. Database.AddObject hands out handles, sets the owner and joins the object to
    ''' the top transaction, while owners keep id lists that enumeration filters for erasure.
    ''' Transaction.GetObject snapshots an object and its attribute references through CopyState.
    ''' CopyState is a reflective field copy that duplicates lists and skips NonSerialized fields.
    ''' Abort writes those snapshots back and removes added objects in reverse order.
    ''' </summary>
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DwgVersion
        Current = 0
    End Enum

    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

    Public Structure Handle
        Private ReadOnly pValue As Long
        Public Sub New(ByVal value As Long)
            pValue = value
        End Sub
        Public ReadOnly Property Value As Long
            Get
                Return pValue
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Hex(pValue)
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(ByVal o As DBObject)
            Obj = o
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.pDatabase IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso (Obj.pErased OrElse Obj.pDatabase Is Nothing)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return If(Obj Is Nothing, Nothing, Obj.pDatabase)
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(If(Obj Is Nothing, 0, Obj.pHandle))
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(If(Obj Is Nothing, "", Obj.DxfName))
            End Get
        End Property
        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
        Public Overrides Function Equals(ByVal o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso DirectCast(o, ObjectId).Obj Is Obj
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj))
        End Function
        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Sub New(ByVal ids As ObjectId())
            For Each i As ObjectId In ids
                Add(i)
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ObjectEventArgs
        Inherits EventArgs
        Private ReadOnly pObj As DBObject
        Friend Sub New(ByVal o As DBObject)
            pObj = o
        End Sub
        Public ReadOnly Property DBObject As DBObject
            Get
                Return pObj
            End Get
        End Property
    End Class

    Public Delegate Sub ObjectEventHandler(ByVal sender As Object, ByVal e As ObjectEventArgs)

    Public Class IdPair
        Public Sub New(ByVal key As ObjectId, ByVal value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
    End Class

    Public Class IdMapping
        Implements IDisposable
        Private ReadOnly pPairs As New Dictionary(Of ObjectId, IdPair)
        Default Public ReadOnly Property Item(ByVal key As ObjectId) As IdPair
            Get
                Return pPairs(key)
            End Get
        End Property
        Friend Sub Add(ByVal pair As IdPair)
            pPairs(pair.Key) = pair
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

#Region "Objects"

    <Serializable()>
    Public MustInherit Class DBObject
        Implements IDisposable

        Friend pDatabase As Database
        Friend pHandle As Long
        Friend pOwnerId As ObjectId
        Friend pErased As Boolean
        <NonSerialized()> Friend pWriteEnabled As Boolean
        <NonSerialized()> Friend pDisposed As Boolean

        Friend MustOverride ReadOnly Property DxfName As String

        ''' <summary>Objects that change with this one (a reference's attributes).</summary>
        Friend Overridable Function Dependents() As IEnumerable(Of DBObject)
            Return New DBObject() {}
        End Function

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(pDatabase Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return pOwnerId
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return pWriteEnabled
            End Get
        End Property
        Public ReadOnly Property IsTransactionResident As Boolean
            Get
                Return pDatabase IsNot Nothing AndAlso pDatabase.TransactionManager.TopTransaction IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return pDisposed
            End Get
        End Property

        Public Sub [Erase]()
            [Erase](True)
        End Sub
        Public Sub [Erase](ByVal eraseIt As Boolean)
            ' No open-for-write check is made here; AutoCAD throws eNotOpenForWrite when an object
            ' opened for read is erased.
            pErased = eraseIt
        End Sub

        Public Sub UpgradeOpen()
            pWriteEnabled = True
        End Sub

        ''' <summary>A copy outside any drawing.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = CopyState()
            c.pDatabase = Nothing
            c.pHandle = 0
            c.pOwnerId = ObjectId.Null
            c.pErased = False
            Return c
        End Function

        Friend Function CopyState() As DBObject
            Dim c As DBObject = DirectCast(MemberwiseClone(), DBObject)
            CopyFields(Me, c)
            Return c
        End Function

        ''' <summary>Copies every field; lists are copied, not shared.</summary>
        Friend Shared Sub CopyFields(ByVal src As Object, ByVal dst As Object)
            Dim t As Type = src.GetType
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f As Reflection.FieldInfo In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    If f.IsNotSerialized Then Continue For
                    Dim v As Object = f.GetValue(src)
                    If v IsNot Nothing AndAlso v.GetType.IsGenericType AndAlso v.GetType.GetGenericTypeDefinition Is GetType(List(Of )) Then
                        v = Activator.CreateInstance(v.GetType, v)
                    End If
                    f.SetValue(dst, v)
                Next
                t = t.BaseType
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            pDisposed = True
        End Sub
    End Class

    Public Class Entity
        Inherits DBObject

        Friend pLayer As String = "0"
        Friend pMaterial As String = "Global"

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ENTITY"
            End Get
        End Property

        Public Property Layer As String
            Get
                Return pLayer
            End Get
            Set(ByVal value As String)
                ' Any string is accepted here, even a layer that does not exist; AutoCAD throws
                ' eKeyNotFound for a database-resident entity given a name missing from the layer
                ' table.
                pLayer = value
            End Set
        End Property

        Public Property LayerId As ObjectId
            Get
                If pDatabase Is Nothing Then Return ObjectId.Null
                Return pDatabase.LayerTable.Item(pLayer)
            End Get
            Set(ByVal value As ObjectId)
                pLayer = DirectCast(value.Obj, LayerTableRecord).Name
            End Set
        End Property

        Public Property Material As String
            Get
                Return pMaterial
            End Get
            Set(ByVal value As String)
                pMaterial = value
            End Set
        End Property

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New Runtime.Exception("eInvalidExtents")
            End Get
        End Property

        Public ReadOnly Property Bounds As Extents3d?
            Get
                Try
                    Return GeometricExtents
                Catch ex As System.Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public Overridable Sub TransformBy(ByVal transform As Matrix3d)
        End Sub

        Public Overridable Sub Explode(ByVal entitySet As DBObjectCollection)
            Throw New Runtime.Exception("eNotApplicable")
        End Sub

        ''' <summary>
        ''' Highlight and Unhighlight do nothing here, while AutoCAD changes how the entity is drawn
        ''' in the editor.
        ''' </summary>
        Public Sub Highlight()
        End Sub
        Public Sub Unhighlight()
        End Sub
        Public Sub RecordGraphicsModified(ByVal setModified As Boolean)
            If pDatabase IsNot Nothing AndAlso Not pWriteEnabled Then Throw New Runtime.Exception("eNotOpenForWrite")
        End Sub

        Friend Shared Function ExtentsOf(ByVal pts As IEnumerable(Of Point3d)) As Extents3d
            Dim ext As New Extents3d
            For Each p As Point3d In pts
                ext.AddPoint(p)
            Next
            Return ext
        End Function

        ''' <summary>The box around the eight corners of ext after the transform.</summary>
        Friend Shared Function TransformExtents(ByVal ext As Extents3d, ByVal m As Matrix3d) As Extents3d
            Dim a As Point3d = ext.MinPoint, b As Point3d = ext.MaxPoint
            Dim pts As New List(Of Point3d)
            For Each x As Double In {a.X, b.X}
                For Each y As Double In {a.Y, b.Y}
                    For Each z As Double In {a.Z, b.Z}
                        pts.Add(New Point3d(x, y, z).TransformBy(m))
                    Next
                Next
            Next
            Return ExtentsOf(pts)
        End Function
    End Class

#Region "Curves"

    ''' <summary>A curve is a chain of straight segments; its parameter runs from vertex to vertex.</summary>
    Public MustInherit Class Curve
        Inherits Entity

        Friend MustOverride Function Vertices() As List(Of Point3d)

        Public ReadOnly Property StartPoint As Point3d
            Get
                Return Vertices()(0)
            End Get
        End Property
        Public ReadOnly Property EndPoint As Point3d
            Get
                Dim v As List(Of Point3d) = Vertices()
                Return v(v.Count - 1)
            End Get
        End Property
        Public ReadOnly Property EndParam As Double
            Get
                ' For a Line this gives 1, since the parameter steps from vertex to vertex. An
                ' AutoCAD Line's parameter is the distance from its start, so there EndParam
                ' equals its length.
                Return Vertices().Count - 1
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return ExtentsOf(Vertices())
            End Get
        End Property

        Public Function GetDistanceAtParameter(ByVal value As Double) As Double
            Dim v As List(Of Point3d) = Vertices()
            Dim d As Double = 0
            For i As Integer = 0 To v.Count - 2
                If value <= i Then Exit For
                d += v(i).DistanceTo(v(i + 1)) * Math.Min(1.0, value - i)
            Next
            Return d
        End Function

        Public Function GetPointAtDist(ByVal value As Double) As Point3d
            Dim v As List(Of Point3d) = Vertices()
            If value < -0.000000001 OrElse value > GetDistanceAtParameter(EndParam) + 0.000000001 Then Throw New Runtime.Exception("eInvalidInput")
            For i As Integer = 0 To v.Count - 2
                Dim l As Double = v(i).DistanceTo(v(i + 1))
                If value <= l OrElse i = v.Count - 2 Then
                    Return v(i) + v(i).GetVectorTo(v(i + 1)) * If(l = 0, 0, Math.Min(value, l) / l)
                End If
                value -= l
            Next
            Return v(0)
        End Function

        Public Function GetDistAtPoint(ByVal point As Point3d) As Double
            Dim d As Double = 0, bestDist As Double = Double.MaxValue, bestAt As Double = 0
            Dim v As List(Of Point3d) = Vertices()
            For i As Integer = 0 To v.Count - 2
                Dim p As Point3d = ClosestOnSegment(v(i), v(i + 1), point)
                If p.DistanceTo(point) < bestDist - 0.000000001 Then
                    bestDist = p.DistanceTo(point)
                    bestAt = d + v(i).DistanceTo(p)
                End If
                d += v(i).DistanceTo(v(i + 1))
            Next
            If bestDist > 0.000001 Then Throw New Runtime.Exception("eInvalidInput")
            Return bestAt
        End Function

        ''' <summary>The point of the curve nearest to the given one.</summary>
        Public Function GetClosestPointTo(ByVal givenPoint As Point3d, ByVal extend As Boolean) As Point3d
            ' The extend argument is ignored, so the result always lies on the drawn segments. In
            ' AutoCAD, extend True can return a point on the curve extended past its ends.
            Dim v As List(Of Point3d) = Vertices()
            Dim best As Point3d = v(0)
            For i As Integer = 0 To v.Count - 2
                Dim p As Point3d = ClosestOnSegment(v(i), v(i + 1), givenPoint)
                If p.DistanceTo(givenPoint) < best.DistanceTo(givenPoint) Then best = p
            Next
            Return best
        End Function

        ''' <summary>The tangent at the point, as long as the segment it lies on.</summary>
        Public Function GetFirstDerivative(ByVal point As Point3d) As Vector3d
            Dim v As List(Of Point3d) = Vertices()
            Dim bestI As Integer = 0, bestDist As Double = Double.MaxValue
            For i As Integer = 0 To v.Count - 2
                Dim dist As Double = ClosestOnSegment(v(i), v(i + 1), point).DistanceTo(point)
                If dist < bestDist - 0.000000001 Then
                    bestDist = dist
                    bestI = i
                End If
            Next
            Return v(bestI).GetVectorTo(v(bestI + 1))
        End Function

        Friend Shared Function ClosestOnSegment(ByVal a As Point3d, ByVal b As Point3d, ByVal p As Point3d) As Point3d
            Dim ab As Vector3d = a.GetVectorTo(b)
            Dim l2 As Double = ab.DotProduct(ab)
            If l2 = 0 Then Return a
            Dim t As Double = Math.Max(0, Math.Min(1, a.GetVectorTo(p).DotProduct(ab) / l2))
            Return a + ab * t
        End Function
    End Class

    Public Class Line
        Inherits Curve

        Friend pStart As Point3d
        Friend pEnd As Point3d

        Public Sub New()
        End Sub
        Public Sub New(ByVal pointer1 As Point3d, ByVal pointer2 As Point3d)
            pStart = pointer1
            pEnd = pointer2
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Point3d)
            Return New List(Of Point3d) From {pStart, pEnd}
        End Function

        Public Function GetGeCurve() As Curve3d
            Return New LineSegment3d(pStart, pEnd)
        End Function

        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            pStart = pStart.TransformBy(transform)
            pEnd = pEnd.TransformBy(transform)
        End Sub
    End Class

    Public Class Polyline
        Inherits Curve

        Friend pPoints As New List(Of Point3d)

        Public Sub New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Point3d)
            Return pPoints
        End Function

        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            pPoints = pPoints.ConvertAll(Function(p) p.TransformBy(transform))
        End Sub
    End Class

#End Region

#Region "Text and attributes"

    Public Class DBText
        Inherits Entity

        Friend pPosition As Point3d
        Friend pText As String = ""
        Friend pHeight As Double = 2.5

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        Public Property Position As Point3d
            Get
                Return pPosition
            End Get
            Set(ByVal value As Point3d)
                pPosition = value
            End Set
        End Property
        Public Property TextString As String
            Get
                Return pText
            End Get
            Set(ByVal value As String)
                pText = value
            End Set
        End Property

        ''' <summary>A box as wide as the text's characters and as high as the text.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                ' The width is 0.8 times the height per character, with at least one character,
                ' not font metrics as in AutoCAD: "AB" at height 2.5 gives a box 4.0 wide and 2.5
                ' high.
                Return New Extents3d(pPosition, pPosition + New Vector3d(Math.Max(1, pText.Length) * pHeight * 0.8, pHeight, 0))
            End Get
        End Property

        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            pPosition = pPosition.TransformBy(transform)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Friend pTag As String = ""
        Friend pPrompt As String = ""

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property
        Public Property Tag As String
            Get
                Return pTag
            End Get
            Set(ByVal value As String)
                pTag = value.ToUpper
            End Set
        End Property
        Public Property Prompt As String
            Get
                Return pPrompt
            End Get
            Set(ByVal value As String)
                pPrompt = value
            End Set
        End Property
    End Class

    Public Class AttributeReference
        Inherits DBText

        Friend pTag As String = ""

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property
        Public Property Tag As String
            Get
                Return pTag
            End Get
            Set(ByVal value As String)
                pTag = value.ToUpper
            End Set
        End Property

        Public Sub SetAttributeFromBlock(ByVal attDef As AttributeDefinition, ByVal blockTransform As Matrix3d)
            pTag = attDef.Tag
            pText = attDef.TextString
            pHeight = attDef.pHeight
            pLayer = attDef.Layer
            pPosition = attDef.Position.TransformBy(blockTransform)
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly pOwner As BlockReference
        Friend Sub New(ByVal owner As BlockReference)
            pOwner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pOwner.pAttributes.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As ObjectId
            Get
                Return pOwner.pAttributes(index)
            End Get
        End Property

        ''' <summary>The attribute becomes an object of the reference's drawing.</summary>
        Public Function AppendAttribute(ByVal attribute As AttributeReference) As ObjectId
            If pOwner.pDatabase Is Nothing Then Throw New Runtime.Exception("eNoDatabase")
            pOwner.pDatabase.AddObject(attribute, pOwner.ObjectId)
            pOwner.pAttributes.Add(attribute.ObjectId)
            Return attribute.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pOwner.pAttributes.FindAll(Function(i) Not i.IsErased).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

#End Region

    <Serializable()>
    Public Class BlockReference
        Inherits Entity

        Friend pBlockId As ObjectId
        Friend pTransform As Matrix3d = Matrix3d.Identity
        Friend pAttributes As New List(Of ObjectId)
        ''' <summary>Attribute copies of an exploded nested reference, appended with it.</summary>
        <NonSerialized()> Friend pPendingAttributes As List(Of AttributeReference)

        Public Sub New(ByVal position As Point3d, ByVal blockTableRecord As ObjectId)
            pBlockId = blockTableRecord
            pTransform = Matrix3d.Displacement(Point3d.Origin.GetVectorTo(position))
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property

        Friend Overrides Function Dependents() As IEnumerable(Of DBObject)
            Return pAttributes.ConvertAll(Function(i) i.Obj)
        End Function

        Public ReadOnly Property Name As String
            Get
                Return DirectCast(pBlockId.Obj, BlockTableRecord).Name
            End Get
        End Property
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return pBlockId
            End Get
        End Property
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return pBlockId
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                ' Always False here, so dynamic-block branches never run against this stub;
                ' AutoCAD gives True for references to dynamic blocks.
                Return False
            End Get
        End Property

        Public Property Position As Point3d
            Get
                Return pTransform.CoordinateSystem3d.Origin
            End Get
            Set(ByVal value As Point3d)
                pTransform = Matrix3d.Displacement(Position.GetVectorTo(value)) * pTransform
            End Set
        End Property

        ''' <summary>Angle of the reference's X axis in the world XY plane.</summary>
        Public Property Rotation As Double
            Get
                Return pTransform.CoordinateSystem3d.Xaxis.AngleOnPlane(New Plane())
            End Get
            Set(ByVal value As Double)
                pTransform = Matrix3d.Rotation(value - Rotation, Vector3d.ZAxis, Position) * pTransform
            End Set
        End Property

        Public WriteOnly Property ScaleFactors As Scale3d
            Set(ByVal value As Scale3d)
                Dim cs As CoordinateSystem3d = pTransform.CoordinateSystem3d
                pTransform = Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis,
                    cs.Origin, cs.Xaxis.GetNormal * value.X, cs.Yaxis.GetNormal * value.Y, cs.Zaxis.GetNormal * value.Z)
            End Set
        End Property

        Public Property BlockTransform As Matrix3d
            Get
                Return pTransform
            End Get
            Set(ByVal value As Matrix3d)
                pTransform = value
            End Set
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>The reference turns its attributes along with it.</summary>
        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            pTransform = transform * pTransform
            For Each a As DBObject In Dependents()
                DirectCast(a, Entity).TransformBy(transform)
            Next
            If pPendingAttributes IsNot Nothing Then pPendingAttributes.ForEach(Sub(a) a.TransformBy(transform))
        End Sub

        Friend Function DefinitionExtents() As Extents3d
            Dim ext As New Extents3d
            For Each id As ObjectId In DirectCast(pBlockId.Obj, BlockTableRecord)
                Dim ent As Entity = TryCast(id.Obj, Entity)
                If ent Is Nothing OrElse TypeOf ent Is AttributeDefinition Then Continue For
                Dim e As Extents3d? = ent.Bounds
                If e.HasValue Then ext.AddExtents(TransformExtents(e.Value, pTransform))
            Next
            Return ext
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim ext As Extents3d = DefinitionExtents()
                For Each a As DBObject In Dependents()
                    If Not a.pErased Then ext.AddExtents(DirectCast(a, Entity).GeometricExtents)
                Next
                Return ext
            End Get
        End Property

        ''' <summary>Transformed copies of the definition's entities; nested references carry copies of their attributes.</summary>
        Public Overrides Sub Explode(ByVal entitySet As DBObjectCollection)
            For Each id As ObjectId In DirectCast(pBlockId.Obj, BlockTableRecord)
                Dim ent As Entity = TryCast(id.Obj, Entity)
                If ent Is Nothing Then Continue For
                Dim c As Entity = DirectCast(ent.Clone(), Entity)
                Dim nested As BlockReference = TryCast(c, BlockReference)
                If nested IsNot Nothing Then
                    nested.pAttributes = New List(Of ObjectId)
                    nested.pPendingAttributes = New List(Of AttributeReference)
                    For Each a As DBObject In ent.Dependents()
                        If Not a.pErased Then nested.pPendingAttributes.Add(DirectCast(a.Clone(), AttributeReference))
                    Next
                End If
                c.TransformBy(pTransform)
                entitySet.Add(c)
            Next
        End Sub
    End Class

    Public Class Solid3d
        Inherits Entity

        ''' <summary>The solid is the union of these axis-aligned boxes.</summary>
        Friend pBoxes As New List(Of Extents3d)
        Private pRecordHistory As Boolean = True

        Public Sub New()
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "3DSOLID"
            End Get
        End Property

        Public Property RecordHistory As Boolean
            Get
                Return pRecordHistory
            End Get
            Set(ByVal value As Boolean)
                pRecordHistory = value
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If pBoxes.Count = 0 Then Throw New Runtime.Exception("eInvalidExtents")
                Dim ext As New Extents3d
                pBoxes.ForEach(Sub(b) ext.AddExtents(b))
                Return ext
            End Get
        End Property

        ''' <summary>A box keeps the axis-aligned box around its moved corners.</summary>
        Public Overrides Sub TransformBy(ByVal transform As Matrix3d)
            pBoxes = pBoxes.ConvertAll(Function(b) TransformExtents(b, transform))
        End Sub

        Public Function CheckInterference(ByVal otherSolid As Solid3d) As Boolean
            For Each a As Extents3d In pBoxes
                For Each b As Extents3d In otherSolid.pBoxes
                    If Overlap(a, b).HasValue Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>Unite and intersect work on the box lists; the other solid is left empty.</summary>
        Public Sub BooleanOperation(ByVal operation As BooleanOperationType, ByVal solid As Solid3d)
            Select Case operation
                Case BooleanOperationType.BoolUnite
                    pBoxes.AddRange(solid.pBoxes)
                Case BooleanOperationType.BoolIntersect
                    Dim res As New List(Of Extents3d)
                    For Each a As Extents3d In pBoxes
                        For Each b As Extents3d In solid.pBoxes
                            Dim o As Extents3d? = Overlap(a, b)
                            If o.HasValue Then res.Add(o.Value)
                        Next
                    Next
                    pBoxes = res
                Case Else
                    ' Subtraction throws here, whereas AutoCAD carries out BoolSubtract.
                    Throw New Runtime.Exception("eNotImplementedYet")
            End Select
            solid.pBoxes = New List(Of Extents3d)
        End Sub

        Private Shared Function Overlap(ByVal a As Extents3d, ByVal b As Extents3d) As Extents3d?
            Dim lo As New Point3d(Math.Max(a.MinPoint.X, b.MinPoint.X), Math.Max(a.MinPoint.Y, b.MinPoint.Y), Math.Max(a.MinPoint.Z, b.MinPoint.Z))
            Dim hi As New Point3d(Math.Min(a.MaxPoint.X, b.MaxPoint.X), Math.Min(a.MaxPoint.Y, b.MaxPoint.Y), Math.Min(a.MaxPoint.Z, b.MaxPoint.Z))
            If hi.X - lo.X > 0.000000001 AndAlso hi.Y - lo.Y > 0.000000001 AndAlso hi.Z - lo.Z > 0.000000001 Then Return New Extents3d(lo, hi)
            Return Nothing
        End Function
    End Class

#End Region

#Region "Symbol tables"

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Friend pName As String = ""
        Public Property Name As String
            Get
                Return pName
            End Get
            Set(ByVal value As String)
                pName = value
            End Set
        End Property
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend pRecords As New List(Of ObjectId)

        Public Function Has(ByVal key As String) As Boolean
            Return Not Item(key).IsNull
        End Function

        ''' <summary>Names are compared ignoring case; a missing name gives ObjectId.Null.</summary>
        Default Public ReadOnly Property Item(ByVal key As String) As ObjectId
            Get
                ' AutoCAD's indexer throws eKeyNotFound for a missing name, so code that tests the
                ' result for IsNull behaves differently there.
                Return pRecords.Find(Function(i) Not i.IsErased AndAlso String.Equals(DirectCast(i.Obj, SymbolTableRecord).Name, key, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function Add(ByVal value As SymbolTableRecord) As ObjectId
            ' Neither a duplicate name nor a table opened for read is refused here; AutoCAD throws
            ' eDuplicateRecordName or eNotOpenForWrite in those cases.
            pDatabase.AddObject(value, ObjectId)
            pRecords.Add(value.ObjectId)
            Return value.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pRecords.FindAll(Function(i) Not i.IsErased).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_TABLE"
            End Get
        End Property
    End Class

    Public Class LayerTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER_TABLE"
            End Get
        End Property
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Friend pColorIndex As Short = 7
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property
        Public Property Color As Colors.Color
            Get
                Return Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, pColorIndex)
            End Get
            Set(ByVal value As Colors.Color)
                pColorIndex = value.ColorIndex
            End Set
        End Property
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Public Const ModelSpace As String = "*Model_Space"
        Friend pEntities As New List(Of ObjectId)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                ' Any name starting with an asterisk counts here, including anonymous blocks; in
                ' AutoCAD only block records tied to a layout report True.
                Return pName.StartsWith("*")
            End Get
        End Property

        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return pEntities.Exists(Function(i) Not i.IsErased AndAlso TypeOf i.Obj Is AttributeDefinition)
            End Get
        End Property

        Public Function AppendEntity(ByVal entity As Entity) As ObjectId
            pDatabase.AddObject(entity, ObjectId)
            pEntities.Add(entity.ObjectId)
            Dim br As BlockReference = TryCast(entity, BlockReference)
            If br IsNot Nothing AndAlso br.pPendingAttributes IsNot Nothing Then
                br.pPendingAttributes.ForEach(Sub(a) br.AttributeCollection.AppendAttribute(a))
                br.pPendingAttributes = Nothing
            End If
            Return entity.ObjectId
        End Function

        ''' <summary>The references of this definition anywhere in the drawing.</summary>
        Public Function GetBlockReferenceIds(ByVal directOnly As Boolean, ByVal forceValidity As Boolean) As ObjectIdCollection
            ' directOnly and forceValidity are ignored. This finds only references whose own
            ' definition is this record, as AutoCAD does with directOnly True, and never the
            ' references of blocks that nest this one.
            Dim ids As New ObjectIdCollection
            For Each o As DBObject In pDatabase.pObjects
                Dim br As BlockReference = TryCast(o, BlockReference)
                If br IsNot Nothing AndAlso Not br.pErased AndAlso br.pBlockId.Obj Is Me Then ids.Add(br.ObjectId)
            Next
            Return ids
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pEntities.FindAll(Function(i) Not i.IsErased).GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

#End Region

#Region "Database and transactions"

    Public Class Database
        Implements IDisposable

        Friend pObjects As New List(Of DBObject)
        Private pNextHandle As Long = 1
        Private ReadOnly pTransactionManager As TransactionManager
        Friend BlockTable As BlockTable
        Friend LayerTable As LayerTable
        Private pClayer As ObjectId
        Private pFilename As String = ""

        Public Event ObjectAppended As ObjectEventHandler

        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
            pTransactionManager = New TransactionManager(Me)
            BlockTable = New BlockTable
            AddObject(BlockTable, ObjectId.Null)
            LayerTable = New LayerTable
            AddObject(LayerTable, ObjectId.Null)
            BlockTable.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            pClayer = LayerTable.Add(New LayerTableRecord With {.Name = "0"})
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTransactionManager
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BlockTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LayerTable.ObjectId
            End Get
        End Property
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                ' Always model space here; AutoCAD gives the paper space record when a layout is
                ' current.
                Return BlockTable.Item(BlockTableRecord.ModelSpace)
            End Get
        End Property
        Public Property Clayer As ObjectId
            Get
                Return pClayer
            End Get
            Set(ByVal value As ObjectId)
                pClayer = value
            End Set
        End Property
        Public ReadOnly Property Filename As String
            Get
                Return pFilename
            End Get
        End Property

        Private Function ModelSpaceExtents() As Extents3d
            Dim ext As New Extents3d
            For Each id As ObjectId In DirectCast(CurrentSpaceId.Obj, BlockTableRecord)
                Dim b As Extents3d? = DirectCast(id.Obj, Entity).Bounds
                If b.HasValue Then ext.AddExtents(b.Value)
            Next
            Return ext
        End Function
        Public ReadOnly Property Extmax As Point3d
            Get
                Return ModelSpaceExtents().MaxPoint
            End Get
        End Property

        ''' <summary>Gives the object a handle (keeping a given one) and reports it as appended.</summary>
        Friend Sub AddObject(ByVal obj As DBObject, ByVal owner As ObjectId)
            obj.pDatabase = Me
            If obj.pHandle = 0 Then obj.pHandle = pNextHandle
            pNextHandle = Math.Max(pNextHandle, obj.pHandle + 1)
            obj.pOwnerId = owner
            ' An appended object is write-enabled and joins the top transaction at once. In
            ' AutoCAD, a transaction tracks a new object only after AddNewlyCreatedDBObject.
            obj.pWriteEnabled = pTransactionManager.TopTransaction IsNot Nothing
            pObjects.Add(obj)
            If pTransactionManager.TopTransaction IsNot Nothing Then pTransactionManager.TopTransaction.pAdded.Add(obj)
            RaiseEvent ObjectAppended(Me, New ObjectEventArgs(obj))
        End Sub

        ''' <summary>Takes an object out of the drawing and out of its owner's list.</summary>
        Friend Sub RemoveObject(ByVal obj As DBObject)
            Dim id As ObjectId = obj.ObjectId
            Dim owner As DBObject = obj.pOwnerId.Obj
            If TypeOf owner Is BlockTableRecord Then DirectCast(owner, BlockTableRecord).pEntities.Remove(id)
            If TypeOf owner Is BlockReference Then DirectCast(owner, BlockReference).pAttributes.Remove(id)
            If TypeOf owner Is SymbolTable Then DirectCast(owner, SymbolTable).pRecords.Remove(id)
            pObjects.Remove(obj)
            obj.pDatabase = Nothing
        End Sub

        ''' <summary>New handles start above every handle a file gives.</summary>
        Friend Sub ReserveHandles(ByVal maxGiven As Long)
            pNextHandle = Math.Max(pNextHandle, maxGiven + 1)
        End Sub

        Friend Function FindHandle(ByVal handle As Long) As ObjectId
            Dim o As DBObject = pObjects.Find(Function(x) x.pHandle = handle)
            Return If(o Is Nothing, ObjectId.Null, o.ObjectId)
        End Function

        ''' <summary>Copies each object into the owner; a reference brings copies of its attributes.</summary>
        Public Sub DeepCloneObjects(ByVal identifiers As ObjectIdCollection, ByVal id As ObjectId, ByVal mapping As IdMapping, ByVal deferTranslation As Boolean)
            Dim owner As BlockTableRecord = DirectCast(id.Obj, BlockTableRecord)
            ' deferTranslation is ignored here.
            For Each src As ObjectId In identifiers
                Dim c As Entity = DirectCast(src.Obj.Clone(), Entity)
                Dim br As BlockReference = TryCast(c, BlockReference)
                If br IsNot Nothing Then
                    br.pAttributes = New List(Of ObjectId)
                    br.pPendingAttributes = New List(Of AttributeReference)
                    For Each a As DBObject In src.Obj.Dependents()
                        If Not a.pErased Then br.pPendingAttributes.Add(DirectCast(a.Clone(), AttributeReference))
                    Next
                End If
                owner.AppendEntity(c)
                mapping.Add(New IdPair(src, c.ObjectId))
            Next
        End Sub

        Public Shared Operator =(ByVal a As Database, ByVal b As Database) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As Database, ByVal b As Database) As Boolean
            Return a IsNot b
        End Operator

        Public Sub SaveAs(ByVal fileName As String, ByVal version As DwgVersion)
            ' The version argument is ignored, unlike AutoCAD, which saves in the requested
            ' format.
            DrawingFile.Write(Me, fileName)
            pFilename = fileName
        End Sub

        Friend Sub SetFilename(ByVal fileName As String)
            pFilename = fileName
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly pDatabase As Database
        Friend ReadOnly pStack As New List(Of Transaction)

        Friend Sub New(ByVal db As Database)
            pDatabase = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            pStack.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(pStack.Count = 0, Nothing, pStack(pStack.Count - 1))
            End Get
        End Property

        ''' <summary>
        ''' Does nothing here; AutoCAD queues a redraw of changed entities.
        ''' </summary>
        Public Sub QueueForGraphicsFlush()
        End Sub

        Friend ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Keeps the state of every object it opens and every object added while it is on top; disposed
    ''' without Commit it puts those states back and removes the added objects. A committed nested
    ''' transaction hands its records to the outer one.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly pManager As TransactionManager
        Friend ReadOnly pSnapshots As New Dictionary(Of DBObject, DBObject)
        Friend ReadOnly pAdded As New List(Of DBObject)
        Private pEnded As Boolean = False

        Friend Sub New(ByVal manager As TransactionManager)
            pManager = manager
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pManager
            End Get
        End Property

        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            Return GetObject(id, mode, False)
        End Function

        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, ByVal openErased As Boolean) As DBObject
            If id.IsNull Then Throw New Runtime.Exception("eNullObjectId")
            If id.IsErased AndAlso Not openErased Then Throw New Runtime.Exception("eWasErased")
            Keep(id.Obj)
            For Each d As DBObject In id.Obj.Dependents()
                Keep(d)
            Next
            If mode = OpenMode.ForWrite Then id.Obj.pWriteEnabled = True
            Return id.Obj
        End Function

        Private Sub Keep(ByVal o As DBObject)
            If Not pSnapshots.ContainsKey(o) AndAlso Not pAdded.Contains(o) Then pSnapshots.Add(o, o.CopyState())
        End Sub

        Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
            If add AndAlso Not pAdded.Contains(obj) AndAlso obj.pDatabase IsNot Nothing Then pAdded.Add(obj)
        End Sub

        Public Sub Commit()
            If pEnded Then Throw New Runtime.Exception("eInvalidTransaction")
            [End]()
            Dim outer As Transaction = pManager.TopTransaction
            If outer IsNot Nothing Then
                For Each kv As KeyValuePair(Of DBObject, DBObject) In pSnapshots
                    If Not outer.pSnapshots.ContainsKey(kv.Key) AndAlso Not outer.pAdded.Contains(kv.Key) Then outer.pSnapshots.Add(kv.Key, kv.Value)
                Next
                outer.pAdded.AddRange(pAdded)
            End If
        End Sub

        Public Sub Abort()
            If pEnded Then Return
            [End]()
            For Each kv As KeyValuePair(Of DBObject, DBObject) In pSnapshots
                DBObject.CopyFields(kv.Value, kv.Key)
            Next
            For i As Integer = pAdded.Count - 1 To 0 Step -1
                If pAdded(i).pDatabase IsNot Nothing Then pAdded(i).pDatabase.RemoveObject(pAdded(i))
            Next
        End Sub

        Private Sub [End]()
            If pManager.TopTransaction IsNot Me Then Throw New Runtime.Exception("eNotTopTransaction")
            pEnded = True
            pManager.pStack.Remove(Me)
            ' The outermost transaction closes what it opened; opened again, an object starts read-only.
            If pManager.pStack.Count = 0 Then
                For Each o As DBObject In pSnapshots.Keys.Concat(pAdded)
                    o.pWriteEnabled = False
                Next
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not pEnded Then Abort()
        End Sub
    End Class

#End Region

End Namespace

Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByAci = 195
    End Enum

    Public Class Color
        Private pIndex As Short
        Public Shared Function FromColorIndex(ByVal colorMethod As ColorMethod, ByVal colorIndex As Short) As Color
            ' colorMethod is ignored, so every color is read back as an index color; AutoCAD also
            ' builds ByLayer, ByBlock and other colors from the method given.
            Return New Color With {.pIndex = colorIndex}
        End Function
        Public ReadOnly Property ColorIndex As Short
            Get
                Return pIndex
            End Get
        End Property
    End Class

End Namespace
