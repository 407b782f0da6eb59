' Stand-in for the BricsCAD host: the part of Bricscad.EditorInput that the plug-in calls. The
' command line is the console: a point is typed as "x,y", and an empty line or the end of input
' cancels.
Imports System.Globalization
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Bricscad.EditorInput
    Public Enum PromptStatus
        OK
        Cancel
        [Error]
    End Enum

    Public Class PromptPointResult
        Public Property Status As PromptStatus
        Public Property Value As Point3d
    End Class

    Public Class PromptEntityResult
        Public Property Status As PromptStatus
        Public Property ObjectId As ObjectId
    End Class

    Public Class Editor
        Private ReadOnly Drawing As Database

        Friend Sub New(drawing As Database)
            Me.Drawing = drawing
        End Sub

        Public Function GetPoint(prompt As String) As PromptPointResult
            Console.Write(prompt)
            Dim typed = If(Console.ReadLine(), "").Split(","c)
            Dim x, y As Double
            If typed.Length = 2 AndAlso Double.TryParse(typed(0), NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso
                Double.TryParse(typed(1), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
                Return New PromptPointResult With {.Status = PromptStatus.OK, .Value = New Point3d(x, y, 0)}
            End If
            Return New PromptPointResult With {.Status = PromptStatus.Cancel}
        End Function

        ''' <summary>Picks the point entity of the drawing nearest to the typed place.</summary>
        Public Function GetEntity(prompt As String) As PromptEntityResult
            Dim place = GetPoint(prompt)
            If place.Status <> PromptStatus.OK Then Return New PromptEntityResult With {.Status = place.Status}
            Dim nearest = Drawing.CurrentSpace.Entities.OfType(Of DBPoint)().
                OrderBy(Function(p) p.Position.DistanceTo(place.Value)).FirstOrDefault()
            If nearest Is Nothing Then Return New PromptEntityResult With {.Status = PromptStatus.Error}
            Return New PromptEntityResult With {.Status = PromptStatus.OK, .ObjectId = nearest.ObjectId}
        End Function
    End Class
End Namespace
