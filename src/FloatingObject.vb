' Holds one drifting circle's state: its center in Position, its radius, a signed horizontal
' drift, and the vanish flag, progress and caption that the game loop updates.
Imports System.Drawing

Public Class FloatingObject
    Public Property Position As PointF
    Public Property Radius As Single
    Public Property Drift As Double

    Public Sub New(pos As PointF, radius As Integer, drift As Double)
        Position = pos
        Me.Radius = radius
        Me.Drift = drift
    End Sub

    Public ReadOnly Property Center As PointF
        Get
            Return Position
        End Get
    End Property

    Public ReadOnly Property Bounds As RectangleF
        Get
            ' Square around the circle: radius 30 at (100, 50) gives a 60 by 60 box from (70, 20).
            Return New RectangleF(Position.X - Radius, Position.Y - Radius, Radius * 2, Radius * 2)
        End Get
    End Property


    Public Property IsVanished As Boolean = False
    Public Property VanishProgress As Single = 0
    Public Property Explanation As String = ""
End Class
