' Stand-in for the BricsCAD host: the part of Teigha.DatabaseServices that the plug-in calls. The
' drawing is a list of entities in memory; it takes each change at once, so a transaction only
' hands out objects.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(target As DBObject)
            Me.Target = target
        End Sub
    End Structure

    Public MustInherit Class DBObject
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
    End Class

    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d

        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Friend ReadOnly Entities As New List(Of Entity)

        ''' <summary>Adds the entity to the drawing and, for a point, tells the console.</summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            Entities.Add(entity)
            If TypeOf entity Is DBPoint Then Console.WriteLine("Ponto " & DirectCast(entity, DBPoint).Position.ToString())
            Return entity.ObjectId
        End Function
    End Class

    Public Class Database
        Friend ReadOnly CurrentSpace As New BlockTableRecord
        Public ReadOnly Property TransactionManager As New TransactionManager

        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return CurrentSpace.ObjectId
            End Get
        End Property
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Target
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
