' Stand-in for the maker's ISH libraries that the panel calls: ISH.ISHTools (message log),
' ISH.ISHGeometrics, ISH.ISH2DEngine.ISHGraphObjects, ISH.XMLStructure.ISHGraphNode, ISH.PropertyService
' and ISH.ISHAcadConn, the layer and block helpers, working on the CAD stand-in of Teigha.vb.
' Only the members that the panel and the other stand-ins call.

Namespace ISH.ISHTools
    ''' <summary>A message log with rising ids; a message's id is its place in the log.</summary>
    Public Class ISHMessaging
        Public Enum MsgTypes
            All
            ISHAll
        End Enum

        Private Shared ReadOnly Log As New List(Of String)

        Public Shared Sub MessageAdd(text As String, source As String, ex As Exception, type As MsgTypes, showNow As Boolean, owner As Object)
            Log.Add(source & ": " & text & If(ex Is Nothing, "", vbNewLine & ex.Message))
            Console.WriteLine("message {0}", Log.Last)
            If showNow Then MessagesShow(Log.Count - 1, type, owner, False, False, False)
        End Sub

        Public Shared Function MessagesLastID(type As MsgTypes) As Long
            Return Log.Count
        End Function

        Public Shared Function MessagesErrOccured(sinceId As Long) As Boolean
            Return Log.Count > sinceId
        End Function

        ''' <summary>Shows the messages added after sinceId in one message box.</summary>
        Public Shared Sub MessagesShow(sinceId As Long, type As MsgTypes, owner As Object, b1 As Boolean, b2 As Boolean, b3 As Boolean)
            MsgBox(String.Join(vbNewLine, Log.Skip(CInt(sinceId))), MsgBoxStyle.Exclamation, "Meldungen")
        End Sub
    End Class
End Namespace

Namespace ISH.ISHGeometrics
    Public Class ISHPoint
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class

    Public Module mMath
        Public Function GetDist2d(p1 As ISHPoint, p2 As ISHPoint) As Double
            Return Dist(p1.X - p2.X, p1.Y - p2.Y)
        End Function
        Public Function GetDist2d(p1 As Teigha.Geometry.Point2d, p2 As Teigha.Geometry.Point2d) As Double
            Return Dist(p1.X - p2.X, p1.Y - p2.Y)
        End Function
        Public Function GetDist2d(p1 As Teigha.Geometry.Point3d, p2 As Teigha.Geometry.Point3d) As Double
            Return Dist(p1.X - p2.X, p1.Y - p2.Y)
        End Function
        Private Function Dist(dx As Double, dy As Double) As Double
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function
        Public Function ISHPnt2P2D(p As ISHPoint) As Teigha.Geometry.Point2d
            Return New Teigha.Geometry.Point2d(p.X, p.Y)
        End Function
        Public Function ISHPnt2P3D(p As ISHPoint) As Teigha.Geometry.Point3d
            Return New Teigha.Geometry.Point3d(p.X, p.Y, p.Z)
        End Function
    End Module
End Namespace

Namespace ISH.ISH2DEngine.ISHGraphObjects
    Public Class ISHGBase
        Inherits ISH.ISHGeometrics.ISHPoint
        Public Property AcadHandle As String
        Public Property AcadBlockHandle As String
        Public Property BlockName As String
        Public Property AcadLayer As String
        Public Property AttachedObjects As New ISH.XMLStructure.ISHGraphNode
    End Class

    Public Class ISHGText
        Inherits ISHGBase
        Public Property Text As String
        ''' <summary>Degrees.</summary>
        Public Property Rotation As Double
        Public Property CadHeight As Double
        Public Property Scaled As Boolean
    End Class

    Public Class ISHGPolyLine
        Inherits ISHGBase
        Public Property Points As New List(Of ISH.ISHGeometrics.ISHPoint)
        Public Property Closed As Boolean
        Public Property Filled As Boolean
        ''' <summary>The lower left and the upper right corner of the points.</summary>
        Public Function Extends() As ISH.ISHGeometrics.ISHPoint()
            Return {New ISH.ISHGeometrics.ISHPoint With {.X = Points.Min(Function(p) p.X), .Y = Points.Min(Function(p) p.Y)},
                    New ISH.ISHGeometrics.ISHPoint With {.X = Points.Max(Function(p) p.X), .Y = Points.Max(Function(p) p.Y)}}
        End Function
    End Class

    Public Class ISHGCircle
        Inherits ISHGBase
        Public Property Radius As Double
        Public Property Filled As Boolean
    End Class

    Public Class ISHGIcon
        Inherits ISHGBase
        Public Property Scale As Double = 1
        ''' <summary>Degrees.</summary>
        Public Property Rotation As Double
    End Class

    Public Class ISHGGroupInstance
        Inherits ISHGBase
        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        ''' <summary>Degrees.</summary>
        Public Property Rotation As Double
        Public Property Attributes As New List(Of ISHGAttribute)
    End Class

    ''' <summary>X and Y are relative to the owning block's insertion point.</summary>
    Public Class ISHGAttribute
        Inherits ISHGBase
        Public Property AcadTag As String
        Public Property WidthFactor As Double = 1
        Public Property TextHeight As Double
        ''' <summary>Degrees.</summary>
        Public Property Rotation As Double
    End Class
End Namespace

Namespace ISH.XMLStructure
    Public Class ISHGraphNode
        ''' <summary>Attribute tag to value.</summary>
        Public Property ThemeFieldValColl As New Dictionary(Of String, String)
    End Class
End Namespace

Namespace ISH
    ''' <summary>Keeps where the configuration is; nothing else reads it.</summary>
    Public NotInheritable Class PropertyService
        Public Shared Property ConfigFolder As String
        Public Shared Property UserFolder As String
        Public Shared Property FileName As String
        Public Shared Sub InitializeService(configFolder As String, userFolder As String, fileName As String)
            PropertyService.ConfigFolder = configFolder
            PropertyService.UserFolder = userFolder
            PropertyService.FileName = fileName
        End Sub
    End Class
End Namespace

Namespace ISH.ISHAcadConn
    Public NotInheritable Class ISHAcConn
        Public Shared ReadOnly Property AcadDocCOLL As Bricscad.ApplicationServices.DocumentCollection
            Get
                Return Bricscad.ApplicationServices.Application.DocumentManager
            End Get
        End Property
    End Class

    Public NotInheritable Class AcadVersionSpecific
        Public Shared Function getAcadDocCOM(doc As Bricscad.ApplicationServices.Document, wait As Boolean) As BricscadApp.AcadDocument
            Return doc.ComDocument
        End Function
        Public Shared Function openAcadDocument(coll As Bricscad.ApplicationServices.DocumentCollection, fileName As String, forReadOnly As Boolean) As Bricscad.ApplicationServices.Document
            Return coll.Open(fileName, forReadOnly)
        End Function
    End Class

    Public NotInheritable Class ISHAcTools

        Public Shared Function getModelSpace(ta As Transaction, db As Database, mode As Teigha.DatabaseServices.OpenMode) As BlockTableRecord
            Return db.ModelSpace
        End Function

        Public Shared Function getLayerDef(ta As Transaction, db As Database, name As String, mode As Teigha.DatabaseServices.OpenMode) As LayerTableRecord
            Return db.LayerTable.Find(name)
        End Function

        ''' <summary>Returns the layer of that name, or creates it with these properties.</summary>
        Public Shared Function createLayer(ta As Transaction, db As Database, name As String, colorIndex As Short, lineWeight As Integer, lineTypeScale As Double,
                                           lineType As String, plottable As Boolean, isOn As Boolean, transparencyPercent As Integer) As ObjectId
            Dim rec As LayerTableRecord = db.LayerTable.Find(name)
            If rec Is Nothing Then
                rec = db.AddLayer(name)
                rec.Color = New Teigha.Colors.Color(colorIndex)
                rec.LineWeight = lineWeight
                rec.IsPlottable = plottable
                rec.Transparency = New Teigha.Colors.Transparency(CByte(Math.Round(255 * (100 - transparencyPercent) / 100)))
            End If
            Return rec.ObjectId
        End Function

        Public Shared Function BlockExistsInDocument(ta As Transaction, doc As Bricscad.ApplicationServices.Document, blockName As String) As Boolean
            Return doc.Database.Blocks.ContainsKey(blockName)
        End Function

        ''' <summary>Inserts into model space a block that the drawing already holds.</summary>
        Public Shared Function BlockRefInsert(ta As Transaction, doc As Bricscad.ApplicationServices.Document, space As BlockTableRecord, blockName As String, position As Point3d,
                                              layerId As ObjectId, scale As Scale3d, rotation As Double, withAttributes As Boolean, msgType As ISH.ISHTools.ISHMessaging.MsgTypes) As ObjectId
            Return BlockRefInsert(ta, If(space, doc.Database.ModelSpace), blockName, "", position, layerId, scale, rotation, withAttributes, msgType)
        End Function

        ''' <summary>
        ''' Inserts a block into the given space. A definition that the drawing lacks is taken from the
        ''' template drawing file; the attribute references are made from its attribute definitions.
        ''' </summary>
        Public Shared Function BlockRefInsert(ta As Transaction, space As BlockTableRecord, blockName As String, templateFile As String, position As Point3d,
                                              layerId As ObjectId, scale As Scale3d, rotation As Double, withAttributes As Boolean, msgType As ISH.ISHTools.ISHMessaging.MsgTypes) As ObjectId
            Dim db As Database = space.Db
            If Not db.Blocks.ContainsKey(blockName) AndAlso IO.File.Exists(templateFile) Then
                Dim template As New Database(False, True)
                template.Load(templateFile)
                If template.Blocks.ContainsKey(blockName) Then db.Blocks(blockName) = template.Blocks(blockName)
            End If
            If Not db.Blocks.ContainsKey(blockName) Then
                ISH.ISHTools.ISHMessaging.MessageAdd("Block '" & blockName & "' nicht gefunden.", "BlockRefInsert", Nothing, msgType, False, Nothing)
                Return ObjectId.Null
            End If
            Dim bref As New BlockReference(db.Blocks(blockName), position) With {.LayerId = layerId, .ScaleFactors = scale, .Rotation = rotation}
            space.AppendEntity(bref)
            If withAttributes Then
                For Each def As XElement In bref.Definition.AttDefs
                    Dim att As New AttributeReference With {.Tag = def.@tag, .LayerId = layerId, .Rotation = rotation, .OwnerId = bref.ObjectId,
                        .Height = Val(If(def.@height, "1")) * scale.Y, .Position = bref.Place(Val(def.@x), Val(def.@y))}
                    att.AlignmentPoint = att.Position
                    db.Register(att)
                    bref.AttributeCollection.Add(att.ObjectId)
                Next
            End If
            Return bref.ObjectId
        End Function

        Public Shared Function BlockRefGetAttRef(ta As Transaction, attributes As AttributeCollection, tag As String, mode As Teigha.DatabaseServices.OpenMode) As AttributeReference
            For Each id As ObjectId In attributes
                Dim att As AttributeReference = ta.GetObject(id, mode)
                If String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return att
            Next
            Return Nothing
        End Function

        Public Shared Sub BlockRefSetAttValue(ta As Transaction, attributes As AttributeCollection, tag As String, value As String, adjust As Boolean, withUndo As Boolean)
            Dim att As AttributeReference = BlockRefGetAttRef(ta, attributes, tag, Teigha.DatabaseServices.OpenMode.ForWrite)
            If att IsNot Nothing Then att.TextString = value
        End Sub

        ''' <summary>The model space entities whose layer name is Like the pattern.</summary>
        Public Shared Function getSelectionSet(ed As Bricscad.EditorInput.Editor, layerPattern As String, b1 As Boolean, b2 As Boolean, filter As String) As Bricscad.EditorInput.SelectionSet
            Return New Bricscad.EditorInput.SelectionSet((From e In ed.Document.Database.ModelSpace.Entities Where e.Layer Like layerPattern Select e.ObjectId).ToArray)
        End Function

        Public Shared Function SelectionSet_to_DBObjectCollection(selection As Bricscad.EditorInput.SelectionSet, ta As Transaction, mode As Teigha.DatabaseServices.OpenMode) As DBObjectCollection
            Dim coll As New DBObjectCollection
            For Each id As ObjectId In selection.GetObjectIds
                coll.Add(ta.GetObject(id, mode))
            Next
            Return coll
        End Function
    End Class
End Namespace
