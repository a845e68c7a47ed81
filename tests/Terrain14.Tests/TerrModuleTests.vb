''' <summary>
''' Checks the module's plane-geometry helpers against hand-worked values on small shapes such as a
''' 10 x 10 square ring and a 3-4-5 right triangle. P sets only X4, Y4 and Z.
''' </summary>
Public Class TerrModuleTests
    Private Shared Function P(x As Double, y As Double, Optional z As Double = 0) As Coord3
        Return New Coord3 With {.X4 = x, .Y4 = y, .Z = z}
    End Function

    <Fact>
    Sub InsideTellsWhereAPointLiesOnARing()
        ' 1-based, closed by repeating the first corner.
        Dim ring = {New XY, New XY With {.X = 0, .Y = 0}, New XY With {.X = 10, .Y = 0},
                    New XY With {.X = 10, .Y = 10}, New XY With {.X = 0, .Y = 10}, New XY With {.X = 0, .Y = 0}}
        Dim where As Short
        ' Codes seen: 4 inside, 1 outside, 2 on a corner such as (10, 10), and 3 on a side such as
        ' (5, 0) on the bottom edge.
        For Each c In {(5.0, 5.0, 4S), (20.0, 5.0, 1S), (10.0, 10.0, 2S), (5.0, 0.0, 3S)}
            Inside(ring, 5, c.Item1, c.Item2, where)
            Assert.Equal(c.Item3, where)
        Next
        Inside(ring, 2, 5, 5, where)
        Assert.Equal(0S, where)
    End Sub

    <Fact>
    Sub CircleInTriangleFindsTheIncircle()
        Dim pc, q1, q2, q3 As Coord3, r As Double
        ' The triangle has area 6 and perimeter 12, so the inradius is 2*6/12 = 1 with the centre
        ' at (1, 1), and the touch points on the legs are (1, 0) and (0, 1).
        CircleInTriangle(P(0, 0), P(4, 0), P(0, 3), pc, r, q1, q2, q3)
        Assert.Equal((1.0, 1.0), (Math.Round(pc.X4, 9), Math.Round(pc.Y4, 9)))
        Assert.Equal(1, r, 9)
        Assert.Equal((1.0, 0.0), (Math.Round(q1.X4, 9), Math.Round(q1.Y4, 9)))
        Assert.Equal((0.0, 1.0), (Math.Round(q3.X4, 9), Math.Round(q3.Y4, 9)))
        ' Only the centre is found, and R is left as given.
        r = 7
        CircleInTriangle(P(0, 0), P(4, 0), P(0, 3), pc, r, q1, q2, q3, True)
        Assert.Equal(7, r)
    End Sub

    <Fact>
    Sub MidLineDistanceAndBoxTest()
        Assert.Equal((4.0, 6.0), (MidLine(P(2, 8), P(6, 4)).X4, MidLine(P(2, 8), P(6, 4)).Y4))
        Assert.Equal((3.0, 3.0), (MidLine(P(3, 5), P(3, 1)).X4, MidLine(P(3, 5), P(3, 1)).Y4))
        Assert.Equal((3.0, 2.0), (MidLine(P(5, 2), P(1, 2)).X4, MidLine(P(5, 2), P(1, 2)).Y4))
        Assert.Equal(5, Distance(0, 0, 3, 4))
        ' MinMax tests the triangle's box, edges included, not the triangle itself.
        Assert.True(MinMax(9, 9, P(0, 0), P(10, 0), P(0, 10)))
        Assert.True(MinMax(10, 0, P(0, 0), P(10, 0), P(0, 10)))
        Assert.False(MinMax(11, 5, P(0, 0), P(10, 0), P(0, 10)))
    End Sub

    <Fact>
    Sub EqualAllowsLessThanMZero()
        ' An offset of 0.0009 passes and 0.002 fails, and passing False leaves Z out of the
        ' comparison.
        Assert.True(Equal(P(1, 1, 1), P(1.0009, 0.9991, 1.0009)))
        Assert.False(Equal(P(1, 1, 1), P(1.002, 1, 1)))
        Assert.False(Equal(P(1, 1, 1), P(1, 1, 5)))
        Assert.True(Equal(P(1, 1, 1), P(1, 1, 5), False))
    End Sub

    <Fact>
    Sub QuickSortPointsSortsTheRangeByX()
        Dim a = {P(99, 0), P(5, 1), P(3, 2), P(8, 3), P(3, 4), P(1, 5), P(-1, 6)}
        ' Only indexes 1 through 5 are sorted, so a(0) and a(6) stay in place, and each point's Y
        ' moves with its X.
        QuickSortPoints(1, 5, a)
        Assert.Equal({99.0, 1, 3, 3, 5, 8, -1}, a.Select(Function(c) c.X4))
        Assert.Equal(5.0, a(1).Y4)
    End Sub

    <Fact>
    Sub Atan2CoversEveryQuadrantAndAxis()
        ' Each expected value equals Math.Atan2 with the first argument as y and the second as x,
        ' including 0 for (0, 0).
        For Each c In {(1.0, 1.0, Math.PI / 4), (1.0, -1.0, 3 * Math.PI / 4), (-1.0, -1.0, -3 * Math.PI / 4),
                       (-1.0, 1.0, -Math.PI / 4), (1.0, 0.0, Math.PI / 2), (-1.0, 0.0, -Math.PI / 2),
                       (0.0, -1.0, Math.PI), (0.0, 1.0, 0.0), (0.0, 0.0, 0.0)}
            Assert.Equal(c.Item3, atan2(c.Item1, c.Item2), 6)
        Next
    End Sub

    <Fact>
    Sub BoxStartsEmptyAndGrowsWithEachPoint()
        ' The box starts with Min above Max, so the first point sets both corners.
        Dim b = InitBox3D()
        Assert.True(b.Min.X4 > b.Max.X4)
        AssignBox3D(b, P(200, -3, 7))
        AssignBox3D(b, P(150, 4, 9))
        Assert.Equal((150.0, -3.0, 7.0), (b.Min.X4, b.Min.Y4, b.Min.Z))
        Assert.Equal((200.0, 4.0, 9.0), (b.Max.X4, b.Max.Y4, b.Max.Z))
    End Sub
End Class
