' Stand-in for the CAD host's drawing file: a plain text drawing, one object a line, that a person can read.
'   LAYER name COLOR=1
'   BLOCK name ... END                      (a definition; its entities stand between)
'   ATTDEF TAG x,y,z VALUE=text PROMPT=text
'   LINE x,y,z x,y,z LAYER=l HANDLE=2A
'   PLINE x,y x,y ...                       (or x,y,z points)
'   BOX x,y,z x,y,z [x,y,z x,y,z ...]       (a 3D solid: one or more boxes, corner to corner) MATERIAL=m
'   INSERT name x,y,z ROT=deg SCALE=s LAYER=l TAG=value ...   (a general transform: XFORM= 12 numbers)
' Handles given are kept; others are numbered. Lines starting with # are comments; values with spaces are quoted.
Imports Autodesk.AutoCAD.Geometry
Imports System.Globalization

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Class DrawingFile

#Region "Read"

        Friend Shared Sub Read(ByVal db As Database, ByVal fileName As String)
            Dim lines As String() = IO.File.ReadAllLines(fileName)
            Dim maxHandle As Long = 0
            For Each l As String In lines
                For Each t As String In Tokens(l)
                    If t.ToUpper.StartsWith("HANDLE=") Then maxHandle = Math.Max(maxHandle, Convert.ToInt64(t.Substring(7), 16))
                Next
            Next
            db.ReserveHandles(maxHandle)
            Dim space As BlockTableRecord = DirectCast(db.CurrentSpaceId.Obj, BlockTableRecord)
            Dim model As BlockTableRecord = space
            For n As Integer = 0 To lines.Length - 1
                Dim tk As List(Of String) = Tokens(lines(n))
                If tk.Count = 0 OrElse tk(0).StartsWith("#") Then Continue For
                Dim opts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim args As New List(Of String)
                For Each t As String In tk.Skip(1)
                    Dim eq As Integer = t.IndexOf("="c)
                    If eq > 0 Then opts(t.Substring(0, eq)) = t.Substring(eq + 1) Else args.Add(t)
                Next
                Try
                    Select Case tk(0).ToUpper
                        Case "LAYER"
                            If Not db.LayerTable.Has(args(0)) Then db.LayerTable.Add(New LayerTableRecord With {.Name = args(0)})
                            If opts.ContainsKey("COLOR") Then DirectCast(db.LayerTable.Item(args(0)).Obj, LayerTableRecord).pColorIndex = Short.Parse(opts("COLOR"))
                        Case "BLOCK"
                            Dim b As New BlockTableRecord With {.Name = args(0)}
                            db.BlockTable.Add(b)
                            space = b
                        Case "END"
                            space = model
                        Case "ATTDEF"
                            Dim a As New AttributeDefinition With {.Tag = args(0), .Position = Pt(args(1))}
                            If opts.ContainsKey("VALUE") Then a.TextString = opts("VALUE")
                            If opts.ContainsKey("PROMPT") Then a.Prompt = opts("PROMPT")
                            Append(space, a, opts)
                        Case "LINE"
                            Append(space, New Line(Pt(args(0)), Pt(args(1))), opts)
                        Case "PLINE"
                            Dim pl As New Polyline
                            pl.pPoints.AddRange(args.ConvertAll(AddressOf Pt))
                            Append(space, pl, opts)
                        Case "BOX"
                            Dim s As New Solid3d
                            For i As Integer = 0 To args.Count - 2 Step 2
                                s.pBoxes.Add(New Extents3d(Pt(args(i)), Pt(args(i + 1))))
                            Next
                            If opts.ContainsKey("MATERIAL") Then s.Material = opts("MATERIAL")
                            Append(space, s, opts)
                        Case "INSERT"
                            ReadInsert(db, space, args, opts)
                        Case Else
                            Throw New FormatException("unknown object " & tk(0))
                    End Select
                Catch ex As System.Exception
                    Throw New FormatException(fileName & " line " & (n + 1) & ": " & ex.Message, ex)
                End Try
            Next
            db.SetFilename(fileName)
        End Sub

        Private Shared Sub Append(ByVal space As BlockTableRecord, ByVal ent As Entity, ByVal opts As Dictionary(Of String, String))
            If opts.ContainsKey("LAYER") Then ent.Layer = opts("LAYER")
            If opts.ContainsKey("HANDLE") Then ent.pHandle = Convert.ToInt64(opts("HANDLE"), 16)
            space.AppendEntity(ent)
        End Sub

        Private Shared Sub ReadInsert(ByVal db As Database, ByVal space As BlockTableRecord, ByVal args As List(Of String), ByVal opts As Dictionary(Of String, String))
            Dim btrId As ObjectId = db.BlockTable.Item(args(0))
            If btrId.IsNull Then Throw New FormatException("no block " & args(0))
            Dim br As New BlockReference(Point3d.Origin, btrId)
            If opts.ContainsKey("XFORM") Then
                Dim v As Double() = opts("XFORM").Split(","c).Select(Function(x) Double.Parse(x, CultureInfo.InvariantCulture)).ToArray
                br.BlockTransform = New Matrix3d(v.Concat({0.0, 0.0, 0.0, 1.0}).ToArray)
            Else
                Dim s As Double = If(opts.ContainsKey("SCALE"), Num(opts("SCALE")), 1)
                Dim r As Double = If(opts.ContainsKey("ROT"), Num(opts("ROT")), 0) * Math.PI / 180
                br.BlockTransform = Matrix3d.Displacement(Point3d.Origin.GetVectorTo(Pt(args(1)))) * Matrix3d.Rotation(r, Vector3d.ZAxis, Point3d.Origin) * Matrix3d.Scaling(s, Point3d.Origin)
            End If
            Append(space, br, opts)
            For Each id As ObjectId In DirectCast(btrId.Obj, BlockTableRecord)
                Dim ad As AttributeDefinition = TryCast(id.Obj, AttributeDefinition)
                If ad Is Nothing Then Continue For
                Dim ar As New AttributeReference
                ar.SetAttributeFromBlock(ad, br.BlockTransform)
                If opts.ContainsKey(ad.Tag) Then ar.TextString = opts(ad.Tag)
                br.AttributeCollection.AppendAttribute(ar)
            Next
        End Sub

        ''' <summary>Words of a line; a quoted part (after = too) keeps its spaces.</summary>
        Private Shared Function Tokens(ByVal line As String) As List(Of String)
            Dim res As New List(Of String)
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(line, "(?:[^\s""]+|""[^""]*"")+")
                res.Add(m.Value.Replace("""", ""))
            Next
            Return res
        End Function

        Private Shared Function Num(ByVal s As String) As Double
            Return Double.Parse(s, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Pt(ByVal s As String) As Point3d
            Dim v As Double() = s.Split(","c).Select(AddressOf Num).ToArray
            Return New Point3d(v(0), v(1), If(v.Length > 2, v(2), 0))
        End Function

#End Region

#Region "Write"

        Friend Shared Sub Write(ByVal db As Database, ByVal fileName As String)
            Dim w As New List(Of String)
            For Each id As ObjectId In db.LayerTable
                Dim l As LayerTableRecord = DirectCast(id.Obj, LayerTableRecord)
                w.Add("LAYER " & Q(l.Name) & " COLOR=" & l.pColorIndex)
            Next
            For Each id As ObjectId In db.BlockTable
                Dim b As BlockTableRecord = DirectCast(id.Obj, BlockTableRecord)
                If b.IsLayout Then Continue For
                w.Add("BLOCK " & Q(b.Name))
                For Each e As ObjectId In b
                    w.Add("  " & EntityLine(DirectCast(e.Obj, Entity)))
                Next
                w.Add("END")
            Next
            ' Only the current space is written at top level, and layout blocks are skipped at the
            ' BLOCK step, so other layouts are lost, unlike a saved drawing, which keeps all its
            ' layouts.
            For Each e As ObjectId In DirectCast(db.CurrentSpaceId.Obj, BlockTableRecord)
                w.Add(EntityLine(DirectCast(e.Obj, Entity)))
            Next
            IO.File.WriteAllLines(fileName, w)
        End Sub

        Private Shared Function EntityLine(ByVal ent As Entity) As String
            Dim s As String
            If TypeOf ent Is AttributeDefinition Then
                Dim a As AttributeDefinition = DirectCast(ent, AttributeDefinition)
                s = "ATTDEF " & a.Tag & " " & P(a.Position) & " VALUE=" & Q(a.TextString) & If(a.Prompt.Length > 0, " PROMPT=" & Q(a.Prompt), "")
            ElseIf TypeOf ent Is Line Then
                s = "LINE " & P(DirectCast(ent, Line).StartPoint) & " " & P(DirectCast(ent, Line).EndPoint)
            ElseIf TypeOf ent Is Polyline Then
                s = "PLINE " & String.Join(" ", DirectCast(ent, Polyline).pPoints.Select(AddressOf P))
            ElseIf TypeOf ent Is Solid3d Then
                s = "BOX " & String.Join(" ", DirectCast(ent, Solid3d).pBoxes.Select(Function(b) P(b.MinPoint) & " " & P(b.MaxPoint))) & " MATERIAL=" & Q(ent.Material)
            ElseIf TypeOf ent Is BlockReference Then
                Dim br As BlockReference = DirectCast(ent, BlockReference)
                Dim m As Matrix3d = br.BlockTransform
                Dim cs As CoordinateSystem3d = m.CoordinateSystem3d
                Dim sc As Double = cs.Xaxis.Length
                s = "INSERT " & Q(br.Name) & " " & P(br.Position)
                If m.IsEqualTo(Matrix3d.Displacement(Point3d.Origin.GetVectorTo(br.Position)) * Matrix3d.Rotation(br.Rotation, Vector3d.ZAxis, Point3d.Origin) * Matrix3d.Scaling(sc, Point3d.Origin)) Then
                    s &= " ROT=" & F(br.Rotation * 180 / Math.PI) & " SCALE=" & F(sc)
                Else
                    s &= " XFORM=" & String.Join(",", m.ToArray.Take(12).Select(AddressOf F))
                End If
                For Each a As DBObject In br.Dependents()
                    If Not a.pErased Then s &= " " & DirectCast(a, AttributeReference).Tag & "=" & Q(DirectCast(a, AttributeReference).TextString)
                Next
            Else
                ' Any other kind of entity becomes a comment line that Read skips, so it does not
                ' come back when the file is read again, unlike a saved drawing, which keeps such
                ' objects.
                Return "# " & ent.DxfName
            End If
            Return s & If(ent.Layer <> "0", " LAYER=" & Q(ent.Layer), "") & " HANDLE=" & Hex(ent.pHandle)
        End Function

        Private Shared Function F(ByVal d As Double) As String
            Return Math.Round(d, 9).ToString("0.#########", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function P(ByVal pt As Point3d) As String
            Return F(pt.X) & "," & F(pt.Y) & "," & F(pt.Z)
        End Function

        Private Shared Function Q(ByVal s As String) As String
            Return If(s.Length = 0 OrElse s.Contains(" "), """" & s & """", s)
        End Function

#End Region

    End Class

End Namespace
