Public Class TriangulatorTests
    Private Const Hull = Triangulator.cEnumModel.csHull
    Private Const Hole = Triangulator.cEnumModel.csHole
    Private Const Path = Triangulator.cEnumModel.csPath

    <Fact>
    Sub PointsGiveTheDelaunayTriangulation()
        Dim p = Square()
        Dim t = Loaded(p)
        Dim m = t.GetTriangleMesh()
        Assert.Equal(Triangulator.cExitCodes.ecNoErrors, t.LastErrorCode)
        Assert.Equal(6, m.PointCount)
        Assert.Equal(6, m.TriangleCount)
        Assert.Equal(100, Area(m), 9)
        Dim given = Points(p)
        For Each v In Triangles(m)
            ' Each vertex is an input point, and no input point lies inside a triangle's circumcircle.
            For Each c In v
                Assert.Contains((c.X, c.Y, c.Z), given)
            Next
            Dim a = v(0), b = v(1), c3 = v(2)
            For Each q In given
                Dim ax = a.X - q.X, ay = a.Y - q.Y, bx = b.X - q.X, by = b.Y - q.Y, cx = c3.X - q.X, cy = c3.Y - q.Y
                Dim det = (ax * ax + ay * ay) * (bx * cy - cx * by) - (bx * bx + by * by) * (ax * cy - cx * ay) +
                          (cx * cx + cy * cy) * (ax * by - bx * ay)
                ' Triangles are emitted clockwise, where a point inside the circumcircle gives det < 0.
                Assert.True(det >= -0.000001)
            Next
        Next
    End Sub

    <Fact>
    Sub OuterBoundaryDropsTrianglesOutsideIt()
        Dim L = Constraint(Hull, 0, 0, 10, 0, 10, 5, 5, 5, 5, 10, 0, 10)
        Dim m = Loaded(Square(), L).GetTriangleMesh()
        Assert.Equal(75, Area(m), 9)
        For Each v In Triangles(m)
            Assert.False((v(0).X + v(1).X + v(2).X) / 3 > 5 And (v(0).Y + v(1).Y + v(2).Y) / 3 > 5)
        Next
        ' The hull of the points as a boundary keeps the whole square, though it runs through the
        ' middle point of each side of this grid; the ring closed by hand gives the same mesh as
        ' the open one.
        Dim p As New PointList
        For i = 0 To 8
            p.AddVertex(10 * (i Mod 3), 10 * (i \ 3), 0)
        Next
        Assert.Equal(400, Area(Loaded(p, p.GetConvexHull()).GetTriangleMesh()), 9)
        Dim closed = Constraint(Hull, 0, 0, 10, 0, 10, 5, 5, 5, 5, 10, 0, 10, 0, 0)
        Assert.Equal(Triangles(m), Triangles(Loaded(Square(), closed).GetTriangleMesh()))
    End Sub

    <Fact>
    Sub HoleDropsTrianglesInsideIt()
        Dim m = Loaded(Square(), Constraint(Hole, 4, 4, 6, 4, 6, 6, 4, 6)).GetTriangleMesh()
        Assert.Equal(96, Area(m), 9)
        Assert.True(HasEdge(m, 4, 4, 6, 4))
        Assert.True(HasEdge(m, 6, 6, 4, 6))
    End Sub

    <Fact>
    Sub BreaklineBecomesMeshEdges()
        ' The line crosses the edges of the plain mesh; its ends are new vertices on the border.
        Dim m = Loaded(Square(), Constraint(Path, 0, 5, 10, 5)).GetTriangleMesh()
        Assert.True(HasEdge(m, 0, 5, 10, 5))
        Assert.Equal(8, m.PointCount)
        Assert.Equal(100, Area(m), 9)
        ' A polyline: each of its segments is an edge.
        m = Loaded(Square(), Constraint(Path, 1, 8, 5, 9, 9, 2)).GetTriangleMesh()
        Assert.True(HasEdge(m, 1, 8, 5, 9))
        Assert.True(HasEdge(m, 5, 9, 9, 2))
        ' A line ending at the origin, the place an unset point index also reads.
        m = Loaded(Square(), Constraint(Path, 7, 10, 0, 0)).GetTriangleMesh()
        Assert.True(HasEdge(m, 7, 10, 0, 0))
        Assert.Equal(100, Area(m), 9)
        ' (9,5) lies just above the line, so the cavity above it is not convex.
        m = Loaded(Constraint(Triangulator.cEnumModel.tdPoint, 7, 4, 12, 2, 9, 8, 7, 9, 9, 5), Constraint(Path, 5, 8, 15, 0)).GetTriangleMesh()
        Assert.True(HasEdge(m, 5, 8, 15, 0))
        Assert.Equal(7, m.TriangleCount)
        Assert.Equal(30, Area(m), 9)
    End Sub

    <Fact>
    Sub ConstraintsOverARegularGridNeitherLoseNorDoubleTriangles()
        ' Four or more vertices of a side of the constraint often lie on one circle here.
        Dim p As New PointList
        For i = 0 To 24
            p.AddVertex(i Mod 5, i \ 5, (i Mod 5) * (i \ 5))
        Next
        Assert.Equal(14, Area(Loaded(p, Constraint(Hole, 0.5, 0.5, 2.5, 0.5, 2.5, 1.5, 0.5, 1.5)).GetTriangleMesh()), 9)
        Dim m = Loaded(p, Constraint(Path, 0, 0.5, 4, 3.5)).GetTriangleMesh()
        Assert.Equal(16, Area(m), 9)
        Assert.True(HasEdge(m, 0, 0.5, 2, 2))
        p = New PointList
        For i = 0 To 99
            p.AddVertex(10 * (i Mod 10), 10 * (i \ 10), 0)
        Next
        m = Loaded(p, Constraint(Hull, 2, 3, 88, 3, 88, 44, 44, 44, 44, 88, 2, 88)).GetTriangleMesh()
        Assert.Equal(86 * 41 + 44 * 42, Area(m), 9)
    End Sub

    <Fact>
    Sub FailuresGiveNothingAndTheirCode()
        Dim t = Loaded(New PointList)
        Assert.Null(t.GetTriangleMesh())
        Assert.Equal(Triangulator.cExitCodes.ecMissingData, t.LastErrorCode)
        ' A hole around all the points leaves no triangle.
        t = Loaded(Square(), Constraint(Hole, -1, -1, 11, -1, 11, 11, -1, 11))
        Assert.Null(t.GetTriangleMesh())
        Assert.Equal(Triangulator.cExitCodes.ecWrongConstraints, t.LastErrorCode)
        t = Loaded(Square())
        AbortProc = True
        Assert.Null(t.GetTriangleMesh())
        Assert.Equal(Triangulator.cExitCodes.ecInterruptByUser, t.LastErrorCode)
        Assert.False(AbortProc)
        Assert.Equal(6, t.GetTriangleMesh().TriangleCount)
    End Sub

    <Fact>
    Sub InitialiseReplacesWhatWasLoadedAndSkipsRepeatedPlaces()
        Dim t = Loaded(Square(), Constraint(Hole, 4, 4, 6, 4, 6, 6, 4, 6))
        Dim p = Square()
        p.AddVertex(7, 6, 99)
        t.Initialise(p, Nothing)
        Dim m = t.GetTriangleMesh()
        Assert.Equal(6, m.PointCount)
        Assert.Equal(100, Area(m), 9)
    End Sub
End Class
