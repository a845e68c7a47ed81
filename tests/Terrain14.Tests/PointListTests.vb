''' <summary>
''' Checks that PointList keeps points in insertion order, reads them back 1-based through GetPoint,
''' ignores indexes outside 1..Count, and tracks their bounding box. For example, point 175 of 200
''' reads (275, 125). It also checks that the convex hull is a csHull open ring of only the outer
''' corners, starting at (0, 10) and running clockwise, and that an empty list has no hull.
''' </summary>
Public Class PointListTests
    <Fact>
    Sub PointsAddedReadBackWithTheirBox()
        Dim p As New PointList
        For i = 1 To 200
            p.AddVertex(100 + i, 300 - i, 50 + i Mod 7)
        Next
        Assert.Equal(Triangulator.cEnumModel.tdPoint, p.Model)
        Assert.Equal(200, p.Count)
        Dim x, y, z, t As Double
        p.GetPoint(175, x, y, z, t)
        Assert.Equal((275.0, 125.0, 50.0 + 175 Mod 7, 175.0), (x, y, z, t))
        ' Index 0 and past Count leave the outputs as they were.
        p.GetPoint(0, x, y, z)
        p.GetPoint(201, x, y, z)
        Assert.Equal((275.0, 125.0), (x, y))
        Dim xmin, ymin, zmin, xmax, ymax, zmax As Double
        p.GetExtents(xmin, ymin, zmin, xmax, ymax, zmax)
        Assert.Equal((101.0, 100.0, 50.0, 300.0, 299.0, 56.0), (xmin, ymin, zmin, xmax, ymax, zmax))
    End Sub

    <Fact>
    Sub ConvexHullIsTheOuterCornersAsAnOpenRing()
        Dim p As New PointList
        For Each xy In {(5, 5), (0, 0), (10, 0), (10, 10), (0, 10), (5, 2)}
            p.AddVertex(xy.Item1, xy.Item2, 1)
        Next
        Dim hull = p.GetConvexHull()
        Assert.Equal(Triangulator.cEnumModel.csHull, hull.Model)
        Assert.Equal({(0.0, 10.0, 1.0), (10.0, 10.0, 1.0), (10.0, 0.0, 1.0), (0.0, 0.0, 1.0)}, Points(hull))
        Assert.Null(New PointList().GetConvexHull())
    End Sub
End Class
