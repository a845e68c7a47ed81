' AbortProc is one flag for the whole library, so tests that set it must not run beside others.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Terrains and measures that the tests share.
''' </summary>
Module Samples
    ''' <summary>
    ''' The four corners of a 10 x 10 square and two points inside it, moved by Offset along X, Y
    ''' and Z, all on the plane z = x + 2y (before the move), so the mesh gives that plane anywhere.
    ''' </summary>
    Function Square(Optional Offset As Double = 0) As PointList
        Dim p As New PointList
        For Each xy In {(0, 0), (10, 0), (10, 10), (0, 10), (3, 4), (7, 6)}
            p.AddVertex(xy.Item1 + Offset, xy.Item2 + Offset, xy.Item1 + 2 * xy.Item2 + Offset)
        Next
        Return p
    End Function

    ''' <summary>
    ''' A constraint of the given model through the points (x1, y1, x2, y2, ...), at elevation 0.
    ''' </summary>
    Function Constraint(Model As Triangulator.cEnumModel, ParamArray xy() As Double) As PointList
        Dim p As New PointList With {.Model = Model}
        For i = 0 To xy.Length - 1 Step 2
            p.AddVertex(xy(i), xy(i + 1), 0)
        Next
        Return p
    End Function

    Function Loaded(Points As PointList, ParamArray Constraints() As PointList) As Triangulator
        Dim c As New Collection
        For Each k In Constraints
            c.Add(k)
        Next
        Dim t As New Triangulator
        t.Initialise(Points, c)
        Return t
    End Function

    ''' <summary>
    ''' Each triangle's three vertices as (x, y, z, point index).
    ''' </summary>
    Function Triangles(m As TriangleMesh) As List(Of (X As Double, Y As Double, Z As Double, T As Integer)())
        Dim all As New List(Of (X As Double, Y As Double, Z As Double, T As Integer)())
        For i = 1 To m.TriangleCount
            Dim x1, y1, z1, x2, y2, z2, x3, y3, z3 As Double, i1, i2, i3 As Integer
            m.GetTriangle(i, x1, y1, z1, i1, x2, y2, z2, i2, x3, y3, z3, i3)
            all.Add({(x1, y1, z1, i1), (x2, y2, z2, i2), (x3, y3, z3, i3)})
        Next
        Return all
    End Function

    Function Area(m As TriangleMesh) As Double
        Dim sum As Double
        For Each v In Triangles(m)
            sum += Math.Abs((v(1).X - v(0).X) * (v(2).Y - v(0).Y) - (v(2).X - v(0).X) * (v(1).Y - v(0).Y)) / 2
        Next
        Return sum
    End Function

    Function HasEdge(m As TriangleMesh, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Boolean
        For Each v In Triangles(m)
            For k = 0 To 2
                Dim a = v(k), b = v((k + 1) Mod 3)
                If (a.X = x1 And a.Y = y1 And b.X = x2 And b.Y = y2) Or
                   (a.X = x2 And a.Y = y2 And b.X = x1 And b.Y = y1) Then Return True
            Next
        Next
        Return False
    End Function

    Function Points(p As PointList) As List(Of (X As Double, Y As Double, Z As Double))
        Dim all As New List(Of (X As Double, Y As Double, Z As Double))
        For i = 1 To p.Count
            Dim x, y, z As Double
            p.GetPoint(i, x, y, z)
            all.Add((x, y, z))
        Next
        Return all
    End Function

    Function Quad(q As QuadMesh, idx As Integer) As (X As Double, Y As Double, Z As Double)()
        Dim x1, y1, z1, x2, y2, z2, x3, y3, z3, x4, y4, z4 As Double
        q.GetQuad(idx, x1, y1, z1, x2, y2, z2, x3, y3, z3, x4, y4, z4)
        Return {(x1, y1, z1), (x2, y2, z2), (x3, y3, z3), (x4, y4, z4)}
    End Function
End Module
