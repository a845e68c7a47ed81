' Defines the point, line, triangle, contour and box records and the plane geometry helpers that
' work on them, using X4/Y4 of Coord3 or X/Y of XY. CircleInTriangle chains the private helpers:
' RedimLine (through Coefficente_Angolare) and MidLine build two angle bisectors,
' LINE_INTERSECTION crosses them, and CalcPerpend drops the crossing point onto each side. Inside
' classifies a point against a vertex list using atan2. QuickSortPoints orders points by X4.
' InitBox3D must seed a Box3 before AssignBox3D widens it point by point. Point comparisons use
' the mZero tolerance, while CalcPerpend uses its own fixed 0.01.
Imports System.Math

Public Module TerrModule
    Public Structure rQuad
        Dim Corner1 As Coord3
        Dim Corner2 As Coord3
        Dim Corner3 As Coord3
        Dim Corner4 As Coord3
    End Structure

    Public Structure Coord2
        Dim X3 As Double
        Dim Y3 As Double
        Dim Index As Integer
    End Structure

    ''' <summary>
    ''' Most routines here read only X4 and Y4; MidLine and CalcPerpend return points with every
    ''' other field left at its default.
    ''' </summary>
    Public Structure Coord3
        Dim X4 As Double
        Dim Y4 As Double
        Dim Z As Double
        Dim T As Double
        Dim Label As String
        Dim GridIndex As Coord
    End Structure

    ''' <summary>
    ''' InitBox3D starts Min above and Max below any real coordinate, so the box stays inverted
    ''' until AssignBox3D adds a point.
    ''' </summary>
    Public Structure Box3
        Dim Min As Coord3
        Dim Max As Coord3
    End Structure

    Structure Coord
        Dim Column As Integer
        Dim Row As Integer
    End Structure

    Public Structure XY
        Dim X As Double
        Dim Y As Double
    End Structure

    Structure Triangolo
        Dim VertexA As Coord3
        Dim VertexB As Coord3
        Dim VertexC As Coord3
        Dim Color As Integer
        Dim Selected As Boolean
        Dim Group As Integer
    End Structure

    Structure triangleint
        Dim Index1 As Integer
        Dim Index2 As Integer
        Dim Index3 As Integer
    End Structure

    Public Structure linee
        Dim X1 As Double
        Dim Y1 As Double
        Dim Z1 As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim Z2 As Double
    End Structure

    Public Structure Rami
        Dim Quota As Double
        Dim Lines() As linee
        Dim LineCount As Integer
    End Structure

    Public Structure Catena
        Dim Quota As Double
        Dim Points() As XY
        Dim PointCount As Integer
        Dim chiusa As Byte
    End Structure
    Structure Edge
        Dim Start As Integer
        Dim [End] As Integer
    End Structure
    ''' <summary>
    ''' Acts as an out-of-range sentinel for an empty box, not as a real coordinate.
    ''' </summary>
    Public Const LargeValue As Double = 1.0E+30
    Public Const Pi As Double = 3.14159265358979
    ''' <summary>
    ''' Absolute tolerance used by Equal, Inside and its vertex and edge tests.
    ''' </summary>
    Public Const mZero As Double = 0.001
    Public AbortProc As Boolean
    ''' <summary>
    ''' Each axis is compared on its own within mZero, so points 0.0009 apart on both X and Y count
    ''' as equal. With CheckZ False, height is ignored.
    ''' </summary>
    Public Function Equal(ByRef p1 As Coord3, ByRef p2 As Coord3, Optional ByRef CheckZ As Boolean = True) As Boolean
        If CheckZ Then
            Equal = (Math.Abs(p1.X4 - p2.X4) < mZero) And (Math.Abs(p1.Y4 - p2.Y4) < mZero) And (Math.Abs(p1.Z - p2.Z) < mZero)
        Else
            Equal = (Math.Abs(p1.X4 - p2.X4) < mZero) And (Math.Abs(p1.Y4 - p2.Y4) < mZero)
        End If
    End Function

    ''' <summary>
    ''' In-place Hoare-style quicksort on X4 over the inclusive index range Top..Bottom. Points with
    ''' equal X4 may change relative order.
    ''' </summary>
    Public Sub QuickSortPoints(ByRef Top As Integer, ByRef Bottom As Integer, ByRef ar() As Coord3)
        Dim tmpSwap As Coord3
        Dim tmpTop, tmpBottom As Integer
        Dim PivotPoint As Double
        If Bottom > Top Then
            tmpTop = Top
            tmpBottom = Bottom
            ' The pivot is the X4 value at the middle index, copied before swapping, so later
            ' swaps cannot move it.
            PivotPoint = ar(Int((Top + Bottom) / 2)).X4
            Do
                Do While ar(tmpTop).X4 < PivotPoint
                    tmpTop = tmpTop + 1
                Loop
                Do While PivotPoint < ar(tmpBottom).X4
                    tmpBottom = tmpBottom - 1
                Loop
                If tmpTop < tmpBottom Then
                    tmpSwap = ar(tmpTop)
                    ar(tmpTop) = ar(tmpBottom)
                    ar(tmpBottom) = tmpSwap
                End If

                ' Stepping both indexes past a swapped or pivot-equal pair keeps the loop moving
                ' when both scans stop on values equal to the pivot.
                If tmpTop <= tmpBottom Then
                    tmpTop = tmpTop + 1
                    tmpBottom = tmpBottom - 1
                End If
            Loop Until tmpTop > tmpBottom
            ' Top and Bottom are never assigned here, so passing them ByRef to the recursive calls
            ' leaves the caller's bounds intact.
            If Top < tmpBottom Then QuickSortPoints(Top, tmpBottom, ar)
            If tmpTop < Bottom Then QuickSortPoints(tmpTop, Bottom, ar)
        End If
    End Sub

    ''' <summary>
    ''' Each branch yields the plain average of the two points, since max minus half the gap equals
    ''' (a+b)/2. For example, (0,0) and (4,2) give (2,1). The horizontal and vertical cases take the
    ''' shared coordinate straight from p2.
    ''' </summary>
    Public Function MidLine(ByRef p1 As Coord3, ByRef p2 As Coord3) As Coord3
        Dim R1X, R1Y, R2X, R2Y, r1, R2 As Double
        If p1.X4 = p2.X4 Then
            R2 = Math.Max(p1.Y4, p2.Y4) - Math.Abs(p1.Y4 - p2.Y4) * 0.5
            MidLine.X4 = p2.X4
            MidLine.Y4 = R2
        ElseIf p1.Y4 = p2.Y4 Then
            r1 = Math.Max(p1.X4, p2.X4) - Math.Abs(p1.X4 - p2.X4) * 0.5
            MidLine.X4 = r1
            MidLine.Y4 = p2.Y4
        Else
            R1X = Math.Min(p1.X4, p2.X4)
            R1Y = Math.Min(p1.Y4, p2.Y4)
            R2X = Math.Max(p1.X4, p2.X4)
            R2Y = Math.Max(p1.Y4, p2.Y4)
            MidLine.X4 = R2X - (R2X - R1X) * 0.5
            MidLine.Y4 = R2Y - (R2Y - R1Y) * 0.5
        End If
    End Function

    ''' <summary>
    ''' Finds the crossing of the angle bisectors at p1 and P3, which is the incenter, and returns
    ''' it in Pc. Unless GetOnlyCentroid is set, it also returns the foot of the perpendicular on
    ''' each side in q1..q3 and the inradius in R. Only X4 and Y4 of Pc are written.
    ''' </summary>
    Public Sub CircleInTriangle(ByRef p1 As Coord3, ByRef p2 As Coord3, ByRef P3 As Coord3, ByRef Pc As Coord3, ByRef R As Double, ByRef q1 As Coord3, ByRef q2 As Coord3, ByRef q3 As Coord3, Optional ByRef GetOnlyCentroid As Boolean = False)
        Dim copyP1, copyP2, copyP3 As Coord3
        Dim line1A, line1B, line2A, line2B As Coord3
        Dim sideLen, distP1P3, stretch As Double
        copyP1 = p1
        copyP2 = p2
        copyP3 = P3
        ' The copy of P3 is pushed along p1→P3 until it lies |p1p2| from p1. The midpoint of p2
        ' and that copy then lies on the bisector at p1. For p1=(0,0), p2=(4,0) and P3=(0,3),
        ' stretch is 1, the copy moves to (0,4), and the midpoint is (2,2).
        sideLen = Distance(copyP1.X4, copyP1.Y4, copyP2.X4, copyP2.Y4)
        distP1P3 = Distance(copyP1.X4, copyP1.Y4, copyP3.X4, copyP3.Y4)
        stretch = sideLen - distP1P3
        RedimLine(copyP1, copyP3, stretch, 1)
        copyP2 = MidLine(copyP2, copyP3)
        line1A = p1
        line1B = copyP2

        copyP1 = p1
        copyP2 = p2
        copyP3 = P3
        sideLen = Distance(copyP2.X4, copyP2.Y4, copyP3.X4, copyP3.Y4)
        ' distP1P3 still holds |p1P3|, so the copy of p1 is moved along P3 to p1 until it lies
        ' |p2P3| from P3, which gives the bisector at P3.
        stretch = sideLen - distP1P3
        ' Continuing the example, |p2P3| is 5 and stretch is 2, so p1's copy moves to (0,-2). The
        ' midpoint with p2 is (2,-1), giving the line from (0,3) to (2,-1).
        RedimLine(copyP3, copyP1, stretch, 1)
        copyP1 = MidLine(copyP2, copyP1)
        line2A = copyP3
        line2B = copyP1
        ' The parallel flag is ignored. If the bisectors come out parallel, Pc keeps whatever it
        ' held on entry. In the example, y=x meets y=3-2x at (1,1).
        LINE_INTERSECTION(line1A.X4, line1A.Y4, line1B.X4, line1B.Y4, line2A.X4, line2A.Y4, line2B.X4, line2B.Y4, Pc.X4, Pc.Y4)
        If GetOnlyCentroid = False Then
            q1 = CalcPerpend(p1.X4, p1.Y4, p2.X4, p2.Y4, Pc.X4, Pc.Y4)
            q2 = CalcPerpend(p2.X4, p2.Y4, P3.X4, P3.Y4, Pc.X4, Pc.Y4)
            q3 = CalcPerpend(P3.X4, P3.Y4, p1.X4, p1.Y4, Pc.X4, Pc.Y4)
            ' All three feet are equally far from the incenter, so one distance gives the radius.
            ' In the example, q1 is (1,0) and R is 1.
            R = Distance(Pc.X4, Pc.Y4, q1.X4, q1.Y4)
        End If
    End Sub

    ''' <summary>
    ''' Tests only the bounding rectangle of the three vertices, edges inclusive. A True result does
    ''' not mean the point is inside the triangle.
    ''' </summary>
    Public Function MinMax(ByRef X As Double, ByRef Y As Double, ByRef A As Coord3, ByRef b As Coord3, ByRef C As Coord3) As Boolean
        Dim min_x, min_y, max_x, max_y As Double
        min_x = Math.Min(A.X4, Math.Min(b.X4, C.X4))
        min_y = Math.Min(A.Y4, Math.Min(b.Y4, C.Y4))
        max_x = Math.Max(A.X4, Math.Max(b.X4, C.X4))
        max_y = Math.Max(A.Y4, Math.Max(b.Y4, C.Y4))
        MinMax = (X >= min_x) And (X <= max_x) And (Y >= min_y) And (Y <= max_y)
    End Function

    Public Function Distance(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double) As Double
        Distance = Math.Sqrt(Math.Pow((x1 - x2), 2) + Math.Pow((y1 - y2), 2))
    End Function

    ''' <summary>
    ''' Returns the foot of the perpendicular from (xp,yp) onto the infinite line through the two
    ''' points, which may fall outside the segment. It uses distances found by Pythagoras rather
    ''' than a dot product.
    ''' </summary>
    Private Function CalcPerpend(ByRef Xm1 As Double, ByRef Ym1 As Double, ByRef xm2 As Double, ByRef ym2 As Double, ByRef xp As Double, ByRef yp As Double) As Coord3
        ' A zero-length segment or zero distance exits early, and any exception is swallowed. In
        ' both cases the result is a default Coord3 at (0,0).
        Try
            Dim X As Double
            Dim Y As Double
            Dim x1 As Double
            Dim Y1 As Double
            Dim x2 As Double
            Dim Y2 As Double
            Dim xp1 As Double
            Dim YP1 As Double

            x1 = Xm1
            Y1 = Ym1
            x2 = xm2
            Y2 = ym2
            xp1 = xp
            YP1 = yp

            Dim myxm1 As Double
            Dim myym1 As Double
            Dim myxm2 As Double
            Dim myym2 As Double
            Dim myxp As Double
            Dim myyp As Double

            Dim l12 As Double
            Dim l1p As Double
            Dim alpha As Double

            Dim LunghezzaP1P2 As Double
            Dim LunghezzaP1PT As Double
            Dim AltezzaTriangolo As Double
            Dim LunghezzaTP As Double
            Dim LunghezzaTP0 As Double
            myxp = xp1
            myyp = YP1
            myxm2 = x2
            myym2 = Y2

            myxm1 = x1
            myym1 = Y1

            Dim t2 As Double
            Dim t3 As Double
            t2 = myxm2 - myxm1
            t3 = myym2 - myym1

            LunghezzaP1P2 = (((myxm1 - myxm2) ^ 2 + (myym1 - myym2) ^ 2) ^ 0.5)
            If LunghezzaP1P2 = 0 Then
                Exit Function
            End If

            If t3 = 0 Then
                alpha = 200 - 100 * Math.Sign(t2)
            ElseIf t2 = 0 Then
                alpha = 100 - 100 * Math.Sign(t3)
            Else
                alpha = Math.Atan(t2 / t3)
                If alpha > 0 Then
                    alpha = alpha + Pi * 0.5 - Pi * 0.5 * Math.Sign(t2)
                Else
                    alpha = alpha + Pi * 1.5 - Pi * 0.5 * Math.Sign(t2)
                End If
            End If

            'Lunghezza T-P asse P1P2
            LunghezzaP1PT = Math.Abs((Y1 * (x2 - xp1) + Y2 * (xp1 - x1) + YP1 * (x1 - x2)) / LunghezzaP1P2)

            l1p = LunghezzaP1P2

            ' LunghezzaP1PT is the perpendicular distance from P to the line: the cross product
            ' over the base length. Below 0.01, P is taken as already on the line and returned as
            ' its own foot.
            If LunghezzaP1PT < 0.01 Then
                X = myxp
                Y = myyp
            Else
                ' P takes the place of the second end, so l12 becomes |P1P|.
                myxm2 = myxp
                myym2 = myyp
                t2 = myxm2 - myxm1
                t3 = myym2 - myym1
                l12 = (((myxm1 - myxm2) ^ 2 + (myym1 - myym2) ^ 2) ^ 0.5)
                If l12 = 0 Then
                    Exit Function
                End If
                If t3 = 0 Then
                    alpha = 200 - 100 * Math.Sign(t2)
                ElseIf t2 = 0 Then
                    alpha = 100 - 100 * Math.Sign(t3)
                Else
                    alpha = Math.Atan(t2 / t3)
                    If alpha > 0 Then
                        alpha = alpha + Pi * 0.5 - Pi * 0.5 * Math.Sign(t2)
                    Else
                        alpha = alpha + Pi * 1.5 - Pi * 0.5 * Math.Sign(t2)
                    End If
                End If

                ' By Pythagoras on |P1P| and the perpendicular distance, this is the distance
                ' along the line from P1 to the foot. Below 0.01, the foot is P1.
                LunghezzaTP = (Math.Pow(l12, 2) - Math.Pow(LunghezzaP1PT, 2)) ^ 0.5
                AltezzaTriangolo = LunghezzaTP
                If AltezzaTriangolo < 0.01 Then
                    X = x1
                    Y = Y1
                Else
                    ' The same is repeated from P2 to get LunghezzaTP0, the distance from P2 to
                    ' the foot.
                    myxm1 = x2
                    myym1 = Y2
                    t2 = myxm2 - myxm1
                    t3 = myym2 - myym1
                    l12 = (((myxm1 - myxm2) ^ 2 + (myym1 - myym2) ^ 2) ^ 0.5)
                    If l12 = 0 Then
                        Exit Function
                    End If
                    If t3 = 0 Then
                        alpha = 200 - 100 * Math.Sign(t2)
                    ElseIf t2 = 0 Then
                        alpha = 100 - 100 * Math.Sign(t3)
                    Else
                        alpha = Math.Atan(t2 / t3)
                        If alpha > 0 Then
                            alpha = alpha + Pi * 0.5 - Pi * 0.5 * Math.Sign(t2)
                        Else
                            alpha = alpha + Pi * 1.5 - Pi * 0.5 * Math.Sign(t2)
                        End If
                    End If

                    LunghezzaTP0 = (Math.Pow(l12, 2) - Math.Pow(LunghezzaP1PT, 2)) ^ 0.5

                    If LunghezzaTP0 < 0.01 Then
                        X = x2
                        Y = Y2
                    ElseIf ((l1p > LunghezzaTP) And (l1p > LunghezzaTP0)) Then
                        X = x1 + LunghezzaTP / l1p * (x2 - x1)
                        Y = Y1 + LunghezzaTP / l1p * (Y2 - Y1)
                    Else
                        ' Outside the segment, TP−TP0 is +length beyond P2 and −length behind P1,
                        ' so one formula places the foot on the correct side.
                        X = x1 + (x2 - x1) * LunghezzaTP / (LunghezzaTP - LunghezzaTP0)
                        Y = Y1 + (Y2 - Y1) * LunghezzaTP / (LunghezzaTP - LunghezzaTP0)
                    End If
                End If
            End If
            CalcPerpend.X4 = X
            CalcPerpend.Y4 = Y
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Operatore 1 moves p2 along p1→p2 so that it ends lLen+rLen from p1. Operatore 2 moves p1
    ''' backward the same way with p2 fixed. A negative rLen shortens the segment, and an rLen of 0
    ''' leaves both points as they were. In this module, only CircleInTriangle calls it, always with
    ''' Operatore 1.
    ''' </summary>
    Private Sub RedimLine(ByRef p1 As Coord3, ByRef p2 As Coord3, ByRef rLen As Double, ByRef Operatore As Short)
        Dim Step_x, Step_y, Step_ As Double
        Dim lLen As Double
        Dim d As Double
        lLen = Distance(p1.X4, p1.Y4, p2.X4, p2.Y4)
        ' Coincident points have no direction, so both are left unchanged.
        If lLen <= 0 Then Exit Sub
        Coefficente_Angolare(p1.X4, p1.Y4, p2.X4, p2.Y4, Step_x, Step_y, Step_)
        Select Case Operatore
            Case 0
                d = rLen - lLen
                If d Then Step_ += Step_ / lLen / d
                p2.X4 = p1.X4 + Step_x * Step_
                p2.Y4 = p1.Y4 + Step_y * Step_
            Case 1
                ' Step_x·Step_ equals dx exactly, so scaling Step_ by (lLen+rLen)/lLen scales the
                ' whole offset. For (0,0)→(3,0) with rLen 1, p2 goes to (4,0).
                If rLen Then Step_ *= (lLen + rLen) / lLen
                p2.X4 = p1.X4 + Step_x * Step_
                p2.Y4 = p1.Y4 + Step_y * Step_
            Case 2
                If rLen Then Step_ *= (lLen + rLen) / lLen
                p1.X4 = p2.X4 - Step_x * Step_
                p1.Y4 = p2.Y4 - Step_y * Step_
        End Select
    End Sub

    ''' <summary>
    ''' Splits the offset into a step count and per-step increments whose product is the full
    ''' offset. For (0,0)→(3,4), Step_ is 5 and the increments are 0.6 and 0.8.
    ''' </summary>
    Private Sub Coefficente_Angolare(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef Step_x As Double, ByRef Step_y As Double, ByRef Step_ As Double)
        Dim dx, dy, stepx_, stepy_ As Double
        dx = x2 - x1
        dy = y2 - y1
        stepx_ = Math.Abs(dx)
        stepy_ = Math.Abs(dy)
        Dim loop_value As Double
        If stepx_ > stepy_ Then loop_value = stepx_ Else loop_value = stepy_
        ' The +1 keeps Step_ nonzero, so the divisions below cannot divide by zero even for
        ' coincident points.
        Step_ = loop_value + 1
        Step_x = dx / Step_
        Step_y = dy / Step_
    End Sub

    ''' <summary>
    ''' Intersects the two infinite lines through the point pairs. It returns True only for parallel
    ''' lines, and then XI and YI are left untouched. On False they hold the crossing.
    ''' </summary>
    Private Function LINE_INTERSECTION(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef x3 As Double, ByRef y3 As Double, ByRef x4 As Double, ByRef y4 As Double, ByRef XI As Double, ByRef YI As Double) As Boolean

        Dim m1, m2, q1, q2 As Double
        Dim parallel_lines As Boolean

        ' Vertical lines have no slope, so the crossing X is taken from the vertical line and Y
        ' from the other line's equation.
        If x1 = x2 Then
            If x3 = x4 Then
                parallel_lines = True
            Else
                XI = x1
                YI = (y4 - y3) * (XI - x3) / (x4 - x3) + y3
            End If
        ElseIf x3 = x4 Then
            XI = x3
            YI = (y2 - y1) * (XI - x1) / (x2 - x1) + y1
        Else
            m1 = (y2 - y1) / (x2 - x1)
            q1 = y1 - (x1 * m1)
            m2 = (y4 - y3) / (x4 - x3)
            q2 = y3 - (x3 * m2)
            ' Slopes are compared exactly, so nearly parallel lines give a far-off crossing rather
            ' than True.
            If m1 = m2 Then
                parallel_lines = True
            Else
                XI = (q2 - q1) / (m1 - m2)
                YI = (XI * m1) + q1
            End If
        End If

        LINE_INTERSECTION = parallel_lines
    End Function

    ''' <summary>
    ''' punti is read from index 1 to napex. Location is set to 0 for fewer than 3 vertices. It
    ''' is 2 when the point matches a vertex within mZero, and 3 when it lies between two
    ''' consecutive vertices. It is 1 when the summed turning angle is near zero (outside) and 4
    ''' when its size exceeds Pi (inside). Otherwise it is left unchanged.
    ''' </summary>
    Public Sub Inside(ByRef punti() As XY, ByRef napex As Integer, ByRef xpt As Double, ByRef ypt As Double, ByRef Location As Short)
        Dim minlocref As Double
        Dim A As Double
        Dim b As Double
        Dim cos_ As Double
        Dim sin_ As Double
        Dim i As Integer

        If napex < 3 Then
            Location = 0
            Exit Sub
        End If
        ' The vertex test runs first, so a point on a vertex reports 2 before any angle work.
        For i = 1 To napex
            If (Math.Abs(xpt - punti(i).X) < mZero) And (Math.Abs(ypt - punti(i).Y) < mZero) Then
                Location = 2
                Exit Sub
            End If
        Next i
        'minimum angle test if location is to be tested
        minlocref = 0
        ' Pairs run from i to i+1 up to napex, with no pair from punti(napex) back to punti(1).
        ' The closing edge counts only if the array repeats the first vertex at the end.
        For i = 1 To napex - 1
            A = atan2(punti(i).Y - ypt, punti(i).X - xpt)
            ' These are the coordinates of vertex i+1 in a frame rotated so that vertex i lies on
            ' the positive x axis. b is therefore the signed angle the edge subtends at the point.
            cos_ = (punti(i + 1).X - xpt) * Math.Cos(A) + (punti(i + 1).Y - ypt) * Math.Sin(A)
            sin_ = (punti(i + 1).Y - ypt) * Math.Cos(A) - (punti(i + 1).X - xpt) * Math.Sin(A)
            b = atan2(sin_, cos_)
            ' An angle of Pi means the two vertices lie on opposite sides of the point, so the
            ' point sits on that edge.
            If Math.Abs(b - Pi) < mZero Then
                Location = 3
                Exit Sub
            End If
            minlocref += b
        Next i
        ' Around a closed ring, the summed angles total about ±2Pi when the point is inside and
        ' about 0 when it is outside.
        If Math.Abs(minlocref) < mZero Then
            Location = 1
        ElseIf Math.Abs(minlocref) > Pi Then
            Location = 4
        End If
    End Sub

    ''' <summary>
    ''' The result is in (-Pi, Pi], with the arguments in Y, X order, and is returned as Single. The
    ''' origin gives 0. For example, Y=1 and X=-1 give Atan(-1)+Pi = 3Pi/4.
    ''' </summary>
    Public Function atan2(ByRef Y As Double, ByRef X As Double) As Single
        If X = 0 Then
            If Y > 0 Then
                atan2 = Pi / 2
            ElseIf Y < 0 Then
                atan2 = -Pi / 2
            Else
                atan2 = 0
            End If
        ElseIf Y = 0 Then
            If X < 0 Then
                atan2 = Pi
            Else
                atan2 = 0
            End If
        ElseIf X < 0 Then
            If Y > 0 Then
                atan2 = Math.Atan(Y / X) + Pi
            Else
                atan2 = Math.Atan(Y / X) - Pi
            End If
        Else
            atan2 = Math.Atan(Y / X)
        End If
    End Function

    ''' <summary>
    ''' Returns an empty, inverted box. T, Label and GridIndex stay at their defaults.
    ''' </summary>
    Public Function InitBox3D() As Box3
        InitBox3D.Min.X4 = LargeValue
        InitBox3D.Min.Y4 = LargeValue
        InitBox3D.Min.Z = LargeValue
        InitBox3D.Max.X4 = -LargeValue
        InitBox3D.Max.Y4 = -LargeValue
        InitBox3D.Max.Z = -LargeValue
    End Function

    ''' <summary>
    ''' Widens the box on X, Y and Z to include P. After the first point from InitBox3D, Min and Max
    ''' both equal that point.
    ''' </summary>
    Public Sub AssignBox3D(ByRef b As Box3, ByRef P As Coord3)
        With b
            .Min.X4 = Math.Min(.Min.X4, P.X4)
            .Min.Y4 = Math.Min(.Min.Y4, P.Y4)
            .Min.Z = Math.Min(.Min.Z, P.Z)
            .Max.X4 = Math.Max(.Max.X4, P.X4)
            .Max.Y4 = Math.Max(.Max.Y4, P.Y4)
            .Max.Z = Math.Max(.Max.Z, P.Z)
        End With
    End Sub

End Module
