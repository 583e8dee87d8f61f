' Stand-in for the CAD program's drawing API: Teigha.Geometry, Teigha.Colors and Teigha.DatabaseServices.
' The CAD program is not rebuilt. This is a plain in-memory drawing model, read from the XML drawing
' files of ../shared/STUBS.md, that keeps what the panel computes so that a caller can read it back.
' Each entity appended, erased or transformed is written as one line to standard output.

Namespace Teigha.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.###},{1:0.###})", X, Y)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(m.A * X + m.B * Y + m.Tx, m.C * X + m.D * Y + m.Ty, Z)
        End Function
        Public Overrides Function ToString() As String
            Return New Point2d(X, Y).ToString
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d, MaxPoint As Point3d
        Public Sub New(minPoint As Point3d, maxPoint As Point3d)
            Me.MinPoint = minPoint : Me.MaxPoint = maxPoint
        End Sub
        ''' <summary>The extents of the given points.</summary>
        Friend Shared Function Around(points As IEnumerable(Of Point3d)) As Extents3d
            Return New Extents3d(New Point3d(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), 0),
                                 New Point3d(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), 0))
        End Function
    End Structure

    ''' <summary>A plane transformation: x' = A x + B y + Tx, y' = C x + D y + Ty; Z is kept.</summary>
    Public Structure Matrix3d
        Friend A, B, C, D, Tx, Ty As Double

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d With {.A = 1, .D = 1, .Tx = v.X, .Ty = v.Y}
        End Function

        ''' <summary>Turns counter-clockwise about an axis parallel to Z through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            If axis.Z < 0 Then angle = -angle
            Dim co As Double = Math.Cos(angle), si As Double = Math.Sin(angle)
            Return New Matrix3d With {.A = co, .B = -si, .C = si, .D = co,
                .Tx = center.X - co * center.X + si * center.Y, .Ty = center.Y - si * center.X - co * center.Y}
        End Function

        Friend ReadOnly Property Angle As Double
            Get
                Return Math.Atan2(C, A)
            End Get
        End Property
    End Structure
End Namespace

Namespace Teigha.Colors
    Public Class Color
        Public ReadOnly Property ColorIndex As Short
        Public Sub New(colorIndex As Short)
            Me.ColorIndex = colorIndex
        End Sub
    End Class

    Public Structure Transparency
        Public ReadOnly Property Alpha As Byte
        Public Sub New(alpha As Byte)
            Me.Alpha = alpha
        End Sub
    End Structure
End Namespace

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum
    Public Enum HatchLoopTypes
        [Default] = 0
    End Enum
    Public Enum HatchStyle
        Normal = 0
    End Enum
    Public Enum HatchPatternType
        PreDefined = 1
    End Enum
    Public Enum TextVerticalMode
        TextBase = 0
        TextTop = 3
    End Enum
    Public Enum TextHorizontalMode
        TextLeft = 0
    End Enum
    Public Enum LineWeight
        ByLayer = -1
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    ''' <summary>Points at an object of a database; the default value is the null id.</summary>
    Public Structure ObjectId
        Friend ReadOnly Target As DBObject
        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Target Is Nothing
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class AttributeCollection
        Inherits List(Of ObjectId)
    End Class

    Public MustInherit Class DBObject
        Friend Db As Database
        Friend HandleValue As Long
        Public Property OwnerId As ObjectId
        Public ReadOnly Property IsErased As Boolean
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public Overridable Sub [Erase]()
            _IsErased = True
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property LayerId As ObjectId
        Public ReadOnly Property Layer As String
            Get
                Return If(LayerId.IsNull, "0", CType(LayerId.Target, LayerTableRecord).Name)
            End Get
        End Property
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New InvalidOperationException("eInvalidExtents")
            End Get
        End Property
        ''' <summary>
        ''' In this stub the base only writes a line, so Polyline, Circle and Hatch keep their
        ''' geometry when transformed, unlike the real API, where TransformBy moves any entity.
        ''' </summary>
        Public Overridable Sub TransformBy(m As Matrix3d)
            Report("transform")
        End Sub
        Public Overrides Sub [Erase]()
            MyBase.Erase()
            Db?.ModelSpace.Entities.Remove(Me)
            Report("erase")
        End Sub
        Friend Sub Report(what As String)
            Console.WriteLine("{0} {1} {2:X} on {3}: {4}", what, Me.GetType.Name, HandleValue, Layer, Describe())
        End Sub
        Protected Overridable Function Describe() As String
            Return ""
        End Function
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Rotation As Double
        Public Property Height As Double = 1
        Public Property WidthFactor As Double = 1
        Public Property VerticalMode As TextVerticalMode
        Public Property HorizontalMode As TextHorizontalMode
        Public Property TextStyleId As ObjectId

        ''' <summary>The text's length along its direction: one height a character, times the width factor.</summary>
        Friend ReadOnly Property Length As Double
            Get
                Return TextString.Length * Height * WidthFactor
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim turn As Matrix3d = Matrix3d.Rotation(Rotation, New Vector3d(0, 0, 1), Position)
                Dim p As Point3d = Position
                Return Extents3d.Around({p, New Point3d(p.X + Length, p.Y, 0).TransformBy(turn),
                                      New Point3d(p.X, p.Y + Height, 0).TransformBy(turn), New Point3d(p.X + Length, p.Y + Height, 0).TransformBy(turn)})
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
            AlignmentPoint = AlignmentPoint.TransformBy(m)
            Rotation += m.Angle
            MyBase.TransformBy(m)
        End Sub
        Protected Overrides Function Describe() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "'{0}' at {1} height {2:0.###}", TextString, Position, Height)
        End Function
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String
        Public Property IsDefaultAlignment As Boolean = True

        ''' <summary>A justified attribute ends at its alignment point: Position is set back by the text's length.</summary>
        Public Sub AdjustAlignment(db As Database)
            If IsDefaultAlignment Then Return
            Position = New Point3d(AlignmentPoint.X - Length * Math.Cos(Rotation), AlignmentPoint.Y - Length * Math.Sin(Rotation), AlignmentPoint.Z)
        End Sub
    End Class

    Public Class Polyline
        Inherits Entity
        Private ReadOnly Vertices As New List(Of Point2d)
        Private ReadOnly Bulges As New List(Of Double)
        Public Property Closed As Boolean

        ''' <summary>
        ''' startWidth and endWidth are ignored here, so segment widths are not kept, unlike the
        ''' real Polyline, which stores them per vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Vertices.Insert(index, pt)
            Bulges.Insert(index, bulge)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return Vertices(index)
        End Function
        Public Function GetBulgeAt(index As Integer) As Double
            Return Bulges(index)
        End Function
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around(Vertices.Select(Function(v) New Point3d(v.X, v.Y, 0)))
            End Get
        End Property
        Protected Overrides Function Describe() As String
            Return String.Join(" ", Vertices) & If(Closed, " closed", "")
        End Function
    End Class

    Public Class Circle
        Inherits Entity
        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Radius As Double
        ''' <summary>
        ''' The normal argument is ignored, so every circle lies flat in the XY plane, unlike the
        ''' real Circle, which lies in the plane of its normal.
        ''' </summary>
        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            Me.Center = center : Me.Radius = radius
        End Sub
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Around({New Point3d(Center.X - Radius, Center.Y - Radius, 0), New Point3d(Center.X + Radius, Center.Y + Radius, 0)})
            End Get
        End Property
        Protected Overrides Function Describe() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "centre {0} radius {1:0.###}", Center, Radius)
        End Function
    End Class

    Public Class Hatch
        Inherits Entity
        Public ReadOnly Property Loops As New List(Of ObjectIdCollection)
        Public Property HatchStyle As HatchStyle
        Public ReadOnly Property PatternName As String
        ''' <summary>
        ''' loopType is ignored and only the boundary ids are kept, and Hatch keeps the base
        ''' GeometricExtents that always throws, unlike a real hatch, which has extents.
        ''' </summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, ids As ObjectIdCollection)
            Loops.Add(ids)
        End Sub
        ''' <summary>
        ''' patternType is ignored and only the name is kept.
        ''' </summary>
        Public Sub SetHatchPattern(patternType As HatchPatternType, name As String)
            _PatternName = name
        End Sub
        Protected Overrides Function Describe() As String
            Return PatternName
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend ReadOnly Definition As BlockDefinition
        Public ReadOnly Property AttributeCollection As New AttributeCollection
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)

        Friend Sub New(definition As BlockDefinition, position As Point3d)
            Me.Definition = definition : Me.Position = position
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property
        ''' <summary>Maps a point of the definition into the drawing: scaled, turned and moved to Position.</summary>
        Friend Function Place(x As Double, y As Double) As Point3d
            Return New Point3d(Position.X + x * ScaleFactors.X, Position.Y + y * ScaleFactors.Y, 0).TransformBy(Matrix3d.Rotation(Rotation, New Vector3d(0, 0, 1), Position))
        End Function
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim lo As Point3d = Definition.MinPoint, hi As Point3d = Definition.MaxPoint
                Return Extents3d.Around({Place(lo.X, lo.Y), Place(hi.X, lo.Y), Place(lo.X, hi.Y), Place(hi.X, hi.Y)})
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
            Rotation += m.Angle
            MyBase.TransformBy(m)
            For Each att As ObjectId In AttributeCollection
                CType(att.Target, Entity).TransformBy(m)
            Next
        End Sub
        Protected Overrides Function Describe() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} at {1} rotation {2:0.###} deg", Name, Position, Rotation * 180 / Math.PI)
        End Function
    End Class

    ''' <summary>A block definition: its extents and the attribute definitions, as offsets from the insertion point.</summary>
    Friend Class BlockDefinition
        Public Name As String
        Public MinPoint, MaxPoint As Point3d
        Public AttDefs As New List(Of XElement)
    End Class

    Public Class LayerTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property IsLocked As Boolean
        Public Property IsPlottable As Boolean = True
        Public Property Color As New Teigha.Colors.Color(7)
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property Transparency As Teigha.Colors.Transparency
        ''' <summary>
        ''' Unlike the real API, this stub does not check which layer is erased, so it also removes
        ''' layer "0".
        ''' </summary>
        Public Overrides Sub [Erase]()
            MyBase.Erase()
            Db.LayerTable.Records.Remove(Me)
        End Sub
    End Class

    Public Class LayerTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Records As New List(Of LayerTableRecord)

        Friend Function Find(name As String) As LayerTableRecord
            Return Records.FirstOrDefault(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return Find(name).ObjectId
            End Get
        End Property
        ''' <summary>Enumerates a copy, so that records may be erased on the way.</summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Model space.</summary>
    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Entities As New List(Of Entity)

        Public Function AppendEntity(ent As Entity) As ObjectId
            Db.Register(ent)
            ent.OwnerId = ObjectId
            Entities.Add(ent)
            ent.Report("append")
            Return ent.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).ToList.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Changes apply at once; Dispose without Commit undoes nothing. An object of a document's drawing
    ''' opens for write only while the document is locked.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.IsNull Then Throw New ArgumentException("eNullObjectId")
            ' Erased objects open here as freely as live ones, unlike the real GetObject, which
            ' refuses an erased object unless asked to open erased objects.
            If mode = OpenMode.ForWrite AndAlso Not id.Target.Db.NoDocument AndAlso id.Target.Db.Locks = 0 Then Throw New InvalidOperationException("eLockViolation")
            Return id.Target
        End Function
        ''' <summary>
        ''' Empty here, because objects are registered by AppendEntity and AddLayer alone, whereas
        ''' the real call hands the new object to the transaction.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Friend ReadOnly NoDocument As Boolean
        ''' <summary>The document locks held on this drawing.</summary>
        Friend Locks As Integer
        Private NextHandle As Long = 1
        Friend ReadOnly LayerTable As New LayerTable
        Friend ReadOnly ModelSpace As New BlockTableRecord
        Friend ReadOnly Blocks As New Dictionary(Of String, BlockDefinition)(StringComparer.OrdinalIgnoreCase)
        Friend LayoutName As String = "Model"
        Public ReadOnly Property TransactionManager As New TransactionManager

        ''' <summary>
        ''' buildDefault is ignored: every database starts with layer "0" and model space, and
        ''' ReadDwgFile then adds to them rather than replacing them.
        ''' </summary>
        Public Sub New(buildDefault As Boolean, noDocument As Boolean)
            Me.NoDocument = noDocument
            Register(LayerTable)
            Register(ModelSpace)
            AddLayer("0")
        End Sub

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LayerTable.ObjectId
            End Get
        End Property

        ''' <summary>Gives a new object the next free handle, or the handle it has in a drawing file.</summary>
        Friend Sub Register(obj As DBObject, Optional handle As Long = 0)
            If handle = 0 Then handle = NextHandle
            obj.Db = Me
            obj.HandleValue = handle
            Objects(handle) = obj
            NextHandle = Math.Max(NextHandle, handle + 1)
        End Sub

        Friend Function AddLayer(name As String) As LayerTableRecord
            Dim rec As New LayerTableRecord With {.Name = name}
            Register(rec)
            LayerTable.Records.Add(rec)
            Return rec
        End Function

        ''' <summary>
        ''' createIfMissing and identifier are ignored, so an unknown handle always throws, even
        ''' where the real call would create an id.
        ''' </summary>
        Public Function GetObjectId(createIfMissing As Boolean, h As Handle, identifier As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            If Not Objects.TryGetValue(h.Value, obj) Then Throw New ArgumentException("eUnknownHandle " & h.Value.ToString("X"))
            Return obj.ObjectId
        End Function

        ''' <summary>
        ''' share, allowCPConversion and password are ignored, and the file is read as the XML form
        ''' of Load, not as a DWG file.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, share As IO.FileShare, allowCPConversion As Boolean, password As String)
            Load(fileName)
        End Sub

        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>The file was read whole on loading, so nothing stays open to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>Reads a drawing file of the XML form in STUBS.md.</summary>
        Friend Sub Load(fileName As String)
            Dim root As XElement = XDocument.Load(fileName).Root
            If root.@layout IsNot Nothing Then LayoutName = root.@layout
            For Each l As XElement In root.<layer>
                Dim rec As LayerTableRecord = If(LayerTable.Find(l.@name), AddLayer(l.@name))
                If l.@color IsNot Nothing Then rec.Color = New Teigha.Colors.Color(CShort(l.@color))
                If l.@lineweight IsNot Nothing Then rec.LineWeight = CInt(l.@lineweight)
                rec.IsPlottable = l.@plottable <> "0"
                rec.IsLocked = l.@locked = "1"
            Next
            For Each b As XElement In root.<block>
                Blocks(b.@name) = New BlockDefinition With {.Name = b.@name, .AttDefs = b.<attdef>.ToList,
                    .MinPoint = New Point3d(Val(b.@minx), Val(b.@miny), 0), .MaxPoint = New Point3d(Val(b.@maxx), Val(b.@maxy), 0)}
            Next
            For Each i As XElement In root.<insert>
                Dim bref As New BlockReference(Blocks(i.@block), New Point3d(Val(i.@x), Val(i.@y), 0)) With {
                    .Rotation = Val(i.@rotation) * Math.PI / 180, .LayerId = LayerId(i.@layer),
                    .ScaleFactors = New Scale3d(If(i.@scalex Is Nothing, 1, Val(i.@scalex)), If(i.@scaley Is Nothing, 1, Val(i.@scaley)), 1)}
                Register(bref, CLng("&h" & i.@handle))
                bref.OwnerId = ModelSpace.ObjectId
                ModelSpace.Entities.Add(bref)
                For Each a As XElement In i.<attrib>
                    Dim att As New AttributeReference With {.Tag = a.@tag, .TextString = a.Value, .LayerId = bref.LayerId,
                        .Position = New Point3d(Val(a.@x), Val(a.@y), 0), .Height = Val(If(a.@height, "1")),
                        .Rotation = Val(a.@rotation) * Math.PI / 180, .IsDefaultAlignment = a.@aligned <> "1", .OwnerId = bref.ObjectId}
                    att.AlignmentPoint = New Point3d(att.Position.X + att.Length * Math.Cos(att.Rotation), att.Position.Y + att.Length * Math.Sin(att.Rotation), 0)
                    Register(att, CLng("&h" & a.@handle))
                    bref.AttributeCollection.Add(att.ObjectId)
                Next
            Next
        End Sub

        Private Function LayerId(name As String) As ObjectId
            If name Is Nothing Then name = "0"
            Return If(LayerTable.Find(name), AddLayer(name)).ObjectId
        End Function
    End Class
End Namespace
