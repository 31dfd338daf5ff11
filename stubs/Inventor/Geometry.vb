' Stand-in for Inventor's transient geometry (see Application.vb): points, vectors and the 4x4
' placement matrices, with the arithmetic done for real.

Public Class TransientGeometry
    Public Function CreatePoint(XCoord As Double, YCoord As Double, ZCoord As Double) As Point
        Return New Point With {.X = XCoord, .Y = YCoord, .Z = ZCoord}
    End Function
End Class

Public Class Vector
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double
End Class

Public Class Point
    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Function Copy() As Point
        Return New Point With {.X = X, .Y = Y, .Z = Z}
    End Function

    Public Sub TransformBy(Matrix As Matrix)
        Dim c = Matrix.Cell
        Dim p = {X, Y, Z, 1.0}
        X = c(0, 0) * p(0) + c(0, 1) * p(1) + c(0, 2) * p(2) + c(0, 3)
        Y = c(1, 0) * p(0) + c(1, 1) * p(1) + c(1, 2) * p(2) + c(1, 3)
        Z = c(2, 0) * p(0) + c(2, 1) * p(1) + c(2, 2) * p(2) + c(2, 3)
    End Sub
End Class

''' <summary>A placement: rotation in the upper 3x3, translation in the last column. A new one is
''' the identity.</summary>
Public Class Matrix
    Public Property Cell As Double(,) = {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}}

    ''' <summary>Inverts a rigid placement, the only kind that Inventor gives occurrences and
    ''' coordinate systems: the rotation is transposed and the translation turned back.</summary>
    Public Sub Invert()
        Dim c = Cell
        Dim inv(3, 3) As Double
        For i = 0 To 2
            For j = 0 To 2
                inv(i, j) = c(j, i)
            Next
            inv(i, 3) = -(c(0, i) * c(0, 3) + c(1, i) * c(1, 3) + c(2, i) * c(2, 3))
        Next
        inv(3, 3) = 1
        Cell = inv
    End Sub

    ''' <summary>This placement followed by Matrix: Matrix times this.</summary>
    Public Sub TransformBy(Matrix As Matrix)
        Dim r(3, 3) As Double
        For i = 0 To 3
            For j = 0 To 3
                For k = 0 To 3
                    r(i, j) += Matrix.Cell(i, k) * Cell(k, j)
                Next
            Next
        Next
        Cell = r
    End Sub

    Public Sub GetCoordinateSystem(ByRef Origin As Point, ByRef XAxis As Vector, ByRef YAxis As Vector, ByRef ZAxis As Vector)
        Origin = New Point With {.X = Cell(0, 3), .Y = Cell(1, 3), .Z = Cell(2, 3)}
        XAxis = New Vector With {.X = Cell(0, 0), .Y = Cell(1, 0), .Z = Cell(2, 0)}
        YAxis = New Vector With {.X = Cell(0, 1), .Y = Cell(1, 1), .Z = Cell(2, 1)}
        ZAxis = New Vector With {.X = Cell(0, 2), .Y = Cell(1, 2), .Z = Cell(2, 2)}
    End Sub
End Class
