' Holds a triangulated surface as 1-based growable arrays of vertices and triangles, and derives
' three products from the triangles: a square grid of quads whose corner heights are read off the
' triangle planes, a denser mesh rebuilt by a Triangulator from extra points, and level curves.
' Bx, the envelope that sizes the grid and the range of levels, is grown only by AddPoint, so
' those two methods depend on points having been added and not just triangles. Level curves follow
' a fixed order: each plane is cut against every triangle into segments in RR, Cercacatene joins
' segments with matching ends into chains in cc, and Organizzacatene cleans the chains and writes
' them as point lists into Levels. Dispose drops the triangle, chain and segment arrays, so the
' surface methods have nothing to read afterwards.
Imports Terrain14.TerrModule


<System.Runtime.InteropServices.ProgId("TriangleMesh_NET.TriangleMesh")> _
Partial Public Class TriangleMesh
    Implements IDisposable             '/// dichiarazione che la classe supporta l'interfaccia IDisposable
#Region "Enumerations"
    '/// enumerazione delle modalita di generazione delle curve livello
    Enum clCurveMode
        CL_PLAIN = 1
    End Enum
#End Region
#Region "Private Declarations"
    Public Model As Triangulator.cEnumModel              '/// tipo di modello
    ''' <summary>
    ''' Growth bounds for Vert and Tr: when a count reaches its bound, the bound doubles and the
    ''' array is resized with Preserve. Each array is declared after its bound, so its initializer
    ''' sees 150.
    ''' </summary>
    Dim MaxPoints As Integer = 150                    '/// massimo numero di vertici allocati per ReDim Preserve
    Dim MaxTri As Integer = 150                       '/// numero di elementi allocati nel vettore Tr
    ''' <summary>
    ''' Slot 0 is never written; AddPoint increments PointCount before storing, so vertices live at
    ''' 1 to PointCount.
    ''' </summary>
    Dim Vert(0 To MaxPoints) As Coord3                '/// vettore dei vertici in formato Coord3
    Public PointCount As Integer                     '/// Numero dei vertici inseriti in Vert
    ''' <summary>
    ''' Envelope of the added vertices; AddTriangle does not touch it. It sizes the quad grid and
    ''' gives the Z range of the level curves.
    ''' </summary>
    Dim Bx As Box3                                   '/// box di inviluppo della mesgia triangolare
    ''' <summary>
    ''' Triangles at 1 to TriangleCount; each corner holds the coordinates and T value passed to
    ''' AddTriangle rather than an index into Vert.
    ''' </summary>
    Dim Tr(0 To MaxTri) As Triangolo                 '/// vettore dei triangoli
    Public TriangleCount As Integer                  '/// numero dei triangoli contenuti in Tr
    Dim MaxRR As Integer = 150
    Dim MaxLL As Integer = 150
    Dim MaxCC As Integer = 150
    Dim LL(0 To MaxLL) As linee
    ''' <summary>
    ''' RR holds one entry per level, with the plane height and its cut segments, starting at RR(1);
    ''' cc holds the chains that Cercacatene builds from them, at 1 to CCCount.
    ''' </summary>
    Dim RR(0 To MaxRR) As Rami
    Dim cc(0 To MaxCC) As Catena                    '/// array delle catene
    Dim RRCount As Integer = 0                       '/// numero delle RR deli rami
    Dim CCCount As Integer = 0                       '/// numero delle catene
    ''' <summary>
    ''' Scratch copy of the current triangle's corners for IntersezioneTriangolo_Piano.
    ''' </summary>
    Dim tri(2) As Coord3                          '/// array di supporto
    ''' <summary>
    ''' Control points written by Spezza; only slots 1 and 2 are used.
    ''' </summary>
    Dim Bez(2) As XY                             '/// vettore dei punti Beziers
    ''' <summary>
    ''' Divisor for the control-point offset in Spezza, taken from the Smooth argument; a larger
    ''' value keeps the control points nearer the segment ends.
    ''' </summary>
    Dim Taglio As Double                         '/// lunghezza del segmento di tangebza
    ''' <summary>
    ''' Output of InterpolateCurveLevel; the same Collection object is returned and then emptied at
    ''' the start of the next call, so a caller holding it sees it change.
    ''' </summary>
    Dim Levels As Collection
    Dim iSez() As Coord3
    Public LastErrorCode As Triangulator.cExitCodes
    Private CurveMode As clCurveMode


    Dim ngrp, ncpr As Integer

    Public GUID As String
#End Region


#Region "IDisposable Support"
    ''' <summary>
    ''' Makes the release run only on the first Dispose call.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Drops the references to the working arrays; Vert and the counts are left as they are.
    ''' </summary>
    Private Sub DisposeObjects()
        If Not tri Is Nothing Then
            tri = Nothing
        End If
        If Not iSez Is Nothing Then
            iSez = Nothing
        End If

        If Not RR Is Nothing Then
            RR = Nothing
        End If

        If Not cc Is Nothing Then
            cc = Nothing
        End If
        If Not LL Is Nothing Then
            LL = Nothing
        End If
        If Not Tr Is Nothing Then
            Tr = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The disposing flag is not read; the first call releases the same arrays either way.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            DisposeObjects()
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Public Subs and Function"
    ''' <summary>
    ''' Create a Square QuadMesh that cover the Delaunay triangles 
    ''' </summary>
    Public Function GetSquareQuadMesh(ByRef NumCells As Integer, ByRef BaseQuote As Double, ByVal Large As String) As QuadMesh
        Dim qm As New QuadMesh
        qm.Model = Triangulator.cEnumModel.tdSquareQuadMesh
        Dim Spostamento As Double
        Dim DeltaX, DeltaY As Double
        Dim Pass, j, i, kDelaunay, KI, Quad_Dx_SX, Quad_Dx_BASSO As Integer
        Dim nx, ny As Double
        Dim PuntoX, PuntoY As Double
        Dim i_ As Integer
        Dim Quad(3) As Integer
        Dim QuadB(4) As XY
        Dim PS As Short
        Dim xDelaunay(3) As XY
        Dim z1, z2, z3 As Double

        Dim dx, dy, Delta As Double
        Dim DeltaZ As Double
        Dim Found As Boolean
        Dim Num_vertici_totali_quadgrid As Double

        Dim pto3d() As Coord3
        Dim quadmap(3) As Integer

        Dim b As Box3
        Dim SpostamentoQuad As Double
        b = Bx

        ' Large picks the margin added to each side: the first resource entry means 25 percent of
        ' the side, the second means the full side, and anything else is read by Val as a percent.
        ' Example: an X extent of 0 to 100 with Large "10" becomes -10 to 110.
        If Large = StringTable.StringResources.GetEntry0() Then
            SpostamentoQuad = 25
            DeltaX = ((b.Max.X4 - b.Min.X4) / 100) * SpostamentoQuad
            DeltaY = ((b.Max.Y4 - b.Min.Y4) / 100) * SpostamentoQuad
        ElseIf Large = StringTable.StringResources.GetEntry1() Then
            DeltaX = b.Max.X4 - b.Min.X4
            DeltaY = b.Max.Y4 - b.Min.Y4
        Else
            ' Val returns 0 for text that does not start with a number, which leaves no margin.
            SpostamentoQuad = Val(Large)
            DeltaX = ((b.Max.X4 - b.Min.X4) / 100) * SpostamentoQuad
            DeltaY = ((b.Max.Y4 - b.Min.Y4) / 100) * SpostamentoQuad
        End If
        b.Min.X4 -= DeltaX
        b.Max.X4 += DeltaX
        b.Min.Y4 -= DeltaY
        b.Max.Y4 += DeltaY

        ' Pads the shorter side so the box is square. Continuing the example with Y from 0 to 40:
        ' X spans 120 and Y spans 48 (-4 to 44), so Y Max grows by 72 to 116.
        nx = b.Max.X4 - b.Min.X4
        ny = b.Max.Y4 - b.Min.Y4
        Spostamento = Math.Abs(nx - ny)
        If ny > nx Then
            b.Max.X4 += Spostamento
        Else
            b.Max.Y4 += Spostamento
        End If

        ' Int truncates the side before dividing. A side of 240.7 with NumCells 10 gives a cell
        ' size of 24. A side below one unit, as in degrees, is taken whole.
        Spostamento = Int(b.Max.X4 - b.Min.X4) / NumCells
        If Spostamento = 0 Then Spostamento = (b.Max.X4 - b.Min.X4) / NumCells

        ' Points per side, both ends included; the squared box gives both counts the same value,
        ' which the quad loop relies on by using nx as the column length. Example: side 120 and
        ' NumCells 10 give a step of 12 and 11 points per side, 121 in all.
        nx = Int((b.Max.X4 - b.Min.X4) / Spostamento) + 1
        ny = Int((b.Max.Y4 - b.Min.Y4) / Spostamento) + 1

        Num_vertici_totali_quadgrid = nx * ny

        ' pto3d is filled from index 1; slot 0 stays empty, matching the 1-based indices of the
        ' quad loop.
        ReDim pto3d(Num_vertici_totali_quadgrid)
        KI = 0
        ' Points are stored column by column: X rises per column and Y runs from top to bottom
        ' within a column, so point KI is followed by the point below it, and the point to its
        ' right is nx further on. KI is checked against the total so that extra loop steps from
        ' rounding stop instead of writing past pto3d.
        For PuntoX = b.Min.X4 To b.Max.X4 Step Spostamento
            For PuntoY = b.Max.Y4 To b.Min.Y4 Step -Spostamento
                KI += 1
                If KI > Num_vertici_totali_quadgrid Then Exit For
                Found = False
                ' Triangles are scanned in order; the first one that passes MinMax and whose
                ' Inside result exceeds 1 supplies the height.
                For kDelaunay = 1 To TriangleCount
                    If MinMax(PuntoX, PuntoY, Tr(kDelaunay).VertexA, Tr(kDelaunay).VertexB, Tr(kDelaunay).VertexC) Then
                        xDelaunay(1).X = Tr(kDelaunay).VertexA.X4
                        xDelaunay(1).Y = Tr(kDelaunay).VertexA.Y4
                        z1 = Tr(kDelaunay).VertexA.Z
                        xDelaunay(2).X = Tr(kDelaunay).VertexB.X4
                        xDelaunay(2).Y = Tr(kDelaunay).VertexB.Y4
                        z2 = Tr(kDelaunay).VertexB.Z
                        xDelaunay(3).X = Tr(kDelaunay).VertexC.X4
                        xDelaunay(3).Y = Tr(kDelaunay).VertexC.Y4
                        z3 = Tr(kDelaunay).VertexC.Z
                        QuadB(1) = xDelaunay(1)
                        QuadB(2) = xDelaunay(2)
                        QuadB(3) = xDelaunay(3)
                        QuadB(4) = xDelaunay(1)
                        i_ = 4
                        Inside(QuadB, i_, PuntoX, PuntoY, PS)
                        '/// verifica di ogni punto se interno al triangolo Delaunay o al contorno
                        If PS > 1 Then
                            ' dx, dy and Delta are the cross product of the two edges leaving
                            ' corner 3, the plane's normal, and Delta is twice the signed area;
                            ' the plane gives Z = z1 - (dx*(X-x1) + dy*(Y-y1)) / Delta. Example:
                            ' corners (0,0,0), (10,0,10) and (0,10,20) give dx 100, dy 200 and
                            ' Delta -100, so point (2,3) gets 8.
                            dx =
    (xDelaunay(2).Y - xDelaunay(3).Y) * (z1 - z3) -
    (z2 - z3) * (xDelaunay(1).Y - xDelaunay(3).Y)
                            dy =
    (z2 - z3) * (xDelaunay(1).X - xDelaunay(3).X) -
    (xDelaunay(2).X - xDelaunay(3).X) * (z1 - z3)
                            Delta =
    (xDelaunay(2).X - xDelaunay(3).X) * (xDelaunay(1).Y - xDelaunay(3).Y) -
    (xDelaunay(2).Y - xDelaunay(3).Y) * (xDelaunay(1).X - xDelaunay(3).X)
                            DeltaZ = z1 - (dx * (PuntoX - xDelaunay(1).X) + dy * (PuntoY - xDelaunay(1).Y)) / Delta
                            pto3d(KI).X4 = PuntoX
                            pto3d(KI).Y4 = PuntoY
                            pto3d(KI).Z = DeltaZ
                            Found = True
                            Exit For
                        End If

                    End If
                Next kDelaunay
                ' Grid points outside every triangle take BaseQuote as their height.
                If Not Found Then
                    pto3d(KI).X4 = PuntoX
                    pto3d(KI).Y4 = PuntoY
                    pto3d(KI).Z = BaseQuote
                End If
            Next PuntoY
            If KI > Num_vertici_totali_quadgrid Then Exit For
        Next PuntoX


        ' Each quad uses point i, the point below it (i+1), the point beside that one in the next
        ' column (i+nx+1) and the point beside i (i+nx), in that order around the cell.
        i = 0
        j = 0
        Quad_Dx_SX = 0
        Quad_Dx_BASSO = 0
        Pass = 0
        Do
            Pass += 1
            i += 1
            j = i + 1
            Quad_Dx_SX = i + nx + 1
            Quad_Dx_BASSO = i + nx
            ' At the bottom of a column there is no point below, so two indices are made negative
            ' and the check below skips the quad. With nx 11, i = 11, 22, ... are skipped, and 121
            ' points yield 100 quads.
            If Pass = nx Then
                Quad_Dx_BASSO *= -1
                j *= -1
                Pass = 0
            End If
            quadmap(0) = i
            quadmap(1) = j
            quadmap(2) = Quad_Dx_SX
            quadmap(3) = Quad_Dx_BASSO
            If quadmap(0) < 0 Or quadmap(1) < 0 Or quadmap(2) < 0 Or quadmap(3) < 0 Then GoTo SaltoQuad
            For i_ = 0 To 3
                Quad(i_) = Math.Abs(quadmap(i_))
            Next
            qm.AddQuad(pto3d(Quad(0)).X4, pto3d(Quad(0)).Y4, pto3d(Quad(0)).Z, _
             pto3d(Quad(1)).X4, pto3d(Quad(1)).Y4, pto3d(Quad(1)).Z, _
                pto3d(Quad(2)).X4, pto3d(Quad(2)).Y4, pto3d(Quad(2)).Z, _
                 pto3d(Quad(3)).X4, pto3d(Quad(3)).Y4, pto3d(Quad(3)).Z)

SaltoQuad:
        Loop While Quad_Dx_SX < Num_vertici_totali_quadgrid
        Return qm
    End Function

    ''' <summary>
    ''' Builds a denser mesh: copies every vertex, adds new points for each triangle according to
    ''' mode, and triangulates the whole list again with the constraints in Constr. This mesh itself
    ''' is only read.
    ''' </summary>
    Public Function MultiPass(ByRef Constr As Collection, Optional ByRef Tolerance As Double = 0,
                              Optional ByRef mode As Integer = 0) As TriangleMesh
        Dim mt As New Triangulator
        Dim plist As New PointList
        Dim i As Integer
        '/// MODE = 0 CENTER OF CIRCUMSCRIBED CIRCLE
        '/// MODE =1 MIDDLE POINTS ON EXTERNAL EDGE OF TRIANGLE
        '/// move the Delaunay vertex to the plist
        For i = 1 To PointCount
            plist.AddVertex(Vert(i).X4, Vert(i).Y4, Vert(i).Z, Vert(i).T)
        Next
        Dim p, p1, p2, p3 As Coord3
        Dim radius, Elevation1, Elevation2, Elevation3 As Double
        '/// on the Delaunay triangles execute : Circle Center , Middle line
        For i = 1 To TriangleCount
            With Tr(i)
                Select Case mode
                    Case 0  '///  center of circle
                        ' Mode 0 takes the p1 and radius left by CircleInTriangle; with a positive
                        ' Tolerance, a triangle whose radius is below it adds nothing.
                        CircleInTriangle(.VertexA, .VertexB, .VertexC, p1, radius, p3, p, p2, False)
                        If Tolerance > 0 And radius < Tolerance Then Continue For
                        ' The height averages the surface with the middle of the triangle's height
                        ' range. Example: corners at 10, 20 and 40 give 25; if InterpolateZ
                        ' returns 21, the point gets (21 + 25) / 2 = 23. A point outside every
                        ' triangle interpolates to 0.
                        Elevation1 = Math.Min(Math.Min(Tr(i).VertexA.Z, Tr(i).VertexB.Z), Tr(i).VertexC.Z)
                        Elevation2 = Math.Max(Math.Max(Tr(i).VertexA.Z, Tr(i).VertexB.Z), Tr(i).VertexC.Z)
                        Elevation3 = Elevation1 + (Elevation2 - Elevation1) * 0.5
                        p1.Z = (InterpolateZ(p1.X4, p1.Y4) + Elevation3) / 2
                        plist.AddVertex(p1.X4, p1.Y4, p1.Z)

                    Case 1  '///  Middle x2 line 
                        ' Mode 1 reuses the Elevation variables as the lengths of edges AB, BC and
                        ' CA. Each edge at least Tolerance long, or every edge when Tolerance is
                        ' 0, adds its midpoint, so an edge shared by two triangles gives its
                        ' midpoint once from each. A negative Tolerance adds no midpoints, and a
                        ' mode other than 0 or 1 adds no points.
                        If Tolerance > 0 Then
                            Elevation1 = Distance(Tr(i).VertexA.X4, Tr(i).VertexA.Y4, Tr(i).VertexB.X4, Tr(i).VertexB.Y4)
                            Elevation2 = Distance(Tr(i).VertexB.X4, Tr(i).VertexB.Y4, Tr(i).VertexC.X4, Tr(i).VertexC.Y4)
                            Elevation3 = Distance(Tr(i).VertexC.X4, Tr(i).VertexC.Y4, Tr(i).VertexA.X4, Tr(i).VertexA.Y4)
                        End If
                        If (Tolerance > 0 And Elevation1 >= Tolerance) Or
                        Tolerance = 0 Then
                            p1 = MidLine(Tr(i).VertexA, Tr(i).VertexB)         '/// A-B 
                            plist.AddVertex(p1.X4, p1.Y4, InterpolateZ(p1.X4, p1.Y4))
                        End If
                        If (Tolerance > 0 And Elevation2 >= Tolerance) Or
                            Tolerance = 0 Then
                            p1 = MidLine(Tr(i).VertexB, Tr(i).VertexC)
                            plist.AddVertex(p1.X4, p1.Y4, InterpolateZ(p1.X4, p1.Y4))
                        End If
                        If (Tolerance > 0 And Elevation3 >= Tolerance) Or
                            Tolerance = 0 Then
                            p1 = MidLine(Tr(i).VertexC, Tr(i).VertexA)
                            plist.AddVertex(p1.X4, p1.Y4, InterpolateZ(p1.X4, p1.Y4))
                        End If
                End Select
            End With
        Next
        ' The Triangulator builds the returned mesh from the enlarged list.
        mt.Initialise(plist, Constr)
        Dim newmesh As TriangleMesh = mt.GetTriangleMesh()
        plist = Nothing
        mt = Nothing
        Return newmesh
        '/// get the new delaunay triangulation
    End Function
    ''' <summary>
    ''' Returns the height on the plane of the first triangle that passes MinMax and whose Inside
    ''' result exceeds 1, using the same plane formula as GetSquareQuadMesh; if no triangle matches,
    ''' or an exception occurs, DefaultValue is returned. Each call scans all triangles.
    ''' </summary>
    Private Function InterpolateZ(ByRef X As Double, ByRef Y As Double, Optional ByRef DefaultValue As Double = 0) As Double
        Try
            Dim KI As Integer
            Dim g As Integer
            Dim vtx(3) As XY
            Dim Delta, dx, dy, DeltaZ, z1, z2, z3 As Double
            Dim xSTL(4) As XY
            Dim ps As Short

            InterpolateZ = DefaultValue
            For KI = 1 To TriangleCount
                With Tr(KI)
                    If MinMax(X, Y, .VertexA, .VertexB, .VertexC) Then
                        vtx(1).X = .VertexA.X4
                        vtx(1).Y = .VertexA.Y4
                        z1 = .VertexA.Z
                        vtx(2).X = .VertexB.X4
                        vtx(2).Y = .VertexB.Y4
                        z2 = .VertexB.Z
                        vtx(3).X = .VertexC.X4
                        vtx(3).Y = .VertexC.Y4
                        z3 = .VertexC.Z
                        xSTL(1) = vtx(1)
                        xSTL(2) = vtx(2)
                        xSTL(3) = vtx(3)
                        xSTL(4) = vtx(1)
                        g = 4
                        Inside(xSTL, g, X, Y, ps)
                        '/// verifica di ogni punto se interno al triangolo Delaunay o al contorno
                        If ps > 1 Then

                            dx =
    (vtx(2).Y - vtx(3).Y) * (z1 - z3) -
    (z2 - z3) * (vtx(1).Y - vtx(3).Y)
                            dy =
    (z2 - z3) * (vtx(1).X - vtx(3).X) -
    (vtx(2).X - vtx(3).X) * (z1 - z3)
                            Delta =
    (vtx(2).X - vtx(3).X) * (vtx(1).Y - vtx(3).Y) -
    (vtx(2).Y - vtx(3).Y) * (vtx(1).X - vtx(3).X)
                            ' A hit on a zero-area triangle returns 0, since DeltaZ keeps its
                            ' initial value.
                            If Delta <> 0 Then
                                DeltaZ = z1 - (dx * (X - vtx(1).X) + dy * (Y - vtx(1).Y)) / Delta
                            End If
                            InterpolateZ = DeltaZ
                            Exit Function
                        End If
                    End If
                End With
            Next KI
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Puts two control points between points J2 and J2+1 of chain J1 into Bez(1) and Bez(2); each
    ''' sits inward from its end by the segment's X and Y extents divided by Taglio. Example: (0,0)
    ''' to (10,4) with Taglio 4 gives (2.5,1) and (7.5,3); with Taglio 2 both fall on the midpoint
    ''' (5,2). J2+1 must not exceed the chain's PointCount.
    ''' </summary>
    Private Sub Spezza(ByRef J1 As Integer, ByRef J2 As Integer)
        '/// spezza e cerca le editing points extremes Bezier
        Dim DX, DY As Double
        DX = Math.Abs(cc(J1).Points(J2).X - cc(J1).Points(J2 + 1).X) / Taglio
        DY = Math.Abs(cc(J1).Points(J2).Y - cc(J1).Points(J2 + 1).Y) / Taglio
        If cc(J1).Points(J2).X < cc(J1).Points(J2 + 1).X Then
            Bez(1).X = cc(J1).Points(J2).X + DX
            Bez(2).X = cc(J1).Points(J2 + 1).X - DX
        Else
            Bez(2).X = cc(J1).Points(J2 + 1).X + DX
            Bez(1).X = cc(J1).Points(J2).X - DX
        End If
        If cc(J1).Points(J2).Y > cc(J1).Points(J2 + 1).Y Then
            Bez(1).Y = cc(J1).Points(J2).Y - DY
            Bez(2).Y = cc(J1).Points(J2 + 1).Y + DY
        Else
            Bez(1).Y = cc(J1).Points(J2).Y + DY
            Bez(2).Y = cc(J1).Points(J2 + 1).Y - DY
        End If
    End Sub
#End Region

#Region "Points & Triangles"
    ''' <summary>
    ''' Add a vertex in the vertex array
    ''' </summary>
    Public Sub AddPoint(ByRef X As Double, ByRef Y As Double, ByRef z As Double, Optional ByRef t As Double = Nothing)
        ' The count is incremented first, so the new vertex lands at the new count. The array
        ' doubles once the count reaches MaxPoints: the 150th point resizes Vert to 0..300 before
        ' it is written.
        PointCount += 1
        If PointCount >= MaxPoints Then
            MaxPoints *= 2
            ReDim Preserve Vert(MaxPoints)
        End If
        Vert(PointCount).X4 = X
        Vert(PointCount).Y4 = Y
        Vert(PointCount).Z = z
        ' t is compared with Nothing, which for a Double is 0, so an omitted t and an explicit 0
        ' both store the vertex's own position; the third point added that way gets T = 3.
        If t <> Nothing Then
            Vert(PointCount).T = t
        Else
            Vert(PointCount).T = PointCount
        End If
        ' The only place where Bx is grown.
        AssignBox3D(Bx, Vert(PointCount))
    End Sub


    ''' <summary>
    ''' Add a triangle
    ''' </summary>
    Public Sub AddTriangle(x1 As Double, y1 As Double, z1 As Double, i1 As Integer,
    x2 As Double, y2 As Double, z2 As Double, i2 As Integer,
    x3 As Double, y3 As Double, z3 As Double, i3 As Integer)
        Try
            ' Same growth rule as AddPoint, doubling MaxTri. Bx is not grown here, so triangles
            ' added without their points leave the envelope at its initial state.
            TriangleCount += 1
            If TriangleCount >= MaxTri Then
                MaxTri *= 2
                ReDim Preserve Tr(MaxTri)
            End If
            With Tr(TriangleCount)
                .VertexA.X4 = x1
                .VertexA.Y4 = y1
                .VertexA.Z = z1
                .VertexA.T = i1
                .VertexB.X4 = x2
                .VertexB.Y4 = y2
                .VertexB.Z = z2
                .VertexB.T = i2
                .VertexC.X4 = x3
                .VertexC.Y4 = y3
                .VertexC.Z = z3
                .VertexC.T = i3
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only 1 to TriangleCount is read; any other index leaves the outputs unchanged.
    ''' </summary>
    Public Sub GetTriangle(ByRef idx As Integer, ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double, ByRef i1 As Integer,
    ByRef x2 As Double, ByRef y2 As Double, ByRef z2 As Double, ByRef i2 As Integer,
    ByRef x3 As Double, ByRef y3 As Double, ByRef z3 As Double, ByRef i3 As Integer)
        If (idx = 0) Or (idx > TriangleCount) Then Exit Sub
        With Tr(idx)
            x1 = .VertexA.X4 : y1 = .VertexA.Y4 : z1 = .VertexA.Z : i1 = .VertexA.T
            x2 = .VertexB.X4 : y2 = .VertexB.Y4 : z2 = .VertexB.Z : i2 = .VertexB.T
            x3 = .VertexC.X4 : y3 = .VertexC.Y4 : z3 = .VertexC.Z : i3 = .VertexC.T
        End With
    End Sub
#End Region

#Region "Curve Level"
    ''' <summary>
    ''' Extract the Curve Level
    ''' </summary>
    Public Function InterpolateCurveLevel(OffSet As Double, zStart As Double,
                                           Optional ByVal Smooth As Integer = 2, Optional ByVal ResultFormat As clCurveMode = clCurveMode.CL_PLAIN) _
                                    As Collection
        Try
            Dim kC, i As Integer
            Dim z1 As Double
            Dim D3 As Double
            Dim NumCurveLivello As Double
            LastErrorCode = Triangulator.cExitCodes.ecNoErrors
            CurveMode = ResultFormat

            ' Empties Levels by removing the first item, Count times.
            For i = 1 To Levels.Count
                Levels.Remove(1)
            Next
            Taglio = Smooth
            ' -999 is the marker for starting at the lowest vertex height in Bx.
            If zStart = -999 Then
                D3 = Bx.Min.Z
            Else
                D3 = zStart

            End If
            ' CInt rounds half to even. Example: heights from 100 to 155 with OffSet 10 give 5.5,
            ' rounded to 6, and the loop cuts at 100, 110, ..., 150. A result of 0 returns Nothing
            ' with no curves.
            NumCurveLivello = CInt((Bx.Max.Z - D3) / OffSet)

            If NumCurveLivello = 0 Then
                Return Nothing
            End If

            ' RRCount names the RR slot being filled; it starts at 1 and advances after each
            ' level, so it ends one past the last filled level, and Cercacatene reads up to that
            ' slot.
            RRCount = 1
            For z1 = D3 To Bx.Max.Z Step OffSet
                kC += 1
                i = (kC / (NumCurveLivello + 1)) * 100
                ' AbortProc is checked once per level; when it is set, it is cleared and the call
                ' ends with ecInterruptByUser and returns Nothing.
                If AbortProc Then
                    AbortProc = False
                    LastErrorCode = Triangulator.cExitCodes.ecInterruptByUser
                    Return Nothing
                End If
                IntersezioneTriangolo_Piano(z1)
                RRCount += 1
                ' Doubles RR so the next level's slot exists.
                If RRCount >= MaxRR Then MaxRR *= 2 : ReDim Preserve RR(MaxRR)
            Next
            If kC = 0 Then
                Return Nothing
            End If
            ' Chains are built from the segments of all levels first, then cleaned and written
            ' into Levels.
            Cercacatene()
            Organizzacatene()
            Return Levels
        Catch ex As Exception
            ' A failure returns Nothing; an interrupt code already stored is kept.
            If LastErrorCode = Triangulator.cExitCodes.ecNoErrors Then LastErrorCode = Triangulator.cExitCodes.ecGeneralFailure
        End Try
    End Function
    ''' <summary>
    ''' Turns each chain into a PointList at the chain's height: marks chains whose first and last
    ''' points coincide as closed, removes consecutive repeated points, asks EliminaCC to drop
    ''' chains with fewer than two points, and expands the rest into anchor and control points.
    ''' </summary>
    Private Sub Organizzacatene()
        Try
            Dim i, cbez, k, CatNumCor, ncor As Integer
            Dim xReturn() As XY
            Dim Quota As Double
            Dim p As New PointList
            Dim jj As Integer

            CatNumCor = CCCount
            For cbez = 1 To CatNumCor
                ncor = cc(cbez).PointCount
                ' Closure is decided before repeated points are removed.
                If cc(cbez).Points(1).X = cc(cbez).Points(ncor).X And
                cc(cbez).Points(1).Y = cc(cbez).Points(ncor).Y Then
                    cc(cbez).chiusa = 1
                Else
                    cc(cbez).chiusa = 0
                End If
            Next
            '/// Organizza Catene
            For cbez = 1 To CatNumCor
                ncor = cc(cbez).PointCount
                ' Runs from the end, so removing point k does not shift the points still to be
                ' compared.
                For k = ncor To 2 Step -1
                    i = k - 1
                    If cc(cbez).Points(k).X = cc(cbez).Points(i).X And
                    cc(cbez).Points(k).Y = cc(cbez).Points(i).Y Then
                        EliminaCOR(cbez, k)
                    End If
                Next
            Next
            ' Runs backwards for the same reason, since EliminaCC shifts later chains down.
            For cbez = CatNumCor To 1 Step -1
                ncor = cc(cbez).PointCount
                If ncor < 2 Then
                    EliminaCC(cbez)
                End If
            Next
            CatNumCor = CCCount
            '/// punti curve di bezier
            For cbez = 1 To CatNumCor
                ncor = cc(cbez).PointCount
                Quota = cc(cbez).Quota
                ' A two-point chain is written as its two points, with no control points.
                If ncor < 3 Then
                    ReDim xReturn(1)
                    xReturn(0) = cc(cbez).Points(1)
                    xReturn(1) = cc(cbez).Points(2)
                    p = New PointList
                    p.Model = Triangulator.cEnumModel.tdCurveLevel
                    p.Elevation = Quota
                    For jj = 0 To UBound(xReturn)
                        p.AddVertex(xReturn(jj).X, xReturn(jj).Y, Quota)
                    Next
                    Levels.Add(p)
                    GoTo saltopicc
                End If
                ' Each segment gives its start point and two control points, and the last segment
                ' adds the end. With ncor 4 and an open chain, the indices are 0..10: 0 is point 1
                ' and 1 is the second control of segment 1; 2-4 hold point 2 and its controls; 5-7
                ' hold point 3 and its controls; 8-10 hold point 4 three times.
                ReDim xReturn((ncor - 1) * 3 + 1)
                For k = 1 To ncor - 1
                    ' i = 3k - 4 places the start of segment k; segment 1 has its own branches
                    ' because its i would be -1.
                    i = (k - 2) * 3 + 2
                    Spezza(cbez, k)
                    ' A closed chain starts at the first control point instead of point 1, and at
                    ' its last segment it ends by returning twice to that start.
                    If cc(cbez).chiusa = 1 And k = 1 Then
                        xReturn(0) = Bez(1)
                        xReturn(1) = Bez(2)
                    ElseIf cc(cbez).chiusa = 0 And k = 1 Then
                        xReturn(0) = cc(cbez).Points(k)
                        xReturn(1) = Bez(2)
                    ElseIf cc(cbez).chiusa = 1 And k = ncor - 1 Then
                        xReturn(i) = cc(cbez).Points(k)
                        xReturn(i + 1) = Bez(1)
                        xReturn(i + 2) = Bez(2)
                        xReturn(i + 3) = cc(cbez).Points(ncor)
                        xReturn(i + 4) = xReturn(0)
                        xReturn(i + 5) = xReturn(0)
                    ElseIf cc(cbez).chiusa = 0 And k = ncor - 1 Then
                        xReturn(i) = cc(cbez).Points(k)
                        xReturn(i + 1) = Bez(1)
                        xReturn(i + 2) = Bez(2)
                        xReturn(i + 3) = cc(cbez).Points(k + 1)
                        xReturn(i + 4) = cc(cbez).Points(k + 1)
                        xReturn(i + 5) = cc(cbez).Points(k + 1)
                    ElseIf k > 1 And k < ncor - 1 Then
                        xReturn(i) = cc(cbez).Points(k)
                        xReturn(i + 1) = Bez(1)
                        xReturn(i + 2) = Bez(2)
                    End If
                Next
                p = New PointList
                p.Model = Triangulator.cEnumModel.tdCurveLevel
                p.Elevation = Quota
                ' Only CL_PLAIN fills the list; any other value adds an empty list at that height.
                If CurveMode = clCurveMode.CL_PLAIN Then
                    For jj = 0 To UBound(xReturn)
                        p.AddVertex(xReturn(jj).X, xReturn(jj).Y, Quota)
                    Next
                End If
                Levels.Add(p)
saltopicc:
                p = New PointList
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Removes chain indice by shifting the later chains down; with CCCount at most 1, nothing is
    ''' removed.
    ''' </summary>
    Private Sub EliminaCC(ByVal indice As Integer)
        Dim i As Integer
        If CCCount <= 1 Then Exit Sub
        If CCCount = indice Then

            CCCount -= 1
        Else
            For i = indice To CCCount - 1
                cc(i) = cc(i + 1)
            Next
            CCCount -= 1
        End If
    End Sub
    Private Sub Cercacatene()
        '/// cerca catene ha come input RR(r) e come output il gruppo di catene
        Dim i, k, li, lo, ncor, lp, contatore As Integer
        Dim Quota As Double
        Dim e As Byte
        ' contatore numbers chains across all levels, so cc ends with the chains of every level in
        ' level order and CCCount equal to their total.
        contatore = 0
        If RR.Length = 0 Then Exit Sub
        For lo = 1 To RRCount
            k = (lo / RRCount) * 100
            If AbortProc Then
                AbortProc = False
                LastErrorCode = Triangulator.cExitCodes.ecInterruptByUser
                Exit Sub
            End If
            Quota = RR(lo).Quota
            For li = 1 To RR(lo).LineCount
                contatore += 1
                ' Each pass starts a new chain from the level's first remaining segment; the loop
                ' bound is fixed at the start, but the loop exits as soon as the level runs out of
                ' segments.
                If contatore = 1 Then
                    CCCount = 1
                Else
                    CCCount = contatore
                    If CCCount >= MaxCC Then
                        MaxCC *= 2
                        ReDim Preserve cc(MaxCC)
                    End If
                End If
                cc(contatore).Quota = Quota
                cc(contatore).PointCount = 2
                ReDim cc(contatore).Points(2)
                e = 0
                With cc(contatore)
                    .Points(1).X = RR(lo).Lines(1).X1
                    .Points(1).Y = RR(lo).Lines(1).Y1
                    .Points(2).X = RR(lo).Lines(1).X2
                    .Points(2).Y = RR(lo).Lines(1).Y2
                    ' The seed segment is removed at once; if it was the last one, the chain stays
                    ' as two points and the next level begins.
                    lp = EliminaRR(lo, 1)
                    If lp = 0 Then Exit For
                    ' Repeatedly scans the remaining segments for one with an end equal to the
                    ' chain's first point (the other end is added at the front) or its last point
                    ' (added at the back), removes it and restarts the scan; it stops when no
                    ' segment matches or none remain. Ends match only when both coordinates are
                    ' exactly equal.
                    Do
                        e = 0
                        For i = 1 To lp
                            ncor = cc(contatore).PointCount
                            If RR(lo).Lines(i).Y1 = cc(contatore).Points(1).Y _
                            And RR(lo).Lines(i).X1 = cc(contatore).Points(1).X Then
                                Aggiunge(1, contatore, RR(lo).Lines(i).X2, RR(lo).Lines(i).Y2)
                                lp = EliminaRR(lo, i)
                                e = 1
                            ElseIf RR(lo).Lines(i).X2 = cc(contatore).Points(1).X _
                            And RR(lo).Lines(i).Y2 = cc(contatore).Points(1).Y Then
                                Aggiunge(1, contatore, RR(lo).Lines(i).X1, RR(lo).Lines(i).Y1)
                                lp = EliminaRR(lo, i)
                                e = 1
                            ElseIf RR(lo).Lines(i).X1 = cc(contatore).Points(ncor).X _
                            And RR(lo).Lines(i).Y1 = cc(contatore).Points(ncor).Y Then
                                Aggiunge(2, contatore, RR(lo).Lines(i).X2, RR(lo).Lines(i).Y2)
                                lp = EliminaRR(lo, i)
                                e = 1
                            ElseIf RR(lo).Lines(i).X2 = cc(contatore).Points(ncor).X _
                            And RR(lo).Lines(i).Y2 = cc(contatore).Points(ncor).Y Then
                                Aggiunge(2, contatore, RR(lo).Lines(i).X1, RR(lo).Lines(i).Y1)
                                lp = EliminaRR(lo, i)
                                e = 1
                            End If
                            If e = 1 Then Exit For
                        Next
                    Loop Until lp = 0 Or e = 0
                    If lp = 0 Then Exit For
                    ' The remaining count bounds the next scan.
                    If RR(lo).LineCount > 0 Then lp = RR(lo).LineCount Else lp = 0
                End With
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds a point to chain indiceCC: indice 1 puts it in front by shifting every point up one,
    ''' and any other value appends it. Points grows to twice the new count when the count nears its
    ''' length; a chain made with Points(2) grows to Points(6) when its third point arrives.
    ''' </summary>
    Private Sub Aggiunge(ByVal indice As Integer, ByVal indiceCC As Integer, _
    ByVal X As Double, ByVal Y As Double)
        Dim nc As Integer
        Dim i As Integer
        nc = cc(indiceCC).PointCount + 1
        If nc = 1 Then ReDim cc(indiceCC).Points(10)
        If nc >= cc(indiceCC).Points.Length - 1 Then
            ReDim Preserve cc(indiceCC).Points(nc * 2)
        End If
        cc(indiceCC).PointCount = nc
        Select Case indice
            Case 1

                For i = nc To 2 Step -1
                    cc(indiceCC).Points(i) = cc(indiceCC).Points(i - 1)
                Next
                cc(indiceCC).Points(1).X = X
                cc(indiceCC).Points(1).Y = Y
            Case Else
                cc(indiceCC).Points(nc).X = X
                cc(indiceCC).Points(nc).Y = Y
        End Select
    End Sub
    ''' <summary>
    ''' Removes point indice by shifting later points down, or drops the last point by lowering the
    ''' count alone; a chain never goes below one point.
    ''' </summary>
    Private Sub EliminaCOR(ByVal indiceCC As Integer, ByVal indice As Integer)
        Dim nc As Integer
        Dim i As Integer
        nc = cc(indiceCC).PointCount
        If nc <= 1 Then Exit Sub
        If nc = indice Then
        Else
            For i = indice To nc - 1
                cc(indiceCC).Points(i) = cc(indiceCC).Points(i + 1)
            Next
        End If
        cc(indiceCC).PointCount -= 1
    End Sub
    ''' <summary>
    ''' Removes segment indice of level indiceRR in the same way and returns how many remain; when
    ''' one segment is left, it is cleared whatever indice is.
    ''' </summary>
    Private Function EliminaRR(ByVal indiceRR As Integer, _
            ByVal indice As Integer) As Integer
        Dim lf As Integer
        Dim i As Integer
        lf = RR(indiceRR).LineCount - 1
        If RR(indiceRR).LineCount = 1 Then
            RR(indiceRR).LineCount = 0
            EliminaRR = 0
            Exit Function
        Else
            If RR(indiceRR).LineCount = indice Then
            Else
                For i = indice To RR(indiceRR).LineCount - 1
                    RR(indiceRR).Lines(i) = RR(indiceRR).Lines(i + 1)
                Next
            End If
            RR(indiceRR).LineCount = lf
            EliminaRR = lf
        End If
    End Function
    ''' <summary>
    ''' Cuts every triangle with the horizontal plane zPiano and appends the cut segments to
    ''' RR(RRCount).
    ''' </summary>
    Private Sub IntersezioneTriangolo_Piano(ByRef zPiano As Double)

        Try
            Dim int(2, 2, 2) As Integer
            Dim i, k, i2, i3, dato As Integer
            Dim pmax, pmin As Double
            Dim T1, T2 As Integer
            Dim p, Delta(0 To 2), ZP(0 To 2), X1, Y1, X2, Y2 As Double
            Dim P1(0 To 2), P2(0 To 2) As Double
            Dim tipo As Short

            ' The table maps the classes of vertex T1, the highest vertex and T2 (0 below the
            ' plane, 1 on it, 2 above) to a case number for the Select Case below.
            int(0, 0, 0) = 0
            int(0, 0, 1) = 0
            int(0, 0, 2) = 8
            int(0, 1, 0) = 0
            int(0, 1, 1) = 2
            int(0, 1, 2) = 5
            int(0, 2, 0) = 7
            int(0, 2, 1) = 6
            int(0, 2, 2) = 9
            int(1, 0, 0) = 0
            int(1, 0, 1) = 3
            int(1, 0, 2) = 4
            int(1, 1, 0) = 1
            int(1, 1, 1) = 3
            int(1, 1, 2) = 1
            int(1, 2, 0) = 4
            int(1, 2, 1) = 3
            int(1, 2, 2) = 0
            int(2, 0, 0) = 9
            int(2, 0, 1) = 6
            int(2, 0, 2) = 7
            int(2, 1, 0) = 5
            int(2, 1, 1) = 2
            int(2, 1, 2) = 0
            int(2, 2, 0) = 8
            int(2, 2, 1) = 0
            int(2, 2, 2) = 0
            RR(RRCount).Quota = zPiano
            dato = 0
            For i3 = 1 To TriangleCount
                With tri(0)
                    .X4 = Tr(i3).VertexA.X4
                    .Y4 = Tr(i3).VertexA.Y4
                    .Z = Tr(i3).VertexA.Z
                End With
                With tri(1)
                    .X4 = Tr(i3).VertexB.X4
                    .Y4 = Tr(i3).VertexB.Y4
                    .Z = Tr(i3).VertexB.Z
                End With
                With tri(2)
                    .X4 = Tr(i3).VertexC.X4
                    .Y4 = Tr(i3).VertexC.Y4
                    .Z = Tr(i3).VertexC.Z
                End With
                ' k is the first vertex with the greatest height; pmin decides whether the plane
                ' reaches the triangle.
                pmax = -LargeValue
                pmin = LargeValue
                For i = 0 To 2
                    p = tri(i).Z
                    If p > pmax Then
                        k = i
                        pmax = p
                    End If
                    If p < pmin Then pmin = p
                Next
                ' Triangles wholly above the plane are skipped; those wholly below get case 0 and
                ' add nothing.
                If pmin <= zPiano Then
                    For i = 0 To 2
                        ZP(i) = tri(i).Z - zPiano
                        P1(i) = tri(i).X4
                        P2(i) = tri(i).Y4
                        If ZP(i) > 0 Then
                            Delta(i) = 2
                        ElseIf ZP(i) < 0 Then
                            Delta(i) = 0
                        Else
                            Delta(i) = 1
                        End If
                    Next
                    ' T1 and T2 are the two other vertices, in index order.
                    i2 = k
                    If i2 = 0 Then
                        T1 = 1 : T2 = 2
                    ElseIf i2 = 1 Then
                        T1 = 0 : T2 = 2
                    ElseIf i2 = 2 Then
                        T1 = 0 : T2 = 1
                    End If
                    ' Example: heights 0, 20 and 0 cut at 10 give classes 0, 2, 0, which is case
                    ' 7, so both ends lie on the edges through the top vertex.
                    tipo = int(Delta(T1), Delta(i2), Delta(T2))
                    Select Case tipo
                        Case 1
                            X1 = P1(T1)
                            Y1 = P2(T1)
                            X2 = P1(i2)
                            Y2 = P2(i2)
                        Case 2
                            X1 = P1(i2)
                            Y1 = P2(i2)
                            X2 = P1(T2)
                            Y2 = P2(T2)
                        Case 3
                            X1 = P1(T2)
                            Y1 = P2(T2)
                            X2 = P1(T1)
                            Y2 = P2(T1)
                        Case 4
                            X1 = P1(T1)
                            Y1 = P2(T1)
                            ' Interpolated ends use (ZP(b)*P(a) - ZP(a)*P(b)) / (ZP(b) - ZP(a)) on
                            ' an edge whose ends lie on opposite sides, so the divisor is not 0.
                            ' Example: x 0 at height 0 and x 10 at height 20, cut at 10, give ZP
                            ' -10 and 10 and a crossing at x 5.
                            X2 = (ZP(T2) * P1(i2) - ZP(i2) * P1(T2)) / (ZP(T2) - ZP(i2))
                            Y2 = (ZP(T2) * P2(i2) - ZP(i2) * P2(T2)) / (ZP(T2) - ZP(i2))
                        Case 5
                            X1 = P1(i2)
                            Y1 = P2(i2)
                            X2 = (ZP(T1) * P1(T2) - ZP(T2) * P1(T1)) / (ZP(T1) - ZP(T2))
                            Y2 = (ZP(T1) * P2(T2) - ZP(T2) * P2(T1)) / (ZP(T1) - ZP(T2))
                        Case 6
                            X1 = P1(T2)
                            Y1 = P2(T2)
                            X2 = (ZP(i2) * P1(T1) - ZP(T1) * P1(i2)) / (ZP(i2) - ZP(T1))
                            Y2 = (ZP(i2) * P2(T1) - ZP(T1) * P2(i2)) / (ZP(i2) - ZP(T1))
                        Case 7
                            X1 = (ZP(i2) * P1(T1) - ZP(T1) * P1(i2)) / (ZP(i2) - ZP(T1))
                            Y1 = (ZP(i2) * P2(T1) - ZP(T1) * P2(i2)) / (ZP(i2) - ZP(T1))
                            X2 = (ZP(T2) * P1(i2) - ZP(i2) * P1(T2)) / (ZP(T2) - ZP(i2))
                            Y2 = (ZP(T2) * P2(i2) - ZP(i2) * P2(T2)) / (ZP(T2) - ZP(i2))
                        Case 8
                            X1 = (ZP(T2) * P1(i2) - ZP(i2) * P1(T2)) / (ZP(T2) - ZP(i2))
                            Y1 = (ZP(T2) * P2(i2) - ZP(i2) * P2(T2)) / (ZP(T2) - ZP(i2))
                            X2 = (ZP(T1) * P1(T2) - ZP(T2) * P1(T1)) / (ZP(T1) - ZP(T2))
                            Y2 = (ZP(T1) * P2(T2) - ZP(T2) * P2(T1)) / (ZP(T1) - ZP(T2))
                        Case 9
                            X1 = (ZP(T1) * P1(T2) - ZP(T2) * P1(T1)) / (ZP(T1) - ZP(T2))
                            Y1 = (ZP(T1) * P2(T2) - ZP(T2) * P2(T1)) / (ZP(T1) - ZP(T2))
                            X2 = (ZP(i2) * P1(T1) - ZP(T1) * P1(i2)) / (ZP(i2) - ZP(T1))
                            Y2 = (ZP(i2) * P2(T1) - ZP(T1) * P2(i2)) / (ZP(i2) - ZP(T1))
                    End Select
                    ' Only cases 2 to 9 store a segment; cases 0 and 1 add none.
                    If tipo > 1 And tipo < 10 Then
                        dato += 1
                        CheckRRL(dato)
                        With RR(RRCount).Lines(dato)
                            .X1 = X1
                            .Y1 = Y1
                            .X2 = X2
                            .Y2 = Y2
                        End With
                    End If
                End If
            Next i3
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Makes room for segment idx of the current level and sets LineCount to idx, so LineCount
    ''' equals the last stored index; each later call resizes Lines to twice idx and keeps the
    ''' earlier segments.
    ''' </summary>
    Private Sub CheckRRL(ByVal idx As Integer)
        If RR(RRCount).Lines Is Nothing Then
            ReDim RR(RRCount).Lines(idx)
            RR(RRCount).LineCount = idx
        Else
            If idx >= RR(RRCount).LineCount Then
                ReDim Preserve RR(RRCount).Lines(idx * 2)
            End If
            RR(RRCount).LineCount = idx
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Bx starts from InitBox3D and AddPoint grows it from there; Levels must exist before
    ''' InterpolateCurveLevel empties it.
    ''' </summary>
    Private Sub Initialize()
        Bx = InitBox3D()
        Levels = New Collection
    End Sub

    Public Sub New()
        Initialize()
    End Sub


End Class
