' Stand-in for the CAD program's application API: Bricscad.ApplicationServices, Bricscad.EditorInput and
' the BricscadApp automation types. The CAD program is not rebuilt: documents are the in-memory drawings
' of Teigha.vb, opened from XML drawing files; a zoom window is kept as the document's view and printed.
' Of the host's rules it keeps one: a document's drawing is written only under a document lock.

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared ReadOnly Property AcadApplication As New BricscadApp.AcadApplication
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Reads a drawing file; the host makes it the active document.</summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            Return New Document(fileName)
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As New Teigha.DatabaseServices.Database(False, False)
        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor
        Friend ReadOnly ComDocument As BricscadApp.AcadDocument

        Friend Sub New(fileName As String)
            Name = fileName
            Database.Load(fileName)
            Editor = New Bricscad.EditorInput.Editor(Me)
            ComDocument = New BricscadApp.AcadDocument(Database.LayoutName)
        End Sub

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Database)
        End Function

        ''' <summary>Write while a lock from LockDocument is held, that is, not yet disposed.</summary>
        Public Function LockMode() As DocumentLockMode
            Return If(Database.Locks > 0, DocumentLockMode.Write, DocumentLockMode.NotLocked)
        End Function
    End Class

    Public Enum DocumentLockMode
        NotLocked
        Write
    End Enum

    ''' <summary>Held until disposed. The objects of a document's drawing open for write only while one is held.</summary>
    Public Class DocumentLock
        Implements IDisposable
        Private Db As Teigha.DatabaseServices.Database

        Friend Sub New(db As Teigha.DatabaseServices.Database)
            Me.Db = db
            db.Locks += 1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If Db Is Nothing Then Return
            Db.Locks -= 1
            Db = Nothing
        End Sub
    End Class
End Namespace

Namespace Bricscad.EditorInput

    Public Class Editor
        Friend ReadOnly Document As Bricscad.ApplicationServices.Document
        Public ReadOnly Property ImpliedSelection As Teigha.DatabaseServices.ObjectId()

        Friend Sub New(doc As Bricscad.ApplicationServices.Document)
            Document = doc
        End Sub
        Public Sub SetImpliedSelection(ids As Teigha.DatabaseServices.ObjectId())
            _ImpliedSelection = ids
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly Ids As Teigha.DatabaseServices.ObjectId()
        Friend Sub New(ids As Teigha.DatabaseServices.ObjectId())
            Me.Ids = ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Length
            End Get
        End Property
        Public Function GetObjectIds() As Teigha.DatabaseServices.ObjectId()
            Return Ids
        End Function
    End Class
End Namespace

Namespace BricscadApp

    Public Class AcadApplication
        ''' <summary>Keeps the window as the active document's view.</summary>
        Public Sub ZoomWindow(lowerLeft As Object, upperRight As Object)
            Dim view As AcadDocument = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.ComDocument
            view.ViewLowerLeft = lowerLeft
            view.ViewUpperRight = upperRight
            Console.WriteLine("zoom window {0} {1}", New Teigha.Geometry.Point2d(lowerLeft(0), lowerLeft(1)), New Teigha.Geometry.Point2d(upperRight(0), upperRight(1)))
        End Sub
    End Class

    Public Class AcadDocument
        Public Property ActiveLayout As AcadLayout
        Public ReadOnly Property Layouts As New AcadLayouts
        Public Property ViewLowerLeft As Double()
        Public Property ViewUpperRight As Double()

        Friend Sub New(layoutName As String)
            ActiveLayout = Layouts.Item(layoutName)
        End Sub
    End Class

    Public Class AcadLayouts
        Private ReadOnly Known As New Dictionary(Of String, AcadLayout)
        Public Function Item(name As String) As AcadLayout
            If Not Known.ContainsKey(name) Then Known(name) = New AcadLayout With {.Name = name}
            Return Known(name)
        End Function
    End Class

    Public Class AcadLayout
        Public Property Name As String
    End Class
End Namespace
