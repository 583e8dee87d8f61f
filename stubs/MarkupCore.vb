' Stand-in for the maker's markup library Markup.Core (the markup tree control, its nodes and the
' database layer DBLayer) and for its data source ISH.XMLStructure.ISHSqlServerDS. The real system keeps
' the markup tables on an SQL Server that cannot be had; this one keeps them in SQLite through Mono's
' Mono.Data.Sqlite, with the schema of src/markup.sql. Layer DATA is the XML of ../shared/STUBS.md.

Namespace ISH.XMLStructure
    Public Class ISHSqlServerDS
        Public Property Name As String
        ''' <summary>An SQLite connection string, such as "Data Source=markup.db".</summary>
        Public Property ConnStr As String
        Public ReadOnly Property Connection As Mono.Data.Sqlite.SqliteConnection

        Public Sub OpenConnection()
            _Connection = New Mono.Data.Sqlite.SqliteConnection(ConnStr)
            _Connection.Open()
        End Sub
    End Class
End Namespace

Namespace Markup.Core

    ''' <summary>Reads and writes T_MARKUP_HEADER and T_MARKUP_LAYER. GUIDs are kept as text.</summary>
    Public Module DBLayer

        Private Function Command(ds As ISHSqlServerDS, sql As String, values As Object()) As Mono.Data.Sqlite.SqliteCommand
            Dim cmd As Mono.Data.Sqlite.SqliteCommand = ds.Connection.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(TypeOf values(i) Is Guid, values(i).ToString, values(i)))
            Next
            Return cmd
        End Function

        Private Function Query(ds As ISHSqlServerDS, sql As String, ParamArray values As Object()) As DataTable
            Dim table As New DataTable
            Using cmd As Mono.Data.Sqlite.SqliteCommand = Command(ds, sql, values), reader As IDataReader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Function

        Private Function Execute(ds As ISHSqlServerDS, sql As String, ParamArray values As Object()) As Integer
            Using cmd As Mono.Data.Sqlite.SqliteCommand = Command(ds, sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function SelectHeaders(ds As ISHSqlServerDS) As DataTable
            Return Query(ds, "SELECT * FROM T_MARKUP_HEADER ORDER BY DESCRIPTION")
        End Function

        Public Function SelectHeader(ds As ISHSqlServerDS, uid As Guid) As DataTable
            Return Query(ds, "SELECT * FROM T_MARKUP_HEADER WHERE UID = @p0", uid)
        End Function

        Public Function SelectLayersByHeaderUid(ds As ISHSqlServerDS, headerUid As Guid) As DataTable
            Return Query(ds, "SELECT * FROM T_MARKUP_LAYER WHERE HEADER_UID = @p0 ORDER BY SORT_NUMBER", headerUid)
        End Function

        Public Sub InsertHeader(ds As ISHSqlServerDS, uid As Guid, description As String, userName As String, logonName As String, chuid As Object, state As String, trans As Object)
            Execute(ds, "INSERT INTO T_MARKUP_HEADER (UID, DESCRIPTION, USERNAME, LOGONNAME, CHUID, STATE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                    uid, description, userName, logonName, chuid, state)
        End Sub

        ''' <summary>Updates the layer row when its UID exists, else inserts it.</summary>
        Public Sub InsertUpdateLayer(ds As ISHSqlServerDS, uid As Guid, headerUid As Guid, dwgName As String, dwfName As String, layerName As String, data As Byte(),
                                     state As String, chuid As Object, isChange As Boolean, isCopy As Boolean, isNew As Boolean, comment As String, sortNumber As Integer)
            Dim values As Object() = {uid, headerUid, dwgName, dwfName, layerName, data, state, chuid, isChange, isCopy, isNew, comment, sortNumber}
            If Execute(ds, "UPDATE T_MARKUP_LAYER SET HEADER_UID = @p1, DWG_NAME = @p2, DWF_NAME = @p3, LAYER_NAME = @p4, DATA = @p5, STATE = @p6, CHUID = @p7, " &
                           "IS_CHANGE = @p8, IS_COPY = @p9, IS_NEW = @p10, COMMENT = @p11, SORT_NUMBER = @p12 WHERE UID = @p0", values) = 0 Then
                Execute(ds, "INSERT INTO T_MARKUP_LAYER (UID, HEADER_UID, DWG_NAME, DWF_NAME, LAYER_NAME, DATA, STATE, CHUID, IS_CHANGE, IS_COPY, IS_NEW, COMMENT, SORT_NUMBER) " &
                            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)", values)
            End If
        End Sub

        Public Sub UpdateHeaderState(ds As ISHSqlServerDS, uid As Guid, state As String, chuid As Object)
            Execute(ds, "UPDATE T_MARKUP_HEADER SET STATE = @p1, CHUID = @p2 WHERE UID = @p0", uid, state, chuid)
        End Sub

        Public Sub UpdateLayerStateByHeaderUid(ds As ISHSqlServerDS, headerUid As Guid, state As String, chuid As Object)
            Execute(ds, "UPDATE T_MARKUP_LAYER SET STATE = @p1, CHUID = @p2 WHERE HEADER_UID = @p0", headerUid, state, chuid)
        End Sub
    End Module

    Public Class MarkupBaseNode
        Inherits TreeNode
    End Class

    Public Class MarkupHeaderNode
        Inherits MarkupBaseNode
        Public Property Uid As Guid
        Public Property Description As String
    End Class

    ''' <summary>One layer row of a header.</summary>
    Public Class MarkupFolderNode
        Inherits MarkupBaseNode
    End Class

    Public Class MarkupElementNode
        Inherits MarkupBaseNode
        Public Property DWGName As String
        Public Property Base As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
    End Class

    Public Class MarkupElementChangeNode
        Inherits MarkupBaseNode
        Public Property DWGName As String
        Public Property ChangedData As MarkupChange
    End Class

    Public Class MarkupElementNewItemNode
        Inherits MarkupBaseNode
        Public Property DWGName As String
        Public Property ChangedData As MarkupNewItem
    End Class

    ''' <summary>A recorded change of a drawing element. Positions and NewValue are Nothing when not recorded.</summary>
    Public Class MarkupChange
        Public Property GraphObject As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
        Public Property PropertyName As String = String.Empty
        Public Property NewValue As Object
        Public Property OldPosition As ISH.ISHGeometrics.ISHPoint
        Public Property NewPosition As ISH.ISHGeometrics.ISHPoint
        ''' <summary>Degrees.</summary>
        Public Property OldRotation As Double
        Public Property NewRotation As Double
        Public Property IsDeleted As Boolean
    End Class

    ''' <summary>A recorded new item: a block from a template drawing, with its attribute values.</summary>
    Public Class MarkupNewItem
        Public Property GraphObject As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
        Public Property SourceDWG As String
        Public Property Definition As New MarkupItemDefinition
    End Class

    Public Class MarkupItemDefinition
        ''' <summary>The lower left and the upper right corner of the block definition.</summary>
        Public Property Extents As ISH.ISHGeometrics.ISHPoint()
    End Class

    ''' <summary>The markup tree: headers, under them a folder per layer row, under that a node per element.</summary>
    Public Class ucMarkupTree
        Inherits UserControl

        Private WithEvents Tree As New TreeView With {.Dock = DockStyle.Fill, .HideSelection = False}
        Public Property HeaderNodeContextMenu As ContextMenuStrip
        Public Property LayerNodeContextMenu As ContextMenuStrip
        Public Property FolderNodeContextMenu As ContextMenuStrip
        Public Property FolderChangeNodeContextMenu As ContextMenuStrip
        Public Property FolderNewItemContextMenu As ContextMenuStrip
        Public Property ElementNodeContextMenu As ContextMenuStrip
        Public Property ElementChangeNodeContextMenu As ContextMenuStrip
        Public Property ElementNewItemNodeContextMenu As ContextMenuStrip
        Public Property ShowCloudSyncButton As Boolean
        Public Event SelectionChanged As EventHandler

        Public Sub New()
            Controls.Add(Tree)
        End Sub

        Public ReadOnly Property SelectedTreeNode As TreeNode
            Get
                Return Tree.SelectedNode
            End Get
        End Property

        Private Sub Tree_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles Tree.AfterSelect
            RaiseEvent SelectionChanged(Me, e)
        End Sub

        Private Sub Tree_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles Tree.NodeMouseClick
            If e.Button <> MouseButtons.Right Then Return
            Tree.SelectedNode = e.Node
            If e.Node.ContextMenuStrip IsNot Nothing Then e.Node.ContextMenuStrip.Show(Tree, e.Location)
        End Sub

        ''' <summary>Fills the tree from the database; CLOSED headers only when showClosed.</summary>
        Public Sub BuildTree(ds As ISHSqlServerDS, policy As Secure.Interface.SecurityPolicy, userId As Integer, showClosed As Boolean)
            Tree.BeginUpdate()
            Tree.Nodes.Clear()
            For Each h As DataRow In DBLayer.SelectHeaders(ds).Rows
                If h("STATE").ToString = "CLOSED" AndAlso Not showClosed Then Continue For
                Dim header As New MarkupHeaderNode With {.Uid = New Guid(h("UID").ToString), .Description = h("DESCRIPTION").ToString,
                    .Text = h("DESCRIPTION").ToString & " (" & h("STATE").ToString & ")", .ContextMenuStrip = HeaderNodeContextMenu}
                Tree.Nodes.Add(header)
                For Each l As DataRow In DBLayer.SelectLayersByHeaderUid(ds, header.Uid).Rows
                    Dim folder As New MarkupFolderNode With {.Text = l("LAYER_NAME").ToString, .ContextMenuStrip = FolderNodeContextMenu}
                    If CBool(l("IS_CHANGE")) Then folder.ContextMenuStrip = FolderChangeNodeContextMenu
                    If CBool(l("IS_NEW")) Then folder.ContextMenuStrip = FolderNewItemContextMenu
                    header.Nodes.Add(folder)
                    If l("DATA") Is DBNull.Value Then Continue For
                    For Each el As XElement In XElement.Parse(System.Text.Encoding.UTF8.GetString(l("DATA"))).Elements
                        folder.Nodes.Add(ElementNode(el, l("DWG_NAME").ToString))
                    Next
                Next
            Next
            Tree.ExpandAll()
            Tree.EndUpdate()
        End Sub

        Private Function ElementNode(el As XElement, dwgName As String) As MarkupBaseNode
            Select Case el.Name.LocalName
                Case "change"
                    Dim chg As New MarkupChange With {.GraphObject = ChangedObject(el), .PropertyName = If(el.@property, String.Empty), .NewValue = el.@newvalue,
                        .OldPosition = Point(el, "old"), .NewPosition = Point(el, "new"), .OldRotation = Val(el.@oldrotation), .NewRotation = Val(el.@newrotation),
                        .IsDeleted = el.@deleted = "1"}
                    Return New MarkupElementChangeNode With {.DWGName = dwgName, .ChangedData = chg, .ContextMenuStrip = ElementChangeNodeContextMenu,
                        .Text = "Änderung " & el.@kind & " " & el.@handle & If(chg.IsDeleted, " gelöscht", "") & If(chg.PropertyName = "", "", " " & chg.PropertyName & " = " & chg.NewValue)}
                Case "newitem"
                    Dim group As New ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance With {.BlockName = el.@block, .AcadLayer = el.@layer, .X = Val(el.@x), .Y = Val(el.@y),
                        .ScaleX = Val(If(el.@scalex, "1")), .ScaleY = Val(If(el.@scaley, "1")), .Rotation = Val(el.@rotation)}
                    For Each a As XElement In el.<attribute>
                        group.Attributes.Add(New ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute With {.AcadTag = a.@tag, .X = Val(a.@x), .Y = Val(a.@y),
                            .TextHeight = Val(a.@height), .WidthFactor = Val(If(a.@widthfactor, "1")), .Rotation = Val(a.@rotation)})
                    Next
                    For Each v As XElement In el.<value>
                        group.AttachedObjects.ThemeFieldValColl(v.@tag) = v.Value
                    Next
                    Dim item As New MarkupNewItem With {.GraphObject = group, .SourceDWG = el.@sourcedwg}
                    item.Definition.Extents = {New ISH.ISHGeometrics.ISHPoint With {.X = Val(el.@minx), .Y = Val(el.@miny)}, New ISH.ISHGeometrics.ISHPoint With {.X = Val(el.@maxx), .Y = Val(el.@maxy)}}
                    Return New MarkupElementNewItemNode With {.DWGName = dwgName, .ChangedData = item, .ContextMenuStrip = ElementNewItemNodeContextMenu, .Text = "Neu: " & el.@block}
                Case Else
                    Return New MarkupElementNode With {.DWGName = dwgName, .Base = Graphic(el), .ContextMenuStrip = ElementNodeContextMenu, .Text = el.Name.LocalName & " " & el.Value}
            End Select
        End Function

        Private Shared Function Point(el As XElement, prefix As String) As ISH.ISHGeometrics.ISHPoint
            If el.Attribute(prefix & "x") Is Nothing Then Return Nothing
            Return New ISH.ISHGeometrics.ISHPoint With {.X = Val(el.Attribute(prefix & "x").Value), .Y = Val(el.Attribute(prefix & "y").Value)}
        End Function

        Private Shared Function ChangedObject(el As XElement) As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
            Dim g As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
            Select Case el.@kind
                Case "group" : g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGGroupInstance
                Case "icon" : g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGIcon
                Case "attribute" : g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGAttribute
                Case Else : g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
            End Select
            g.AcadHandle = el.@handle
            g.AcadBlockHandle = el.@blockhandle
            g.X = Val(el.@x)
            g.Y = Val(el.@y)
            Return g
        End Function

        Private Shared Function Graphic(el As XElement) As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
            Dim g As ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
            Select Case el.Name.LocalName
                Case "polyline"
                    Dim poly As New ISH.ISH2DEngine.ISHGraphObjects.ISHGPolyLine With {.Closed = el.@closed = "1", .Filled = el.@filled = "1"}
                    For Each pair As String In el.@points.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        poly.Points.Add(New ISH.ISHGeometrics.ISHPoint With {.X = Val(pair.Split(","c)(0)), .Y = Val(pair.Split(","c)(1))})
                    Next
                    g = poly
                Case "circle"
                    g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGCircle With {.Radius = Val(el.@radius), .Filled = el.@filled = "1"}
                Case "text"
                    g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGText With {.Text = el.Value, .CadHeight = Val(el.@height), .Rotation = Val(el.@rotation), .Scaled = el.@scaled = "1"}
                Case "icon"
                    g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGIcon With {.BlockName = el.@block, .Scale = Val(If(el.@scale, "1")), .Rotation = Val(el.@rotation)}
                Case Else
                    g = New ISH.ISH2DEngine.ISHGraphObjects.ISHGBase
            End Select
            g.X = Val(el.@x)
            g.Y = Val(el.@y)
            g.Z = Val(el.@z)
            Return g
        End Function
    End Class
End Namespace
