' Stand-in for the CAD host's drawing database (Autodesk.AutoCAD.DatabaseServices). The host
' program is not to be had here; this is a plain in-memory drawing with one model space, holding
' only the members the plug-in, its helper library stand-in and the host example call.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

Public Enum OpenMode
    ForRead
    ForWrite
End Enum

''' <summary>
''' Points at an object of a drawing by its handle. Handles start at 1, so 0 is the null id.
''' </summary>
Public Structure ObjectId
    Public ReadOnly Handle As Long
    Friend ReadOnly Database As Database
    Friend Sub New(ByVal database As Database, ByVal handle As Long)
        Me.Database = database
        Me.Handle = handle
    End Sub
    Public Overrides Function ToString() As String
        ' Here the text is the handle in hexadecimal; AutoCAD's ObjectId.ToString gives a
        ' parenthesised internal id, not the handle.
        Return Handle.ToString("X")
    End Function
End Structure

Public Structure TypedValue
    Public ReadOnly TypeCode As Integer
    Public ReadOnly Value As Object
    Public Sub New(ByVal typeCode As Integer, ByVal value As Object)
        Me.TypeCode = typeCode
        Me.Value = value
    End Sub
End Structure

Public Structure Extents3d
    Public ReadOnly MinPoint As Point3d, MaxPoint As Point3d
    Public Sub New(ByVal min As Point3d, ByVal max As Point3d)
        MinPoint = min
        MaxPoint = max
    End Sub
End Structure

Public Class Database
    Private ReadOnly _objects As New Dictionary(Of Long, DBObject)
    Private _nextHandle As Long = 1
    Private ReadOnly _modelSpace As BlockTableRecord

    Public Sub New()
        _modelSpace = New BlockTableRecord()
        Add(_modelSpace)
    End Sub
    ''' <summary>
    ''' Model space is the only space of this drawing.
    ''' </summary>
    Public ReadOnly Property CurrentSpaceId As ObjectId
        Get
            Return _modelSpace.ObjectId
        End Get
    End Property
    Friend Function Add(ByVal obj As DBObject) As ObjectId
        Dim id As New ObjectId(Me, _nextHandle)
        _nextHandle += 1
        _objects.Add(id.Handle, obj)
        obj.ObjectId = id
        Return id
    End Function
    Friend Sub Remove(ByVal obj As DBObject)
        _objects.Remove(obj.ObjectId.Handle)
        If obj.Owner IsNot Nothing Then obj.Owner.Entities.Remove(obj.ObjectId)
    End Sub
    Friend Function Find(ByVal handle As Long) As DBObject
        Dim obj As DBObject = Nothing
        _objects.TryGetValue(handle, obj)
        Return obj
    End Function
End Class

Public Class Transaction
    Implements IDisposable
    Private ReadOnly _database As Database
    Private ReadOnly _created As New List(Of DBObject)
    Private _committed As Boolean

    Public Sub New(ByVal database As Database)
        _database = database
    End Sub
    Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
        ' The mode is ignored, so an object opened ForRead can still be changed; AutoCAD refuses
        ' changes to an object not opened for write.
        Dim obj As DBObject = If(id.Database Is _database, _database.Find(id.Handle), Nothing)
        If obj Is Nothing Then Throw New InvalidOperationException("No object with handle " & id.ToString & " in this drawing.")
        Return obj
    End Function
    Public Sub AddNewlyCreatedDBObject(ByVal obj As DBObject, ByVal add As Boolean)
        If add Then _created.Add(obj)
    End Sub
    Public Sub Commit()
        _committed = True
    End Sub
    ''' <summary>
    ''' Without Commit, the objects added in this transaction leave the drawing again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only objects added through AddNewlyCreatedDBObject leave again, and changes to existing
        ' objects stay; AutoCAD's abort undoes every change made in the transaction.
        If Not _committed Then
            For Each obj As DBObject In _created
                _database.Remove(obj)
            Next
        End If
        _created.Clear()
    End Sub
End Class

Public MustInherit Class DBObject
    Public Property ObjectId As ObjectId
    Friend Owner As BlockTableRecord
End Class

Public Class BlockTableRecord
    Inherits DBObject
    Implements IEnumerable(Of ObjectId)
    Friend ReadOnly Entities As New List(Of ObjectId)

    Public Function AppendEntity(ByVal entity As Entity) As ObjectId
        ' No check is made that the record is open for write or that the entity is not already in
        ' a drawing, both of which AutoCAD refuses.
        Dim id As ObjectId = ObjectId.Database.Add(entity)
        entity.Owner = Me
        Entities.Add(id)
        Return id
    End Function
    Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
        Return Entities.ToList().GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public MustInherit Class Entity
    Inherits DBObject
    Public Property ColorIndex As Integer = 256
    ''' <summary>
    ''' The entity's type name as DXF group 0 gives it, which selection filters compare.
    ''' </summary>
    Public MustOverride ReadOnly Property DxfName As String
End Class

''' <summary>
''' A lightweight polyline: 2D vertices, straight segments (bulges are kept but not drawn).
''' </summary>
Public Class Polyline
    Inherits Entity
    Private ReadOnly _vertices As New List(Of Point2d)
    Public Property Closed As Boolean

    Public Overrides ReadOnly Property DxfName As String
        Get
            Return "LWPOLYLINE"
        End Get
    End Property
    Public Sub AddVertexAt(ByVal index As Integer, ByVal point As Point2d, ByVal bulge As Double, ByVal startWidth As Double, ByVal endWidth As Double)
        ' The bulge and both widths are dropped here, whereas AutoCAD's Polyline stores them with
        ' each vertex.
        _vertices.Insert(index, point)
    End Sub
    Public ReadOnly Property NumberOfVertices As Integer
        Get
            Return _vertices.Count
        End Get
    End Property
    Public Function GetPoint3dAt(ByVal index As Integer) As Point3d
        Return New Point3d(_vertices(index).X, _vertices(index).Y, 0)
    End Function
    Public ReadOnly Property GeometricExtents As Extents3d
        Get
            If _vertices.Count = 0 Then Throw New InvalidOperationException("A polyline without vertices has no extents.")
            Return New Extents3d(New Point3d(_vertices.Min(Function(p) p.X), _vertices.Min(Function(p) p.Y), 0),
                                 New Point3d(_vertices.Max(Function(p) p.X), _vertices.Max(Function(p) p.Y), 0))
        End Get
    End Property
End Class

Public Enum AttachmentPoint
    MiddleCenter
End Enum

Public Class MText
    Inherits Entity
    Public Property Contents As String
    Public Property Attachment As AttachmentPoint
    Public Property Height As Double
    Public Property Width As Double
    Public Property TextHeight As Double
    Public Property TextStyleId As ObjectId

    Public Overrides ReadOnly Property DxfName As String
        Get
            Return "MTEXT"
        End Get
    End Property
End Class

Public Enum LeaderType
    StraightLeader
End Enum

Public Enum TextAttachmentType
    AttachmentMiddle
End Enum

Public Enum ContentType
    MTextContent
End Enum

''' <summary>
''' A multileader: leaders made of lines, each line a list of vertices, and an MText content.
''' </summary>
Public Class MLeader
    Inherits Entity
    Private ReadOnly _leaders As New List(Of List(Of Integer))
    Private ReadOnly _lines As New List(Of List(Of Point3d))
    Public Property LeaderLineType As LeaderType
    Public Property DoglegLength As Double
    Public Property TextAttachmentType As TextAttachmentType
    Public Property ArrowSize As Double
    Public Property ContentType As ContentType
    Public Property TextStyleId As ObjectId
    Public Property MText As MText
    Public Property TextHeight As Double
    Public Property LandingGap As Double

    Public Overrides ReadOnly Property DxfName As String
        Get
            Return "MULTILEADER"
        End Get
    End Property
    Public Function AddLeader() As Integer
        _leaders.Add(New List(Of Integer))
        Return _leaders.Count - 1
    End Function
    Public Function AddLeaderLine(ByVal leaderIndex As Integer) As Integer
        _lines.Add(New List(Of Point3d))
        _leaders(leaderIndex).Add(_lines.Count - 1)
        Return _lines.Count - 1
    End Function
    Public Sub AddFirstVertex(ByVal leaderLineIndex As Integer, ByVal point As Point3d)
        _lines(leaderLineIndex).Insert(0, point)
    End Sub
    Public Sub AddLastVertex(ByVal leaderLineIndex As Integer, ByVal point As Point3d)
        _lines(leaderLineIndex).Add(point)
    End Sub
    ''' <summary>
    ''' This drawing has one text style, the null id, and plain sizes for arrows, dogleg, gap and
    ''' text.
    ''' </summary>
    Public Sub SetDatabaseDefaults()
        ' These sizes are fixed here; AutoCAD takes them from the drawing's current multileader
        ' style.
        TextStyleId = Nothing
        ArrowSize = 0.18
        DoglegLength = 0.36
        LandingGap = 0.09
        TextHeight = 0.18
    End Sub
End Class

End Namespace
