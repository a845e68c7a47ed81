''' <summary>
''' Builds a constrained triangle mesh from a point list plus optional outer rings, hole rings and
''' breaklines, and reports failures through LastErrorCode. Initialise must run first: it copies the
''' points into punti_tr without duplicate positions, and it stores every constraint segment in
''' vincoli as a coordinate pair, split at any loaded point it passes through. GetTriangleMesh then
''' sorts the points and inserts them one by one into a mesh that starts as one large enclosing
''' triangle. Each insertion replaces every triangle whose circumcircle contains the new point, and
''' at the end the triangles touching the enclosing corners are dropped. Each stored segment is then
''' forced into the mesh by sistema_vincolo, which removes the triangles it crosses and refills each
''' side with triangola_vincolo. Triangles whose centroid falls outside the outer ring or inside a
''' hole are dropped, and the rest are emitted with one winding.
''' </summary>
<System.Runtime.InteropServices.ProgId("Triangulator_NET.Triangulator")>
Public Class Triangulator
    Implements IDisposable

    ''' <summary>
    ''' GetTriangleMesh resets this to ecNoErrors on entry and sets the cause before each throw, so
    ''' after a Nothing result it tells why the mesh failed.
    ''' </summary>
    Public LastErrorCode As cExitCodes

    ''' <summary>
    ''' Initialise compares PointList.Model only with csHull, csHole and csPath; no other member is
    ''' read in this class.
    ''' </summary>
    Public Enum cEnumModel
        tdTerrain = &H0
        tdPoint = &H1
        tdSection = &H3
        tdCurveLevel = &H4
        tdMesher = &H5
        tdPolyLine = &H6
        tdPolygon = &H7
        tdTriangleMesh = &H1E
        tdSquareQuadMesh = &H28
        csHull = &H44C
        csHole = &H4B0
        csPath = &H514
    End Enum

    ''' <summary>
    ''' GetTriangleMesh sets ecNoErrors, ecInterruptByUser, ecWrongConstraints, ecMissingData and
    ''' ecGeneralFailure; the other members are not assigned in this class.
    ''' </summary>
    Public Enum cExitCodes
        ecNoErrors = 0
        ecInterruptByUser = 1
        ecWrongConstraints = 2
        ecMissingData = 3
        ecWrongPolygon = 4
        ecGeneralFailure = 1000
        ecProtectionError = 1001
        ecWrongFormat = 1002
    End Enum

    ''' <summary>
    ''' Reset with InitBox3D in Initialise and widened by AssignBox3D for each new point LoadPoint
    ''' stores; GetTriangleMesh reads its Min and Max to size the enclosing triangle.
    ''' </summary>
    Private Bx As Terrain14.Box3

    Private pxyz() As Terrain14.Coord3 ' point list
    Private Num As Integer ' point number

    ''' <summary>
    ''' Filled by SetupHull from index 1, one entry per contour point, holding that point's position
    ''' in Pt after it was appended.
    ''' </summary>
    Private verti() As Integer   'array of hull
    Private numver As Integer 'vertices number 
    Private verti_L() As Integer 'local hull (line constraints which are not part of hull)
    Private numver_L As Integer 'local hull (line constraints which are not part of hull)
    Private verti_A(,) As Integer 'constraint in inner holes
    ''' <summary>
    ''' Row n holds the first and last vincoli index of the n-th hole ring; Initialise sizes it with
    ''' one row per constraint list, which is enough because each hole list adds at most one row.
    ''' </summary>
    Private indici(,) As Integer 'array of indeces
    Private nHoles As Integer
    Private HullMode As Short

    ''' <summary>
    ''' Entries 2j-1 and 2j are the two ends of segment j, indexed from 1. They are coordinates, not
    ''' punti_tr indices, so the reordering of punti_tr in GetTriangleMesh leaves them valid. Hull
    ''' entries come first, up to numver2.
    ''' </summary>
    Private vincoli() As Terrain14.XY 'points of constraints and holes
    ''' <summary>
    ''' Grown tenfold by CheckArray; the grown size carries over to later Initialise calls.
    ''' </summary>
    Private vincoli_BufferMax As Integer = 150 'buffer for vincoli

    ''' <summary>
    ''' Count of vincoli entries that came from csHull lists; when it is 0, GetTriangleMesh skips
    ''' clipping to an outer ring.
    ''' </summary>
    Private numver2 As Integer 'vertices number for holes
    ''' <summary>
    ''' Highest used vincoli index; always even, because AddSegment is the only place that raises it
    ''' and always adds two entries.
    ''' </summary>
    Private TotVinc As Integer 'vertices number for lines

    Private punti_tr_BufferMax As Integer = 150
    ''' <summary>
    ''' Entries 1..Num2 are loaded points at distinct positions; GetTriangleMesh writes three extra
    ''' corner points at Num2+1..Num2+3. Index 0 is never a point, so a triangle with a 0 index is
    ''' treated as removed.
    ''' </summary>
    Private punti_tr(punti_tr_BufferMax) As Terrain14.Coord3  'Point list with the added three fake points
    ''' <summary>
    ''' Count of points in punti_tr; it can be below Num when Pt repeats a position, and above it
    ''' when constraints bring new vertices.
    ''' </summary>
    Private Num2 As Integer

    ''' <summary>
    ''' Rebuilt by SetupHull with the X and Y of each contour point, from index 1, with LHCount as
    ''' its count.
    ''' </summary>
    Private LocHull() As Terrain14.XY
    Private LHCount As Integer

    ''' <summary>
    ''' Releases every array; counters such as Num2 and TotVinc keep their values.
    ''' </summary>
    Private Sub DisposeObjects()

        punti_tr = Nothing
        vincoli = Nothing
        LocHull = Nothing
        pxyz = Nothing
        verti = Nothing
        verti_L = Nothing
        verti_A = Nothing
        indici = Nothing

    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        ' disposedValue makes a second Dispose call do nothing.
        If Not disposedValue Then

            DisposeObjects()

        End If
        disposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' Restarts verti and LocHull, then appends each point of C to Pt and records Pt.Count after
    ''' the append in verti. When C is Nothing, the earlier arrays stay as they were.
    ''' </summary>
    Private Sub SetupHull(ByRef Pt As Terrain14.PointList, ByRef C As Terrain14.PointList)

        Dim j As Integer
        Dim q As Integer
        Dim u As Double
        Dim t As Double
        Dim v As Double

        If C Is Nothing = True Then Exit Sub

        'contour are local hulls

        numver = 0
        verti = Nothing
        LHCount = 0
        LocHull = Nothing

        For j = 1 To C.Count

            C.GetPoint(j, u, t, v, 0)
            q = 0

            LHCount += 1
            ReDim Preserve LocHull(LHCount)
            LocHull(LHCount).X = u
            LocHull(LHCount).Y = t

            If q = 0 Then

                Pt.AddVertex(u, t, v, 0)
                q = Pt.Count

            End If

            numver += 1
            ReDim Preserve verti(numver)
            verti(numver) = q

        Next j

    End Sub

    ''' <summary>
    ''' Flag 1 grows punti_tr and flag 2 grows vincoli, tenfold, once index i reaches the current
    ''' maximum. For example, asking for slot 150 turns 150 into 1500 and keeps the contents. One
    ''' growth per call is enough because callers ask for at most three slots past the last one
    ''' used.
    ''' </summary>
    Private Sub CheckArray(ByVal flag As Integer, ByVal i As Integer)
        Select Case flag
            Case 1
                If i >= punti_tr_BufferMax Then
                    punti_tr_BufferMax *= 10
                    ReDim Preserve punti_tr(0 To punti_tr_BufferMax)
                End If
            Case 2
                If i >= vincoli_BufferMax Then
                    vincoli_BufferMax *= 10
                    ReDim Preserve vincoli(0 To vincoli_BufferMax)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Loads the points of Pt and the constraints in Constr for GetTriangleMesh, replacing what an
    ''' earlier call loaded. Constr may be Nothing; its PointLists are read by Model: csHull is the
    ''' outer ring, csHole a hole ring and csPath a breakline. Other models are passed over.
    ''' </summary>
    Public Sub Initialise(ByRef Pt As PointList, ByRef Constr As Collection)
        Dim j As Integer, First As Integer
        Dim x As Double, y As Double, z As Double, t As Double
        ' punti_tr is not cleared; setting Num2 to 0 makes later loads overwrite its old contents.
        Num2 = 0 : TotVinc = 0 : numver2 = 0 : nHoles = 0
        Bx = InitBox3D()
        ' ReDim without Preserve drops any segments from an earlier call.
        ReDim vincoli(vincoli_BufferMax)
        ' Points go through LoadPoint, so a position already loaded is skipped, and each kept
        ' point keeps its own T value.
        For j = 1 To Pt.Count
            Pt.GetPoint(j, x, y, z, t)
            LoadPoint(x, y, z, t)
        Next j
        ' Num is the raw count of Pt, not Num2; GetTriangleMesh only uses it to detect an empty
        ' point list.
        Num = Pt.Count
        If Constr Is Nothing Then Exit Sub
        ReDim indici(Constr.Count, 2)
        ' Hull pairs come first, then each hole as one range of indici, then the breaklines.
        For Each m As cEnumModel In {cEnumModel.csHull, cEnumModel.csHole, cEnumModel.csPath}
            For Each C As PointList In Constr
                If C.Model = m Then
                    First = TotVinc + 1
                    ' Hull and hole lists are closed rings, while csPath lists stay open
                    ' polylines.
                    LoadConstraint(C, m <> cEnumModel.csPath)
                    ' A hole that added no segment (a single point) is not counted. For example, a
                    ' 4-point hull stores entries 1..8; a 3-point hole then adds 9..14, so the row
                    ' becomes (9, 14) when no segment is split.
                    If m = cEnumModel.csHole And TotVinc >= First Then nHoles += 1 : indici(nHoles, 1) = First : indici(nHoles, 2) = TotVinc
                End If
            Next
            ' Set after the hull pass, so numver2 counts only hull entries, for example 8 for one
            ' unsplit 4-point hull.
            If m = cEnumModel.csHull Then numver2 = TotVinc
        Next
    End Sub

    ''' <summary>
    ''' Stores each segment of C as a pair in vincoli. A ring whose last point is not its first is
    ''' closed with one more segment back to the first.
    ''' </summary>
    Private Sub LoadConstraint(ByRef C As PointList, ByVal Ring As Boolean)
        Dim j As Integer, First As Integer, Prev As Integer, Cur As Integer
        Dim x As Double, y As Double, z As Double
        ' Each vertex goes through LoadPoint, so a vertex matching a loaded point reuses its
        ' index. A new one gets T equal to the index it is about to take, Num2 + 1.
        For j = 1 To C.Count
            C.GetPoint(j, x, y, z)
            Cur = LoadPoint(x, y, z, Num2 + 1)
            ' The first vertex only starts the chain; each later one adds a segment from the one
            ' before.
            If j = 1 Then First = Cur Else AddSegment(Prev, Cur)
            Prev = Cur
        Next j
        ' Ring A,B,C gets the closing segment C-A. Ring A,B,C,A already ends on A, because
        ' LoadPoint returns A's index again, so nothing is added.
        If Ring And Prev <> First Then AddSegment(Prev, First)
    End Sub

    ''' <summary>
    ''' Stores segment P1-P2 as a pair in vincoli. A loaded point that lies on it, strictly between
    ''' its ends, splits it there, the one nearest P1 first, since GetTriangleMesh refuses a
    ''' segment that runs through a point.
    ''' </summary>
    Private Sub AddSegment(ByVal P1 As Integer, ByVal P2 As Integer)
        ' sNear starts at 1, so only points strictly before P2 along the segment can be chosen;
        ' Near stays 0 when none qualify.
        Dim j As Integer, Near As Integer, s As Double, sNear As Double = 1
        Dim dx As Double = punti_tr(P2).X4 - punti_tr(P1).X4, dy As Double = punti_tr(P2).Y4 - punti_tr(P1).Y4
        For j = 1 To Num2
            ' s is the position of point j projected onto P1-P2, 0 at P1 and 1 at P2. With P1
            ' (0,0), P2 (10,0) and a point (4,0), s is 0.4.
            s = ((punti_tr(j).X4 - punti_tr(P1).X4) * dx + (punti_tr(j).Y4 - punti_tr(P1).Y4) * dy) / (dx * dx + dy * dy)
            ' The cross product divided by the segment length is the point's distance from the
            ' line, so the point must lie within mZero of it. Only points loaded before this call
            ' (1..Num2) can split the segment, so all of Pt's points do, but vertices of later
            ' constraints do not.
            If s > 0 And s < sNear And Math.Abs((punti_tr(j).X4 - punti_tr(P1).X4) * dy - (punti_tr(j).Y4 - punti_tr(P1).Y4) * dx) < mZero * Math.Sqrt(dx * dx + dy * dy) Then Near = j : sNear = s
        Next j
        ' Both halves are searched again, so several points on one segment split it in order from
        ' P1; in the example above, 0-10 becomes 0-4 and 4-10.
        If Near > 0 Then AddSegment(P1, Near) : AddSegment(Near, P2) : Exit Sub
        ' Coordinates are copied instead of indices so the pairs survive the sort in
        ' GetTriangleMesh.
        For Each i As Integer In {P1, P2}
            TotVinc += 1
            CheckArray(2, TotVinc)
            vincoli(TotVinc).X = punti_tr(i).X4
            vincoli(TotVinc).Y = punti_tr(i).Y4
        Next
    End Sub

    ''' <summary>
    ''' Returns the index in punti_tr of the point at X, Y, adding it there when no loaded point
    ''' has that place, since the triangulation cannot take two points at one place.
    ''' </summary>
    Private Function LoadPoint(ByVal X As Double, ByVal Y As Double, ByVal Z As Double, ByVal T As Double) As Integer
        Dim j As Integer, p As Terrain14.Coord3
        p.X4 = X : p.Y4 = Y : p.Z = Z : p.T = T
        ' Every loaded point is compared, so loading n points costs on the order of n squared
        ' comparisons.
        For j = 1 To Num2
            If Equal(punti_tr(j), p, False) Then Return j
        Next j
        Num2 += 1
        ' The buffer is checked before the write so index Num2 always exists.
        CheckArray(1, Num2)
        punti_tr(Num2) = p
        ' The box is widened only for new points, so it always matches punti_tr(1..Num2).
        AssignBox3D(Bx, p)
        Return Num2
    End Function

    Public Function GetTriangleMesh() As TriangleMesh

        Try

            LastErrorCode = cExitCodes.ecNoErrors

            ' Num = 0 means Pt was empty; Num2 = 0 means nothing was loaded at all.
            If Num = 0 Or Num2 = 0 Then

                LastErrorCode = cExitCodes.ecMissingData
                GetTriangleMesh = Nothing
                Exit Function

            End If

            Dim percent As Integer 'intero che definisce l'avanzamento

            Dim x_centro As Double, y_centro As Double, raggio As Double
            Dim x_cerchio As Double, y_cerchio As Double
            Dim dx As Double, dy As Double
            Dim xp As Double, yp As Double
            Dim xmin As Double, ymin As Double, xmax As Double, ymax As Double
            Dim Dist As Double
            Dim area As Double

            Dim circumcircle(4, 2) As Double

            Dim k As Integer, j As Integer, m As Integer
            Dim ntri_i As Integer
            Dim flag_intera() As Boolean
            Dim Bo() As Terrain14.Edge
            Dim Tri() As Terrain14.triangleint

            Dim iv1 As Integer, iv2 As Integer, iv3 As Integer

            Dim anello() As XY
            Dim ntut, j1, nd, k1, k2, il As Integer
            Dim flag_ris As Integer

            Dim intero As Integer

            Dim lati_aumento As Integer = 50
            Dim dim_aumento As Integer = 150

            Dim triangolo As New Terrain14.TriangleMesh

            Dim ntot As Integer

            ntot = Num2

            ReDim flag_intera(0 To dim_aumento)
            ReDim Bo(0 To lati_aumento)
            ReDim Tri(0 To dim_aumento)

            ' Sorting reorders punti_tr but not vincoli, which holds coordinates, so the
            ' constraints remain valid.
            Call QuickSortPoints(1, ntot, punti_tr)
            'punti_tr(1..Num) list coordinates (this one is without fake coordinates)

            'punti_tr(ntot+1) list coordinates (these are the fake coordinates)

            xmin = Bx.Min.X4 'minimum coordinate
            ymin = Bx.Min.Y4
            xmax = Bx.Max.X4 'maximum coordinate
            ymax = Bx.Max.Y4

            ' Dist is the larger side of the box and sets the size of the enclosing triangle.
            dx = xmax - xmin
            dy = ymax - ymin

            If dx > dy Then
                Dist = dx
            Else
                Dist = dy
            End If

            x_centro = (xmax + xmin) / 2
            y_centro = (ymax + ymin) / 2

            ' Makes room for the three corner points past ntot.
            CheckArray(1, ntot + 3)

            ' Corners lie 20 times Dist from the box centre. For a box from (0,0) to (10,4), Dist
            ' is 10 and the centre is (5,2), giving (-195,-198), (5,202) and (205,-198), which
            ' enclose every point.
            punti_tr(ntot + 1).X4 = x_centro - 20 * Dist : punti_tr(ntot + 1).Y4 = y_centro - Dist * 20 : punti_tr(ntot + 1).Z = 0 'three fake points
            punti_tr(ntot + 2).X4 = x_centro : punti_tr(ntot + 2).Y4 = y_centro + Dist * 20 : punti_tr(ntot + 2).Z = 0
            punti_tr(ntot + 3).X4 = x_centro + 20 * Dist : punti_tr(ntot + 3).Y4 = y_centro - Dist * 20 : punti_tr(ntot + 3).Z = 0

            ' The mesh starts as this single triangle; every later triangle comes from splitting
            ' it.
            Tri(1).Index1 = ntot + 1 : Tri(1).Index2 = ntot + 2 : Tri(1).Index3 = ntot + 3

            flag_intera(1) = False
            ntri_i = 1

            For k = 1 To ntot '1..Total Points

                percent = CInt((k / ntot) * 100) 'Calcola lo stato di percentuale

                ' AbortProc is cleared before the throw, so the next run does not stop at once.
                If TerrModule.AbortProc Then TerrModule.AbortProc = False : LastErrorCode = cExitCodes.ecInterruptByUser : Throw New Exception(StringTable.StringResources.GetEntry2() & LastErrorCode.ToString)

                xp = punti_tr(k).X4
                yp = punti_tr(k).Y4

                m = 0
                j = 0
                Do

                    j += 1

                    ' A triangle flagged True is never tested again for later points.
                    If flag_intera(j) = False Then

                        circumcircle(1, 1) = punti_tr(Tri(j).Index1).X4 : circumcircle(1, 2) = punti_tr(Tri(j).Index1).Y4
                        circumcircle(2, 1) = punti_tr(Tri(j).Index2).X4 : circumcircle(2, 2) = punti_tr(Tri(j).Index2).Y4
                        circumcircle(3, 1) = punti_tr(Tri(j).Index3).X4 : circumcircle(3, 2) = punti_tr(Tri(j).Index3).Y4

                        Call calc_elem_cerch(circumcircle, x_cerchio, y_cerchio, raggio)

                        ' The flag is set once the circumcircle lies wholly left of the current
                        ' point. This holds only if later points do not lie further left, so it
                        ' depends on the order QuickSortPoints leaves.
                        If x_cerchio + raggio < xp Then flag_intera(j) = True 'point is at the right of the circumcircle

                        dx = x_cerchio - xp
                        dy = y_cerchio - yp

                        ' Only points strictly inside count. A collinear triangle gets radius 0
                        ' from calc_elem_cerch and is never removed here.
                        If Math.Sqrt((dx * dx + dy * dy)) < raggio Then 'point is inside the circumcircle

                            ' Bo is doubled before the three writes below, so m + 3 always fits.
                            If m + 3 >= lati_aumento Then
                                lati_aumento *= 2
                                ReDim Preserve Bo(0 To lati_aumento)
                            End If

                            ' Each removed triangle gives its three directed edges in order 1-2,
                            ' 2-3, 3-1.
                            Bo(m + 1).Start = Tri(j).Index1
                            Bo(m + 1).[End] = Tri(j).Index2

                            Bo(m + 2).Start = Tri(j).Index2
                            Bo(m + 2).[End] = Tri(j).Index3

                            Bo(m + 3).Start = Tri(j).Index3
                            Bo(m + 3).[End] = Tri(j).Index1

                            m += 3

                            ' The last triangle moves into slot j and j steps back, so the moved
                            ' triangle is tested in the next pass and the list stays packed in
                            ' 1..ntri_i.
                            Tri(j) = Tri(ntri_i)
                            flag_intera(j) = flag_intera(ntri_i)

                            j -= 1

                            ntri_i -= 1

                        End If

                    End If

                Loop While j < ntri_i

                ' ntut is m - 1 because the inner loop pairs each edge with the ones after it.
                ntut = m - 1

                For j = 1 To ntut

                    For j1 = j + 1 To m

                        ' An edge shared by two removed triangles appears twice. Both copies are
                        ' zeroed, so only the outline of the hole left by the removals stays. For
                        ' example, removing triangles 1-2-3 and 3-2-4 cancels 2-3 against 3-2 and
                        ' keeps 1-2, 3-1, 2-4 and 4-3.
                        If Bo(j).Start = Bo(j1).[End] And Bo(j).[End] = Bo(j1).Start Then
                            Bo(j).Start = 0 : Bo(j).[End] = 0
                            Bo(j1).Start = 0 : Bo(j1).[End] = 0
                        End If

                        If Bo(j).Start = Bo(j1).Start And Bo(j).[End] = Bo(j1).[End] Then
                            Bo(j).Start = 0 : Bo(j).[End] = 0
                            Bo(j1).Start = 0 : Bo(j1).[End] = 0
                        End If

                    Next j1

                Next j

                ' Each remaining outline edge is joined to the new point k as a new triangle.
                For j = 1 To m

                    If Bo(j).Start <> 0 And Bo(j).[End] <> 0 Then

                        ntri_i += 1

                        ' Tri and flag_intera grow together so their indices keep matching.
                        If ntri_i >= dim_aumento Then
                            dim_aumento *= 2
                            ReDim Preserve flag_intera(0 To dim_aumento)
                            ReDim Preserve Tri(0 To dim_aumento)
                        End If

                        Tri(ntri_i).Index1 = Bo(j).Start
                        Tri(ntri_i).Index2 = Bo(j).[End]
                        Tri(ntri_i).Index3 = k

                        flag_intera(ntri_i) = False

                    End If

                Next j

            Next k
            'punti_tr(1..Num)    are listed vertices (Num is the total number of Points)
            'punti_tr(Num+1..Num+3) are the fake coordinates

            'j takes the index of the triangle
            'p1, p2, p3 is lists of node which constitute the triangle 
            'p1..p3 ranged between 0 and Num + 3 (so indexes of fake points)

            If ntri_i = 0 Then LastErrorCode = cExitCodes.ecWrongConstraints : Throw New Exception(StringTable.StringResources.GetEntry3() & LastErrorCode.ToString)

            ' Removes every triangle that uses a corner point, since those indices are above ntot.
            j = 0
            Do
                j = j + 1
                If Tri(j).Index1 > ntot Or Tri(j).Index2 > ntot Or Tri(j).Index3 > ntot Then
                    Tri(j) = Tri(ntri_i)
                    j = j - 1
                    ntri_i = ntri_i - 1
                End If
            Loop Until j >= ntri_i

            'ntri_i total number of triangles without fake coordinates

            If TotVinc > 0 Then
                ' Each segment occupies two vincoli entries, so TotVinc / 2 is the segment count.
                nd = Int(TotVinc / 2)
                For j = 1 To nd
                    ' sistema_vincolo edits Tri in place and can raise ntri_i when a side needs
                    ' more triangles than it removed.
                    intero = sistema_vincolo(Me.vincoli(j * 2 - 1), Me.vincoli(j * 2), Tri, ntri_i, punti_tr)
                    If intero = -1 Then LastErrorCode = cExitCodes.ecWrongConstraints : Throw New Exception(StringTable.StringResources.GetEntry3() & LastErrorCode.ToString)
                Next j

                flag_ris = TotVinc

                ' Triangles whose centroid Inside does not report as 4 for the hull ring are
                ' zeroed and removed further down.
                If numver2 > 0 Then
                    ' anello is the ring passed on, copied from Me.vincoli.
                    ReDim anello(0 To numver2)
                    For j = 1 To numver2
                        anello(j) = Me.vincoli(j)
                    Next j

                    ' The ring is the sequence of pair endpoints, so each hull vertex appears
                    ' twice in a row. Setting the last entry to the first makes sure the ring
                    ' closes.
                    anello(numver2) = anello(1)

                    Call escludi_triangoli_esterni(Tri, ntri_i, anello, numver2, punti_tr)

                End If


                ' Each hole ring is rebuilt from its indici range the same way, and triangles
                ' whose centroid lies inside it are zeroed.
                If nHoles > 0 Then

                    For j = 1 To nHoles

                        If indici(j, 1) > 0 Then

                            k1 = indici(j, 1)
                            k2 = indici(j, 2)
                            nd = k2 - k1 + 1

                            ReDim anello(0 To nd)
                            il = 0
                            For k = k1 To k2
                                il += 1
                                anello(il) = Me.vincoli(k)
                            Next

                            anello(nd) = anello(1)

                            Call escludi_triangoli(Tri, ntri_i, anello, nd, punti_tr)

                        End If

                    Next j

                End If

            End If

            flag_ris = 0

            ' Clipping can remove every triangle, which is reported as a constraint error.
            If ntri_i = 0 Then LastErrorCode = cExitCodes.ecWrongConstraints : Throw New Exception(StringTable.StringResources.GetEntry3() & LastErrorCode.ToString)

            ' Packs out the triangles that clipping zeroed, using the same swap with the last one.
            j = 0
            Do
                j = j + 1
                If Tri(j).Index1 = 0 Or Tri(j).Index2 = 0 Or Tri(j).Index3 = 0 Then
                    Tri(j) = Tri(ntri_i)
                    j = j - 1
                    ntri_i = ntri_i - 1
                End If
            Loop Until j >= ntri_i

            ' All ntot points are added in punti_tr order, including those outside the hull, so
            ' the indices given to AddTriangle follow the same order.
            For j = 1 To ntot

                triangolo.AddPoint(punti_tr(j).X4, punti_tr(j).Y4, punti_tr(j).Z, punti_tr(j).T)

            Next j

            If ntri_i = 0 Then

                LastErrorCode = cExitCodes.ecWrongConstraints
                Throw New Exception(StringTable.StringResources.GetEntry3() & cExitCodes.ecWrongConstraints.ToString)

            Else

                j = 0
                Do
                    j = j + 1

                    ' Row 4 repeats vertex 1 so the loop below can walk the closed triangle.
                    circumcircle(1, 1) = punti_tr(Tri(j).Index1).X4
                    circumcircle(1, 2) = punti_tr(Tri(j).Index1).Y4
                    circumcircle(2, 1) = punti_tr(Tri(j).Index2).X4
                    circumcircle(2, 2) = punti_tr(Tri(j).Index2).Y4
                    circumcircle(3, 1) = punti_tr(Tri(j).Index3).X4
                    circumcircle(3, 2) = punti_tr(Tri(j).Index3).Y4

                    circumcircle(4, 1) = punti_tr(Tri(j).Index1).X4
                    circumcircle(4, 2) = punti_tr(Tri(j).Index1).Y4

                    area = 0
                    For k = 1 To 3
                        ' For each edge this adds (x2 - x1)(y1 + y2) / 2. For (0,0), (1,0), (0,1)
                        ' the sum is -0.5, so a counter-clockwise triangle with Y upward gives a
                        ' negative area.
                        area = area + (circumcircle(k + 1, 1) - circumcircle(k, 1)) * (circumcircle(k, 2) + circumcircle(k + 1, 2)) / 2
                    Next k

                    'qui invertire le condizioni per tornare ad avere i triangoli antiorario come definito prima è in senso orario
                    If area >= 0 Then
                        ' A non-negative area keeps the vertex order; a zero-area triangle also
                        ' goes this way and is then judged by the Equal test below.
                        iv1 = Tri(j).Index1
                        iv2 = Tri(j).Index2
                        iv3 = Tri(j).Index3
                    End If

                    ' A negative area swaps vertices 2 and 3, so every emitted triangle has the
                    ' same winding as a positive area.
                    If area < 0 Then
                        iv1 = Tri(j).Index1
                        iv2 = Tri(j).Index3
                        iv3 = Tri(j).Index2
                    End If

                    ' Triangles where any two vertices compare Equal are not emitted.
                    If Equal(punti_tr(iv1), punti_tr(iv2), True) = False And Equal(punti_tr(iv2), punti_tr(iv3), True) = False And Equal(punti_tr(iv1), punti_tr(iv3), True) = False Then

                        Call triangolo.AddTriangle(punti_tr(iv1).X4, punti_tr(iv1).Y4, punti_tr(iv1).Z, iv1,
                                                   punti_tr(iv2).X4, punti_tr(iv2).Y4, punti_tr(iv2).Z, iv2,
                                                   punti_tr(iv3).X4, punti_tr(iv3).Y4, punti_tr(iv3).Z, iv3)
                    End If

                Loop Until j >= ntri_i
            End If

            GetTriangleMesh = triangolo

        Catch

            ' Any exception ends here and the function returns Nothing. Callers read LastErrorCode
            ' for the cause set before each throw, or ecGeneralFailure for any other exception.
            If LastErrorCode = cExitCodes.ecNoErrors Then LastErrorCode = cExitCodes.ecGeneralFailure
            ' Leaving here returns the function value, which is still Nothing because it is only
            ' set after the mesh is complete.
            Exit Function

        End Try


        Return GetTriangleMesh

    End Function

    ''' <summary>
    ''' Forces segment v1-v2 into the mesh. It collects the triangles whose edges the segment
    ''' crosses, splits their vertices by side, chains the outline of the hole left by those
    ''' triangles, and refills each side with triangola_vincolo. It returns 0 when nothing is
    ''' crossed or the refill fills every removed slot, and -1 when the segment hits a mesh vertex,
    ''' the outline cannot be chained, or removed slots are left unfilled.
    ''' </summary>
    Private Function sistema_vincolo(ByRef v1 As Terrain14.XY, ByRef v2 As Terrain14.XY, ByRef v() As Terrain14.triangleint, ByRef ntri_i As Integer, ByRef punti() As Terrain14.Coord3) As Integer

        Dim j As Integer, m As Integer, nt As Integer
        Dim m1, m2, x, y, t, xmin_v, xmin_lato, xmax_v, xmax_lato, ymin_v, ymin_lato, ymax_v, ymax_lato As Double
        Dim x_i, y_i, x_j, y_j As Double
        Dim ris1, ris2 As Integer
        Dim num_tr_esclusi, num_ver_esclusi, totlati As Integer
        Dim iv() As Integer
        Dim latil() As Integer
        Dim lati() As Terrain14.Edge
        Dim lato_1(), lato_2() As Integer
        Dim num_vert_lato_1, num_vert_lato_2 As Integer
        Dim poligono() As Integer
        Dim flag_poligono As Integer
        Dim pt() As Terrain14.XY


        ' A vertical segment gets a very large slope so the same intersection formula can still
        ' run.
        If v2.X - v1.X <> 0 Then
            m2 = (v2.Y - v1.Y) / (v2.X - v1.X)
        Else
            m2 = 9000000000.0#
        End If

        ' The _lato bounds are the segment's box, ordered below so min is at most max.
        xmin_v = v1.X
        ymin_v = v1.Y
        xmin_lato = v1.X
        xmax_lato = v2.X
        ymin_lato = v1.Y
        ymax_lato = v2.Y

        If xmax_lato < xmin_lato Then
            t = xmax_lato
            xmax_lato = xmin_lato
            xmin_lato = t
        End If

        If ymax_lato < ymin_lato Then
            t = ymax_lato
            ymax_lato = ymin_lato
            ymin_lato = t
        End If

        nt = ntri_i
        num_tr_esclusi = 0
        ' Each triangle is tested on its three edges in turn; a triangle crossed on two edges is
        ' recorded twice and deduplicated later.
        For j = 1 To nt

            x_i = punti(v(j).Index1).X4
            y_i = punti(v(j).Index1).Y4
            x_j = punti(v(j).Index2).X4
            y_j = punti(v(j).Index2).Y4

            If x_j - x_i <> 0 Then
                m1 = (y_j - y_i) / (x_j - x_i)
            Else
                m1 = 9000000000.0#
            End If

            xmin_v = x_i
            xmax_v = x_j
            ymin_v = y_i
            ymax_v = y_j

            If xmax_v < xmin_v Then
                t = xmax_v
                xmax_v = xmin_v
                xmin_v = t
            End If

            If ymax_v < ymin_v Then
                t = ymax_v
                ymax_v = ymin_v
                ymin_v = t
            End If

            ' Parallel lines have no single crossing point and are skipped.
            If m2 <> m1 Then

                ' Intersection of the two lines. For segment (0,0)-(4,0) and edge (2,-1)-(2,1), m2
                ' is 0 and m1 is very large, so x comes out at about 2 and y at 0.
                x = (m2 * v1.X - v1.Y - x_i * m1 + y_i) / (m2 - m1)
                y = x * m2 - v1.X * m2 + v1.Y

                ' The crossing must lie within both bounding boxes, widened by mZero, to be on
                ' both segments.
                If x >= xmin_lato - mZero And x <= xmax_lato + mZero And _
                    y >= ymin_lato - mZero And y <= ymax_lato + mZero Then

                    If x >= xmin_v - mZero And x <= xmax_v + mZero And _
                        y >= ymin_v - mZero And y <= ymax_v + mZero Then

                        ' Crossings at the segment's own ends are where it meets its end vertices,
                        ' not real crossings.
                        If Not (Math.Abs(x - v1.X) < mZero And Math.Abs(y - v1.Y) < mZero Or _
                        Math.Abs(x - v2.X) < mZero And Math.Abs(y - v2.Y) < mZero) Then

                            ' The segment runs through a mesh vertex other than its ends, which
                            ' this method cannot retriangulate, so it gives up with -1.
                            If Math.Abs(x - x_i) < mZero And Math.Abs(y - y_i) < mZero Or _
                               Math.Abs(x - x_j) < mZero And Math.Abs(y - y_j) < mZero Then

                                sistema_vincolo = -1

                                Exit Function

                            Else

                                ' Records the triangle index in iv, its three vertices in latil
                                ' and its three edges in lati, three slots per record.
                                num_tr_esclusi += 1
                                num_ver_esclusi = num_tr_esclusi * 3
                                totlati = num_tr_esclusi * 3
                                ReDim Preserve iv(0 To num_tr_esclusi)
                                ReDim Preserve latil(0 To num_ver_esclusi)
                                ReDim Preserve lati(0 To totlati)

                                iv(num_tr_esclusi) = j
                                latil(num_ver_esclusi - 2) = v(j).Index1
                                latil(num_ver_esclusi - 1) = v(j).Index2
                                latil(num_ver_esclusi) = v(j).Index3

                                lati(totlati - 2).Start = v(j).Index1 : lati(totlati - 2).[End] = v(j).Index2
                                lati(totlati - 1).Start = v(j).Index2 : lati(totlati - 1).[End] = v(j).Index3
                                lati(totlati).Start = v(j).Index3 : lati(totlati).[End] = v(j).Index1

                            End If

                        End If

                    End If

                End If

            End If

            ' Same test for edge 2-3.
            x_i = punti(v(j).Index2).X4
            y_i = punti(v(j).Index2).Y4
            x_j = punti(v(j).Index3).X4
            y_j = punti(v(j).Index3).Y4

            If x_j - x_i <> 0 Then
                m1 = (y_j - y_i) / (x_j - x_i)
            Else
                m1 = 9000000000.0#
            End If

            xmin_v = x_i
            xmax_v = x_j
            ymin_v = y_i
            ymax_v = y_j

            If xmax_v < xmin_v Then
                t = xmax_v
                xmax_v = xmin_v
                xmin_v = t
            End If

            If ymax_v < ymin_v Then
                t = ymax_v
                ymax_v = ymin_v
                ymin_v = t
            End If

            If m2 <> m1 Then

                x = (m2 * v1.X - v1.Y - x_i * m1 + y_i) / (m2 - m1)
                y = x * m2 - v1.X * m2 + v1.Y

                If x >= xmin_lato - mZero And x <= xmax_lato + mZero And _
                    y >= ymin_lato - mZero And y <= ymax_lato + mZero Then

                    If x >= xmin_v - mZero And x <= xmax_v + mZero And _
                        y >= ymin_v - mZero And y <= ymax_v + mZero Then

                        If Not (Math.Abs(x - v1.X) < mZero And Math.Abs(y - v1.Y) < mZero Or
                        Math.Abs(x - v2.X) < mZero And Math.Abs(y - v2.Y) < mZero) Then

                            If Math.Abs(x - x_i) < mZero And Math.Abs(y - y_i) < mZero Or _
                               Math.Abs(x - x_j) < mZero And Math.Abs(y - y_j) < mZero Then

                                sistema_vincolo = -1

                                Exit Function

                            Else
                                num_tr_esclusi += 1
                                num_ver_esclusi = num_tr_esclusi * 3
                                totlati = num_tr_esclusi * 3
                                ReDim Preserve iv(0 To num_tr_esclusi)
                                ReDim Preserve latil(0 To num_ver_esclusi)
                                ReDim Preserve lati(0 To totlati)

                                iv(num_tr_esclusi) = j
                                latil(num_ver_esclusi - 2) = v(j).Index1
                                latil(num_ver_esclusi - 1) = v(j).Index2
                                latil(num_ver_esclusi) = v(j).Index3

                                lati(totlati - 2).Start = v(j).Index1 : lati(totlati - 2).[End] = v(j).Index2
                                lati(totlati - 1).Start = v(j).Index2 : lati(totlati - 1).[End] = v(j).Index3
                                lati(totlati).Start = v(j).Index3 : lati(totlati).[End] = v(j).Index1

                            End If

                        End If

                    End If

                End If

            End If

            ' Same test for edge 3-1.
            x_i = punti(v(j).Index3).X4
            y_i = punti(v(j).Index3).Y4
            x_j = punti(v(j).Index1).X4
            y_j = punti(v(j).Index1).Y4

            If x_j - x_i <> 0 Then
                m1 = (y_j - y_i) / (x_j - x_i)
            Else
                m1 = 9000000000.0#
            End If

            xmin_v = x_i
            xmax_v = x_j
            ymin_v = y_i
            ymax_v = y_j

            If xmax_v < xmin_v Then
                t = xmax_v
                xmax_v = xmin_v
                xmin_v = t
            End If

            If ymax_v < ymin_v Then
                t = ymax_v
                ymax_v = ymin_v
                ymin_v = t
            End If

            If m2 <> m1 Then

                x = (m2 * v1.X - v1.Y - x_i * m1 + y_i) / (m2 - m1)
                y = x * m2 - v1.X * m2 + v1.Y

                If x >= xmin_lato - mZero And x <= xmax_lato + mZero And _
                    y >= ymin_lato - mZero And y <= ymax_lato + mZero Then

                    If x >= xmin_v - mZero And x <= xmax_v + mZero And _
                        y >= ymin_v - mZero And y <= ymax_v + mZero Then

                        If Not (Math.Abs(x - v1.X) < mZero And Math.Abs(y - v1.Y) < mZero Or _
                        Math.Abs(x - v2.X) < mZero And Math.Abs(y - v2.Y) < mZero) Then

                            If Math.Abs(x - x_i) < mZero And Math.Abs(y - y_i) < mZero Or _
                               Math.Abs(x - x_j) < mZero And Math.Abs(y - y_j) < mZero Then

                                sistema_vincolo = -1

                                Exit Function

                            Else

                                num_tr_esclusi += 1
                                num_ver_esclusi = num_tr_esclusi * 3
                                totlati = num_tr_esclusi * 3
                                ReDim Preserve iv(0 To num_tr_esclusi)
                                ReDim Preserve latil(0 To num_ver_esclusi)
                                ReDim Preserve lati(0 To totlati)

                                iv(num_tr_esclusi) = j
                                latil(num_ver_esclusi - 2) = v(j).Index1
                                latil(num_ver_esclusi - 1) = v(j).Index2
                                latil(num_ver_esclusi) = v(j).Index3

                                lati(totlati - 2).Start = v(j).Index1 : lati(totlati - 2).[End] = v(j).Index2
                                lati(totlati - 1).Start = v(j).Index2 : lati(totlati - 1).[End] = v(j).Index3
                                lati(totlati).Start = v(j).Index3 : lati(totlati).[End] = v(j).Index1

                            End If

                        End If


                    End If

                End If

            End If

        Next j

        ' The segment crosses no edge, so it is already in the mesh or needs no change.
        If num_tr_esclusi = 0 Then

            sistema_vincolo = 0

            Exit Function

        End If

200:    For j = 1 To num_ver_esclusi - 1
            ' Drops repeated vertices by moving the last one into the repeat and restarting the
            ' scan.
            For m = j + 1 To num_ver_esclusi
                If latil(m) = latil(j) Then
                    latil(j) = latil(num_ver_esclusi)
                    num_ver_esclusi -= 1
                    GoTo 200
                End If
            Next m
        Next j

300:    For j = 1 To num_tr_esclusi - 1
            ' Same compaction for triangle indices recorded more than once.
            For m = j + 1 To num_tr_esclusi
                If iv(m) = iv(j) Then
                    iv(j) = iv(num_tr_esclusi)
                    num_tr_esclusi -= 1
                    GoTo 300
                End If
            Next m
        Next j

        ' The exact coordinate match is valid because vincoli holds copies of punti_tr
        ' coordinates; the two end vertices are taken out of latil and kept in ris1 and ris2.
        For j = 1 To num_ver_esclusi
            If punti(latil(j)).X4 = v1.X And punti(latil(j)).Y4 = v1.Y Then
                ris1 = latil(j)
                latil(j) = 0
            ElseIf punti(latil(j)).X4 = v2.X And punti(latil(j)).Y4 = v2.Y Then
                ris2 = latil(j)
                latil(j) = 0
            End If
        Next j

400:    For j = 1 To num_ver_esclusi
            ' Removes the zeroed end entries by moving the last entry in and restarting.
            If latil(j) = 0 Then
                latil(j) = latil(num_ver_esclusi)
                num_ver_esclusi -= 1
                GoTo 400
            End If
        Next j

        ' Both sides start with the two end vertices, since every new triangle on either side may
        ' use them.
        ReDim lato_1(2)
        ReDim lato_2(2)

        num_vert_lato_1 = 2
        num_vert_lato_2 = 2

        lato_1(1) = ris1
        lato_1(2) = ris2
        lato_2(1) = ris1
        lato_2(2) = ris2

        ' For flat segments a vertex's Y is compared with the line's Y at its X; steeper ones use
        ' X at its Y, so the division by m2 below never divides by a slope near 0. Vertices
        ' exactly on the line go to neither side.
        If Math.Abs(m2) <= 1 Then

            For j = 1 To num_ver_esclusi

                y = m2 * punti(latil(j)).X4 - m2 * v1.X + v1.Y

                If punti(latil(j)).Y4 > y Then
                    num_vert_lato_2 += 1
                    ReDim Preserve lato_2(0 To num_vert_lato_2)
                    lato_2(num_vert_lato_2) = latil(j)
                End If

                If punti(latil(j)).Y4 < y Then
                    num_vert_lato_1 += 1
                    ReDim Preserve lato_1(0 To num_vert_lato_1)
                    lato_1(num_vert_lato_1) = latil(j)
                End If

            Next j


        End If

        If Math.Abs(m2) > 1 Then

            For j = 1 To num_ver_esclusi

                ' The line's X at this vertex's Y.
                x = (punti(latil(j)).Y4) / m2 + v1.X - v1.Y / m2

                If punti(latil(j)).X4 > x Then
                    num_vert_lato_2 += 1
                    ReDim Preserve lato_2(0 To num_vert_lato_2)
                    lato_2(num_vert_lato_2) = latil(j)
                End If

                If punti(latil(j)).X4 < x Then
                    num_vert_lato_1 += 1
                    ReDim Preserve lato_1(0 To num_vert_lato_1)
                    lato_1(num_vert_lato_1) = latil(j)
                End If

            Next j


        End If

        ' Edges the segment crosses inside are zeroed; only outline edges of the removed triangles
        ' should remain.
        For j = 1 To totlati

            x_i = punti(lati(j).Start).X4
            y_i = punti(lati(j).Start).Y4
            x_j = punti(lati(j).[End]).X4
            y_j = punti(lati(j).[End]).Y4

            If x_j - x_i <> 0 Then
                m1 = (y_j - y_i) / (x_j - x_i)
            Else
                m1 = 9000000000.0#
            End If

            xmin_v = x_i
            xmax_v = x_j
            ymin_v = y_i
            ymax_v = y_j

            If xmax_v < xmin_v Then
                t = xmax_v
                xmax_v = xmin_v
                xmin_v = t
            End If

            If ymax_v < ymin_v Then
                t = ymax_v
                ymax_v = ymin_v
                ymin_v = t
            End If

            If m2 <> m1 Then

                x = (m2 * v1.X - v1.Y - x_i * m1 + y_i) / (m2 - m1)
                y = x * m2 - v1.X * m2 + v1.Y

                If x >= xmin_lato - mZero And x <= xmax_lato + mZero And _
                    y >= ymin_lato - mZero And y <= ymax_lato + mZero Then

                    If x >= xmin_v - mZero And x <= xmax_v + mZero And _
                        y >= ymin_v - mZero And y <= ymax_v + mZero Then

                        If Not (Math.Abs(x - v1.X) < mZero And Math.Abs(y - v1.Y) < mZero Or _
                        Math.Abs(x - v2.X) < mZero And Math.Abs(y - v2.Y) < mZero) Then

                            lati(j).Start = 0
                            lati(j).[End] = 0
                        End If


                    End If

                End If

            End If

        Next j

        ' An edge kept twice in either direction keeps only its first copy.
        For j = 1 To totlati - 1
            For m = j + 1 To totlati
                If lati(j).Start = lati(m).Start And lati(j).[End] = lati(m).[End] Or _
                lati(j).Start = lati(m).[End] And lati(j).[End] = lati(m).Start Then
                    lati(m).Start = 0
                    lati(m).[End] = 0
                End If
            Next m
        Next j

        ' The chain starts from the first edge still set; its two ends become poligono(1) and
        ' poligono(2).
        flag_poligono = 2

        ReDim poligono(0 To flag_poligono) 'primi due punti del poligono

        For j = 1 To totlati
            If lati(j).Start <> 0 And lati(j).[End] <> 0 Then
                poligono(1) = lati(j).Start
                poligono(2) = lati(j).[End]
                lati(j).Start = 0
                lati(j).[End] = 0
                Exit For
            End If
        Next j


501:    For j = 1 To totlati
            ' Each step finds an edge touching the current chain end in either direction, appends
            ' its other end, zeroes it and rescans from the start.
            If poligono(flag_poligono) = lati(j).Start Then
                flag_poligono += 1
                ReDim Preserve poligono(0 To flag_poligono)
                poligono(flag_poligono) = lati(j).[End]
                lati(j).Start = 0
                lati(j).[End] = 0
                GoTo 501
            End If
            If poligono(flag_poligono) = lati(j).[End] Then
                flag_poligono += 1
                ReDim Preserve poligono(0 To flag_poligono)
                poligono(flag_poligono) = lati(j).Start
                lati(j).Start = 0
                lati(j).[End] = 0
                GoTo 501
            End If
        Next j

        ' The chain is done when it returns to its first vertex; poligono(flag_poligono) then
        ' repeats poligono(1).
        If poligono(1) = poligono(flag_poligono) Then GoTo 700

        ' At a dead end the last vertex is dropped and the scan resumes from the one before, since
        ' the used edge stays zeroed; nothing left means failure.
        flag_poligono = flag_poligono - 1

        If flag_poligono = 0 Then
            sistema_vincolo = -1
            Exit Function
        Else
            GoTo 501
        End If

700:    ReDim pt(flag_poligono)

        ' pt is the closed outline as coordinates, handed to triangola_vincolo for its Inside and
        ' crossing tests.
        For j = 1 To flag_poligono
            pt(j).X = punti(poligono(j)).X4
            pt(j).Y = punti(poligono(j)).Y4
        Next j

        ' Each side is filled separately; both share iv, so the second side reuses whatever slots
        ' the first left.
        Call triangola_vincolo(lato_2, num_vert_lato_2, v, iv, num_tr_esclusi, punti, pt, flag_poligono, ntri_i)

        Call triangola_vincolo(lato_1, num_vert_lato_1, v, iv, num_tr_esclusi, punti, pt, flag_poligono, ntri_i)

        ' A slot still set means fewer triangles were made than removed, so an old triangle
        ' crossing the segment would remain.
        For j = 1 To num_tr_esclusi
            If iv(j) <> 0 Then
                sistema_vincolo = -1
                Exit For
            End If
        Next j

    End Function

    ''' <summary>
    ''' Retriangulates one side of a constraint by trying every triple of its vertices. A triple is
    ''' kept when it is not collinear, its circumcircle holds none of the side's other vertices by
    ''' more than 0.001, its centroid lies inside the cavity outline, and none of its edges crosses
    ''' the outline or one of a triangle kept before it.
    ''' </summary>
    Private Sub triangola_vincolo(ByRef pti() As Integer, ByRef Num As Integer, ByRef v() As Terrain14.triangleint, ByRef tri_elim() As Integer, ByRef num_tri As Integer, ByRef punti() As Terrain14.Coord3, ByRef vertici() As Terrain14.XY, ByRef nv As Integer, ByRef ntri_i As Integer)

        Dim i As Integer, j As Integer, k As Integer, m As Integer, n As Integer
        Dim p1 As Terrain14.XY, p2 As Terrain14.XY, p3 As Terrain14.XY
        Dim dx As Double, dy As Double, d(0 To 3) As Double
        Dim flag_tr As Integer
        Dim ntri As Integer
        Dim lunghezza As Double
        Dim RC As Double, XC As Double, YC As Double
        Dim circumcircle(3, 2) As Double
        Dim posizione As Short

        Dim p4 As Terrain14.XY
        Dim fatti(,) As Terrain14.XY, nfatti As Integer 'triangles kept in this call

        ' Tries every triple i < j < k of the side's vertices, so the work grows with the cube of
        ' the vertex count.
        For i = 1 To Num - 2

            p1.X = punti(pti(i)).X4
            p1.Y = punti(pti(i)).Y4

            For j = i + 1 To Num - 1

                p2.X = punti(pti(j)).X4
                p2.Y = punti(pti(j)).Y4

                ' Counts triangles kept on the pair i-j; one edge can border at most two
                ' triangles.
                flag_tr = 0

                For k = j + 1 To Num

                    p3.X = punti(pti(k)).X4
                    p3.Y = punti(pti(k)).Y4

                    ' d() is sorted and reused below, so the length p1-p2 is taken for each k.
                    dx = p2.X - p1.X
                    dy = p2.Y - p1.Y
                    d(1) = Math.Sqrt(dx * dx + dy * dy)

                    dx = p3.X - p2.X
                    dy = p3.Y - p2.Y
                    d(2) = Math.Sqrt(dx * dx + dy * dy)

                    dx = p3.X - p1.X
                    dy = p3.Y - p1.Y
                    d(3) = Math.Sqrt(dx * dx + dy * dy)

                    For m = 1 To 2
                        For n = m + 1 To 3
                            If d(n) < d(m) Then
                                lunghezza = d(n)
                                d(n) = d(m)
                                d(m) = lunghezza
                            End If
                        Next n
                    Next m

                    ' d is sorted, so d(3) is the longest side, and a triple is collinear when it
                    ' equals the sum of the other two. For (0,0), (1,0), (3,0), 3 - (1 + 2) is 0
                    ' and the triple is skipped.
                    If Math.Abs(d(3) - (d(1) + d(2))) < mZero Then GoTo 1000

                    p4.X = (p1.X + p2.X + p3.X) / 3
                    p4.Y = (p1.Y + p2.Y + p3.Y) / 3

                    circumcircle(1, 1) = p1.X : circumcircle(1, 2) = p1.Y
                    circumcircle(2, 1) = p2.X : circumcircle(2, 2) = p2.Y
                    circumcircle(3, 1) = p3.X : circumcircle(3, 2) = p3.Y

                    Call calc_elem_cerch(circumcircle, XC, YC, RC)

                    'circumcircle must be internal to the polygon in particular should exclude internal vertices

                    For m = 1 To Num
                        ' The triple's own vertices lie on the circle and are left out of the
                        ' test.
                        If m <> i And m <> j And m <> k Then
                            dx = XC - punti(pti(m)).X4
                            dy = YC - punti(pti(m)).Y4
                            d(1) = Math.Sqrt(dx * dx + dy * dy)
                            ' A vertex within 0.001 of the circle is on it, not inside, so that of
                            ' four or more vertices on one circle the triples are chosen below.
                            If d(1) < RC - mZero Then GoTo 1000
                        End If
                    Next m

                    Call Inside(vertici, nv, p4.X, p4.Y, posizione)

                    ' Same rule as the hull clipping: the centroid must be reported as 4 by
                    ' Inside, or the triple is skipped.
                    If posizione < 4 Then GoTo 1000

                    ' A triple with an edge crossing the cavity outline, or an edge of a triangle
                    ' already kept in this call, would overlap a triangle outside or kept.
                    For m = 1 To nv - 1
                        If incrocia(p1, p2, vertici(m), vertici(m + 1)) Or incrocia(p2, p3, vertici(m), vertici(m + 1)) Or incrocia(p3, p1, vertici(m), vertici(m + 1)) Then GoTo 1000
                    Next m
                    For m = 1 To nfatti
                        For n = 1 To 3
                            If incrocia(p1, p2, fatti(n, m), fatti(n Mod 3 + 1, m)) Or incrocia(p2, p3, fatti(n, m), fatti(n Mod 3 + 1, m)) Or incrocia(p3, p1, fatti(n, m), fatti(n Mod 3 + 1, m)) Then GoTo 1000
                        Next n
                    Next m

                    ' The first unused removed slot is overwritten and set to 0, so iv tracks
                    ' which removed triangles are still unreplaced.
                    For m = 1 To num_tri

                        If tri_elim(m) <> 0 Then

                            v(tri_elim(m)).Index1 = pti(i)
                            v(tri_elim(m)).Index2 = pti(j)
                            v(tri_elim(m)).Index3 = pti(k)
                            tri_elim(m) = 0
                            GoTo 2000

                        End If

                    Next m

                    ' With no slot left the triangle is appended, and ntri_i, passed by reference,
                    ' updates the caller's count.
                    ntri_i += 1
                    ntri = ntri_i

                    ' v is resized to twice the count when it is almost full; being ByRef, the
                    ' caller's array is replaced.
                    If ntri >= v.Length - 1 Then
                        ReDim Preserve v(ntri * 2)
                    End If

                    v(ntri).Index1 = pti(i)
                    v(ntri).Index2 = pti(j)
                    v(ntri).Index3 = pti(k)

2000:               flag_tr += 1
                    ' fatti keeps the coordinates of every triangle kept in this call for the
                    ' crossing test of later triples.
                    nfatti += 1
                    ReDim Preserve fatti(3, nfatti)
                    fatti(1, nfatti) = p1 : fatti(2, nfatti) = p2 : fatti(3, nfatti) = p3

                    ' Once two triangles share edge i-j, no further k can use it.
                    If flag_tr = 2 Then Exit For

1000:           Next k

            Next j

        Next i

        Exit Sub

    End Sub

    ''' <summary>
    ''' True when segments a-b and c-d cross at a point strictly between the ends of each.
    ''' </summary>
    Private Function incrocia(ByVal a As Terrain14.XY, ByVal b As Terrain14.XY, ByVal c As Terrain14.XY, ByVal d As Terrain14.XY) As Boolean
        ' Each product is negative only when the two ends of one segment lie strictly on opposite
        ' sides of the other's line. Touching, shared ends or collinear overlap give 0 and do not
        ' count, so triangles may share vertices and edges with the outline.
        Return ((b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)) * ((b.X - a.X) * (d.Y - a.Y) - (b.Y - a.Y) * (d.X - a.X)) < 0 And
               ((d.X - c.X) * (a.Y - c.Y) - (d.Y - c.Y) * (a.X - c.X)) * ((d.X - c.X) * (b.Y - c.Y) - (d.Y - c.Y) * (b.X - c.X)) < 0
    End Function

    ''' <summary>
    ''' Zeroes every live triangle whose centroid Inside reports as 4 for ring vincoli of k entries;
    ''' GetTriangleMesh later packs out the zeroed ones.
    ''' </summary>
    Private Sub escludi_triangoli(ByRef v() As Terrain14.triangleint, ByRef ntri_i As Integer, ByRef vincoli() As Terrain14.XY, ByRef k As Integer, ByRef punti() As Terrain14.Coord3)

        Dim i As Integer

        Dim posizione As Short

        Dim p As Terrain14.XY

        For i = 1 To ntri_i

            ' Triangles already zeroed by an earlier ring are skipped.
            If v(i).Index1 <> 0 And v(i).Index2 <> 0 And v(i).Index3 <> 0 Then

                p.X = (punti(v(i).Index1).X4 + punti(v(i).Index2).X4 + punti(v(i).Index3).X4) / 3
                p.Y = (punti(v(i).Index1).Y4 + punti(v(i).Index2).Y4 + punti(v(i).Index3).Y4) / 3

                Call Inside(vincoli, k, p.X, p.Y, posizione)

                If posizione = 4 Then

                    v(i).Index1 = 0
                    v(i).Index2 = 0
                    v(i).Index3 = 0

                End If

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Opposite of escludi_triangoli: zeroes every live triangle whose centroid is not reported as
    ''' 4 for the outer ring.
    ''' </summary>
    Private Sub escludi_triangoli_esterni(ByRef v() As Terrain14.triangleint, ByRef ntri_i As Integer, ByRef vincoli() As Terrain14.XY, ByRef k As Integer, ByRef punti() As Terrain14.Coord3)

        Dim i As Integer

        Dim posizione As Short

        Dim p As Terrain14.XY

        For i = 1 To ntri_i

            If v(i).Index1 <> 0 And v(i).Index2 <> 0 And v(i).Index3 <> 0 Then

                p.X = (punti(v(i).Index1).X4 + punti(v(i).Index2).X4 + punti(v(i).Index3).X4) / 3
                p.Y = (punti(v(i).Index1).Y4 + punti(v(i).Index2).Y4 + punti(v(i).Index3).Y4) / 3

                Call Inside(vincoli, k, p.X, p.Y, posizione)

                If posizione <> 4 Then 'point is not completely inside polygon
                    v(i).Index1 = 0
                    v(i).Index2 = 0
                    v(i).Index3 = 0
                End If

            End If

        Next i

    End Sub

    ''' <summary>
    ''' Finds the circumcentre by solving the two linear equations that make it equidistant from
    ''' vertices 1 and 2 and from vertices 2 and 3, using rows 1 to 3 of iv. For (0,0), (2,0),
    ''' (0,2), q is 8, the centre is (1,1) and R is the square root of 2.
    ''' </summary>
    Private Sub calc_elem_cerch(ByRef iv(,) As Double, ByRef x As Double, ByRef y As Double, ByRef R As Double)
        'calcola elementi circonferenza circoscritta

        Dim a11 As Double, a12 As Double, a13 As Double, a14 As Double
        Dim a21 As Double, a22 As Double, a23 As Double, a24 As Double
        Dim q As Double

        a11 = iv(1, 1) - iv(2, 1)
        a12 = iv(1, 2) - iv(2, 2)
        a21 = iv(2, 1) - iv(3, 1)
        a22 = iv(2, 2) - iv(3, 2)
        a13 = iv(1, 1) * iv(1, 1) - iv(2, 1) * iv(2, 1)
        a14 = iv(1, 2) * iv(1, 2) - iv(2, 2) * iv(2, 2)
        a23 = iv(2, 1) * iv(2, 1) - iv(3, 1) * iv(3, 1)
        a24 = iv(2, 2) * iv(2, 2) - iv(3, 2) * iv(3, 2)
        ' q is twice the determinant of the system; it is 0 exactly when the three points are
        ' collinear.
        q = 2 * (a11 * a22 - a12 * a21)

        If q <> 0 Then

            x = (a22 * (a13 + a14) - a12 * (a23 + a24)) / q
            y = (a11 * (a23 + a24) - a21 * (a13 + a14)) / q
            R = System.Math.Sqrt((iv(1, 1) - x) ^ 2 + (iv(1, 2) - y) ^ 2)

        Else

            ' For collinear points only R is set, to 0; x and y keep the caller's earlier values,
            ' and a zero radius never counts as containing a point.
            R = 0

        End If

    End Sub

End Class
