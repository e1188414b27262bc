' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices), written for this
' plug-in. A drawing keeps its objects in a list, and an ObjectId is the number of an object in it.
' It keeps no undo: every change takes effect at once, so Commit and Dispose have nothing left to do.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Structure ObjectId
        Public Shared ReadOnly Null As ObjectId
        Friend ReadOnly Number As Integer

        Friend Sub New(number As Integer)
            Me.Number = number
        End Sub

        Public Overrides Function ToString() As String
            Return Number.ToString()
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits ObjectModel.Collection(Of ObjectId)
    End Class

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DxfCode
        ''' <summary>The entity's DXF name.</summary>
        Start = 0
    End Enum

    Public Structure TypedValue
        Public ReadOnly TypeCode As Integer
        Public ReadOnly Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public MustInherit Class DBObject
        Public Property ObjectId As ObjectId
        ''' <summary>
        ''' IsErased can be set from outside here, while AutoCAD's is read-only. Erase here also
        ''' works on an object that is not open for write, which AutoCAD refuses.
        ''' </summary>
        Public Property IsErased As Boolean

        Public Sub [Erase]()
            IsErased = True
        End Sub
    End Class

    Public MustInherit Class Entity
        Inherits DBObject

        Public Property Layer As String = "0"
    End Class

    Public MustInherit Class Curve
        Inherits Entity

        Public MustOverride ReadOnly Property StartPoint As Point3d
        Public MustOverride ReadOnly Property EndPoint As Point3d
    End Class

    Public Class Line
        Inherits Curve

        Private ReadOnly startAt, endAt As Point3d

        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            startAt = startPoint
            endAt = endPoint
        End Sub

        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return startAt
            End Get
        End Property

        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return endAt
            End Get
        End Property
    End Class

    ''' <summary>An arc drawn counterclockwise from StartAngle to EndAngle, in radians in [0, 2π).
    ''' Its parameters are its angles.</summary>
    Public Class Arc
        Inherits Curve

        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double

        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            Me.Center = center
            Me.Radius = radius
            Me.StartAngle = Wrap(startAngle)
            Me.EndAngle = Wrap(endAngle)
        End Sub

        ''' <summary>The same angle in [0, 2π).</summary>
        Private Shared Function Wrap(angle As Double) As Double
            Return angle - 2 * Math.PI * Math.Floor(angle / (2 * Math.PI))
        End Function

        Public ReadOnly Property EndParam As Double
            Get
                Return If(EndAngle < StartAngle, EndAngle + 2 * Math.PI, EndAngle)
            End Get
        End Property

        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return PointAt(StartAngle)
            End Get
        End Property

        Public Overrides ReadOnly Property EndPoint As Point3d
            Get
                Return PointAt(EndAngle)
            End Get
        End Property

        Public Function GetDistanceAtParameter(param As Double) As Double
            Return Radius * (param - StartAngle)
        End Function

        Public Function GetPointAtDist(distance As Double) As Point3d
            Return PointAt(StartAngle + distance / Radius)
        End Function

        Private Function PointAt(angle As Double) As Point3d
            Return New Point3d(Center.X + Radius * Math.Cos(angle), Center.Y + Radius * Math.Sin(angle), Center.Z)
        End Function
    End Class

    ''' <summary>A lightweight polyline: 2D vertices, each with the bulge of the segment it starts.</summary>
    Public Class Polyline
        Inherits Entity

        ''' <summary>
        ''' Polyline derives from Entity here, not from Curve as it does in AutoCAD, so it has no
        ''' StartPoint or EndPoint.
        ''' </summary>
        Private ReadOnly points As New List(Of Point2d)
        Private ReadOnly bulges As New List(Of Double)

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return points.Count
            End Get
        End Property

        ''' <summary>
        ''' The start and end widths are ignored, whereas AutoCAD stores them for each vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, point As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            points.Insert(index, point)
            bulges.Insert(index, bulge)
        End Sub

        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            bulges(index) = bulge
        End Sub

        Public Function GetBulgeAt(index As Integer) As Double
            Return bulges(index)
        End Function

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return points(index)
        End Function

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(points(index).X, points(index).Y, 0)
        End Function
    End Class

    Public Class BlockTable
        Inherits DBObject

        Friend ReadOnly Records As New Dictionary(Of String, ObjectId)

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return Records(name)
            End Get
        End Property
    End Class

    Public Class BlockTableRecord
        Inherits DBObject

        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly database As Database
        Private ReadOnly entities As New List(Of ObjectId)

        Friend Sub New(database As Database)
            Me.database = database
        End Sub

        ''' <summary>Gives the entity a new id in the drawing and returns it.</summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            If entity.ObjectId.Number <> 0 Then Throw New Runtime.Exception("eAlreadyInDb")
            entities.Add(database.Add(entity))
            Return entity.ObjectId
        End Function

        Public Function GetEnumerator() As List(Of ObjectId).Enumerator
            Return entities.GetEnumerator()
        End Function
    End Class

    ''' <summary>A drawing: a block table holding the model space record, then the entities.</summary>
    Public Class Database
        Private ReadOnly objects As New List(Of DBObject)
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager(Me)

        ''' <summary>
        ''' Only the block table and model space are made here. AutoCAD's new Database also builds
        ''' paper space, layer "0" and the other symbol tables.
        ''' </summary>
        Public Sub New()
            Dim table As New BlockTable()
            BlockTableId = Add(table)
            table.Records.Add(BlockTableRecord.ModelSpace, Add(New BlockTableRecord(Me)))
        End Sub

        Friend Function Add(obj As DBObject) As ObjectId
            objects.Add(obj)
            obj.ObjectId = New ObjectId(objects.Count)
            Return obj.ObjectId
        End Function

        ''' <summary>The object with that number, or Nothing when the drawing has none.</summary>
        Friend Function Find(number As Integer) As DBObject
            Return If(number >= 1 AndAlso number <= objects.Count, objects(number - 1), Nothing)
        End Function
    End Class

    Public Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

    Public Class TransactionManager
        Private ReadOnly database As Database

        Friend Sub New(database As Database)
            Me.database = database
        End Sub

        Public Function StartTransaction() As Transaction
            Return New Transaction(database)
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Private ReadOnly database As Database

        Friend Sub New(database As Database)
            Me.database = database
        End Sub

        ''' <summary>
        ''' The mode is ignored, so an object opened ForRead can still be changed. AutoCAD throws
        ''' eNotOpenForWrite when such an object is modified.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False) As DBObject
            Dim obj As DBObject = database.Find(id.Number)
            If obj Is Nothing Then Throw New Runtime.Exception("eUnknownHandle")
            If obj.IsErased AndAlso Not openErased Then Throw New Runtime.Exception("eWasErased")
            Return obj
        End Function

        Public Sub Commit()
        End Sub

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        ''' <summary>
        ''' Disposing without Commit keeps every change, unlike AutoCAD, where it aborts the
        ''' transaction and rolls its changes back.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
