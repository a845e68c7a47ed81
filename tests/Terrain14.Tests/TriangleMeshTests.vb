Public Class TriangleMeshTests
    Private Shared Function Plane(x As Double, y As Double) As Double
        Return x + 2 * y
    End Function

    Private Shared Function Mesh(Optional Offset As Double = 0) As TriangleMesh
        Return Loaded(Square(Offset)).GetTriangleMesh()
    End Function

    <Fact>
    Sub SquareGridCoversTheMeshWithItsElevations()
        ' Terrain away from the origin: the grid starts at the points' smallest X and largest Y.
        Dim m = Mesh(100)
        Dim q = m.GetSquareQuadMesh(2, -5, "0")
        Assert.Equal(Triangulator.cEnumModel.tdSquareQuadMesh, q.Model)
        Assert.Equal(4, q.QuadCount)
        Assert.Equal((100.0, 110.0, Plane(0, 10) + 100), Quad(q, 1)(0))
        Assert.Equal({(105.0, 105.0, Plane(5, 5) + 100), (105.0, 100.0, Plane(5, 0) + 100),
                      (110.0, 100.0, Plane(10, 0) + 100), (110.0, 105.0, Plane(10, 5) + 100)}, Quad(q, 4))
        Assert.Equal(100, m.GetSquareQuadMesh(10, -5, "0").QuadCount)
        ' A mesh under one unit wide, as in degrees.
        Dim p As New PointList
        For Each xy In {(0, 0), (10, 0), (10, 10), (0, 10), (3, 4), (7, 6)}
            p.AddVertex(xy.Item1 / 100, xy.Item2 / 100, 0)
        Next
        q = Loaded(p).GetTriangleMesh().GetSquareQuadMesh(2, -5, "0")
        Assert.Equal(4, q.QuadCount)
        Assert.Equal((0.1, 0.05, 0.0), Quad(q, 4)(3))
    End Sub

    <Fact>
    Sub GridMarginsAreTheirShareOfTheWidthAndTakeBaseQuote()
        Dim m = Mesh()
        Dim quarter = Quad(m.GetSquareQuadMesh(2, -5, StringTable.StringResources.GetEntry0()), 1)
        Dim whole = Quad(m.GetSquareQuadMesh(2, -5, StringTable.StringResources.GetEntry1()), 1)
        Dim tenth = Quad(m.GetSquareQuadMesh(2, -5, "10"), 1)
        Assert.Equal((-2.5, 12.5, -5.0), quarter(0))
        Assert.Equal((-10.0, 20.0, -5.0), whole(0))
        Assert.Equal((-1.0, 11.0, -5.0), tenth(0))
        ' The grid's centre node lies on the mesh and takes its elevation.
        Assert.Equal((5.0, 5.0, Plane(5, 5)), whole(2))
    End Sub

    <Fact>
    Sub ContourLinesLieOnTheirLevels()
        Dim m = Mesh()
        Dim levels = m.InterpolateCurveLevel(5, -999)
        Assert.Equal({5.0, 10.0, 15.0, 20.0, 25.0}, levels.Cast(Of PointList).Select(Function(l) l.Elevation))
        For Each l As PointList In levels
            Assert.Equal(Triangulator.cEnumModel.tdCurveLevel, l.Model)
            Assert.True(l.Count >= 2)
            For Each pt In Points(l)
                Assert.Equal(l.Elevation, pt.Z)
                Assert.Equal(l.Elevation, Plane(pt.X, pt.Y), 9)
            Next
        Next
        ' A given start replaces the lowest elevation, and a new call replaces the old levels.
        levels = m.InterpolateCurveLevel(5, 12)
        Assert.Equal({12.0, 17.0, 22.0, 27.0}, levels.Cast(Of PointList).Select(Function(l) l.Elevation))
        ' More levels than there is first room for: each step of 0.125 strictly inside 0..30.
        Assert.Equal(239, m.InterpolateCurveLevel(0.125, -999).Count)
        ' A step beyond twice the range gives no level, and a zero step fails.
        Assert.Null(m.InterpolateCurveLevel(100, -999))
        Assert.Equal(Triangulator.cExitCodes.ecNoErrors, m.LastErrorCode)
        Assert.Null(m.InterpolateCurveLevel(0, -999))
        Assert.Equal(Triangulator.cExitCodes.ecGeneralFailure, m.LastErrorCode)
    End Sub

    <Fact>
    Sub AbortStopsTheContours()
        Dim m = Mesh()
        AbortProc = True
        Assert.Null(m.InterpolateCurveLevel(5, -999))
        Assert.Equal(Triangulator.cExitCodes.ecInterruptByUser, m.LastErrorCode)
        Assert.False(AbortProc)
    End Sub

    Private Shared Function Vertices(m As TriangleMesh) As HashSet(Of (X As Double, Y As Double, Z As Double))
        Return Triangles(m).SelectMany(Function(v) v).Select(Function(c) (c.X, c.Y, c.Z)).ToHashSet()
    End Function

    <Fact>
    Sub MultiPassAddsTheIncircleCentres()
        Dim m = Mesh()
        Dim refined = m.MultiPass(Nothing)
        Assert.Equal(12, refined.PointCount)
        Assert.Equal(100, Area(refined), 9)
        Dim have = Vertices(refined)
        For Each v In Triangles(m)
            ' The incentre weighs each vertex by the length of the side across from it.
            Dim a = Math.Sqrt((v(1).X - v(2).X) ^ 2 + (v(1).Y - v(2).Y) ^ 2)
            Dim b = Math.Sqrt((v(0).X - v(2).X) ^ 2 + (v(0).Y - v(2).Y) ^ 2)
            Dim c = Math.Sqrt((v(0).X - v(1).X) ^ 2 + (v(0).Y - v(1).Y) ^ 2)
            Dim x = (a * v(0).X + b * v(1).X + c * v(2).X) / (a + b + c)
            Dim y = (a * v(0).Y + b * v(1).Y + c * v(2).Y) / (a + b + c)
            ' Its elevation is the mean of the surface there and the triangle's mid-range.
            Dim z = (Plane(x, y) + (v.Min(Function(p) p.Z) + v.Max(Function(p) p.Z)) / 2) / 2
            Assert.Contains(have, Function(p) Math.Abs(p.X - x) < 0.000001 And Math.Abs(p.Y - y) < 0.000001 And Math.Abs(p.Z - z) < 0.000001)
        Next
        ' Triangles whose incircle radius is below the Tolerance add no point.
        Assert.Equal(6, m.MultiPass(Nothing, 100).PointCount)
    End Sub

    <Fact>
    Sub MultiPassAddsEachEdgeMidpointOnce()
        Dim m = Mesh()
        Dim refined = m.MultiPass(Nothing, 0, 1)
        ' Six points and six triangles have eleven edges.
        Assert.Equal(17, refined.PointCount)
        Assert.Equal(100, Area(refined), 9)
        Dim have = Vertices(refined)
        For Each v In Triangles(m)
            For k = 0 To 2
                Dim a = v(k), b = v((k + 1) Mod 3)
                Assert.Contains(((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2), have)
            Next
        Next
        ' Only the border edges, ten long, reach a Tolerance of 10.
        Assert.Equal(10, m.MultiPass(Nothing, 10, 1).PointCount)
        ' Given the boundary the mesh was built with, the midpoints on it keep the same area.
        Dim L = Constraint(Triangulator.cEnumModel.csHull, 0, 0, 10, 0, 10, 5, 5, 5, 5, 10, 0, 10)
        Dim c As New Collection From {L}
        Assert.Equal(75, Area(Loaded(Square(), L).GetTriangleMesh().MultiPass(c, 0, 1)), 9)
    End Sub

    <Fact>
    Sub MeshAndQuadsBuiltByHand()
        ' A 12 x 12 grid of unit cells, each cut into two triangles, on the plane z = x + y.
        Dim m As New TriangleMesh
        For i = 0 To 12
            For j = 0 To 12
                m.AddPoint(i, j, i + j)
            Next
        Next
        For i = 0 To 11
            For j = 0 To 11
                m.AddTriangle(i, j, i + j, 0, i + 1, j, i + j + 1, 0, i + 1, j + 1, i + j + 2, 0)
                m.AddTriangle(i, j, i + j, 0, i + 1, j + 1, i + j + 2, 0, i, j + 1, i + j + 1, 0)
            Next
        Next
        Assert.Equal(288, m.TriangleCount)
        Assert.Equal(144, Area(m), 9)
        Dim last = Triangles(m).Last()
        Assert.Equal({(11.0, 11.0, 22.0, 0), (12.0, 12.0, 24.0, 0), (11.0, 12.0, 23.0, 0)}, last)
        ' A Tolerance above every incircle adds no point, so this triangulates the points added.
        Dim again = m.MultiPass(Nothing, 100)
        Assert.Equal(169, again.PointCount)
        Assert.Equal(144, Area(again), 9)

        Dim q As New QuadMesh
        q.AddQuad(0, 0, 1, 1, 0, 2, 1, 1, 3, 0, 1, 4)
        q.AddQuad(5, 5, 5, 6, 5, 5, 6, 6, 5, 5, 6, 5)
        Assert.Equal(2, q.QuadCount)
        Assert.Equal({(0.0, 0.0, 1.0), (1.0, 0.0, 2.0), (1.0, 1.0, 3.0), (0.0, 1.0, 4.0)}, Quad(q, 1))
    End Sub
End Class
