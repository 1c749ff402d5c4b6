' Stand-in for the Tablet PC ink API (namespace Microsoft.Ink): strokes are plain point lists,
' saved in a byte format of this stand-in's own (stroke count, then per stroke its point count
' and X/Y pairs, all Int32); not the real product.
Imports System.IO

Namespace Microsoft.Ink

    Public Enum PersistenceFormat
        InkSerializedFormat
    End Enum

    Public Enum CompressionMode
        [Default]
    End Enum

    Public Class Stroke
        Friend ReadOnly Points As New List(Of Point)

        ''' <summary>The stroke's points; a polyline is already flat, so fittingError changes nothing.</summary>
        Public Function GetFlattenedBezierPoints(fittingError As Integer) As Point()
            Return Points.ToArray()
        End Function
    End Class

    Public Class Strokes
        Inherits System.Collections.ObjectModel.Collection(Of Stroke)
    End Class

    Public Class Ink
        Public ReadOnly Property Strokes As New Strokes

        Public Function CreateStroke(points As Point()) As Stroke
            Dim s As New Stroke
            s.Points.AddRange(points)
            Strokes.Add(s)
            Return s
        End Function

        Public Sub Load(data As Byte())
            Strokes.Clear()
            Using r As New BinaryReader(New MemoryStream(data))
                For i = 1 To r.ReadInt32()
                    Dim pts(r.ReadInt32() - 1) As Point
                    For j = 0 To pts.Length - 1
                        pts(j) = New Point(r.ReadInt32(), r.ReadInt32())
                    Next
                    CreateStroke(pts)
                Next
            End Using
        End Sub

        Public Function Save(format As PersistenceFormat, compression As CompressionMode) As Byte()
            Dim ms As New MemoryStream
            Using w As New BinaryWriter(ms)
                w.Write(Strokes.Count)
                For Each s In Strokes
                    w.Write(s.Points.Count)
                    For Each p In s.Points
                        w.Write(p.X)
                        w.Write(p.Y)
                    Next
                Next
            End Using
            Return ms.ToArray()
        End Function
    End Class

End Namespace
