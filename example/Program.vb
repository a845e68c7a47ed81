''' <summary>
''' Triangulates nine survey points of a small hill inside their own convex hull, then prints the
''' triangle count, a quad grid sampled from the mesh, and its contour elevations. Initialise must
''' receive the points and the constraints before GetTriangleMesh is called, and the mesh it returns
''' feeds both the grid and the contours.
''' </summary>
Module Program
    Sub Main()
        ' A small hill: survey points around a top in the middle.
        Dim points As New PointList
        For Each xyz In {(0, 0, 10), (100, 5, 11), (95, 100, 13), (5, 95, 12), (50, 50, 20),
                         (30, 60, 16), (70, 35, 17), (60, 80, 15), (25, 25, 14)}
            points.AddVertex(xyz.Item1, xyz.Item2, xyz.Item3)
        Next

        Dim constraints As New Collection
        constraints.Add(points.GetConvexHull())
        Dim triangulator As New Triangulator
        triangulator.Initialise(points, constraints)
        Dim mesh = triangulator.GetTriangleMesh()
        If mesh Is Nothing Then
            Console.WriteLine("Triangulation failed: " & triangulator.LastErrorCode.ToString())
            Return
        End If
        Console.WriteLine("Triangles: " & mesh.TriangleCount)

        Dim grid = mesh.GetSquareQuadMesh(2, 0, "0")
        Console.WriteLine("Square quad grid: " & grid.QuadCount & " quads")
        Dim x1, y1, z1, x2, y2, z2, x3, y3, z3, x4, y4, z4 As Double
        For i = 1 To grid.QuadCount
            grid.GetQuad(i, x1, y1, z1, x2, y2, z2, x3, y3, z3, x4, y4, z4)
            Console.WriteLine($"  ({x1}, {y1}, {z1}) ({x2}, {y2}, {z2}) ({x3}, {y3}, {z3}) ({x4}, {y4}, {z4})")
        Next

        Console.Write("Contour levels:")
        ' A start of -999 begins at the lowest elevation, and levels lie strictly inside the 10 to
        ' 20 range, so a step of 2 gives 12, 14, 16 and 18.
        For Each level As PointList In mesh.InterpolateCurveLevel(2, -999)
            Console.Write(" " & level.Elevation)
        Next
        Console.WriteLine()
    End Sub
End Module
