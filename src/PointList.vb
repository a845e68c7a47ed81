''' <summary>
''' Holds a growable, 1-based list of X/Y/Z/T vertices and keeps a running 3D bounding box, Bx, that
''' is widened as each vertex is added. AddVertex appends a vertex and widens Bx, while GetPoint and
''' GetExtents read the data back. GetConvexHull walks the stored vertices with a gift-wrapping
''' search and returns a new PointList whose Model is csHull. Slot 0 of Vert is never filled, so
''' valid indices run from 1 to Count.
''' </summary>
<System.Runtime.InteropServices.ProgId("PointList_NET.PointList")> _
Public Class PointList
  Implements IDisposable
  'Class Type X/Y/Z/T
  'Point list is used primarily as interchange type for trianguation

  Public Model As Triangulator.cEnumModel
  Public Elevation As Double
  Public Count As Integer
  ''' <summary>
  ''' Initial capacity, which doubles whenever Count outgrows it; for example, the 151st vertex
  ''' raises it from 150 to 300.
  ''' </summary>
  Private MaxCount As Integer = 150
  Public LastErrorCode As Triangulator.cExitCodes
  ''' <summary>
  ''' Field initializers run in declaration order, so MaxCount is already 150 when this array is
  ''' sized.
  ''' </summary>
  Private Vert(MaxCount) As Coord3
  Private Bx As Box3
  Private ncpr As Integer

  Public GUID As String   'String "Key" CLSID

  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Private Sub DisposeObjects()
    Erase Vert
  End Sub

  Protected Overridable Sub Dispose(disposing As Boolean)
    ' The disposedValue flag makes a repeated Dispose call skip erasing the array again.
    If Me.disposedValue = False Then
      DisposeObjects()
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  Public Function GetConvexHull() As PointList
    Dim aConvexHull As PointList = Nothing
    'Returns a point list of Convex Hull, closed
    If Count = 0 Then Return aConvexHull
    Dim a As Double, b As Double, j As Integer, idx As Integer,
        Angle As Double, Quad As Boolean, NextIdx As Integer,
        FirstIdx As Integer, CurrentIdx As Integer, s() As Integer, ns As Integer,
        iRtn As Integer
    Dim MinAngle As Double, aHull As New PointList
    Quad = False
    ' The walk starts at the smallest-X vertex, and idx tracks the largest-X vertex, where the
    ' walk switches sides; the strict comparisons keep the earliest index on ties.
    FirstIdx = 1    ' Starting point
    idx = FirstIdx
    For j = 2 To Count
      If Vert(j).X4 > Vert(idx).X4 Then idx = j
      If Vert(j).X4 < Vert(FirstIdx).X4 Then FirstIdx = j
    Next
    CurrentIdx = FirstIdx
    ReDim s(1)
    s(1) = FirstIdx
    Do
      ' 100 is above any real bearing (under 2π), so a coincident point tagged 999 can never be
      ' chosen.
      MinAngle = 100.0#
      For j = 1 To Count
        If j <> CurrentIdx Then
          a = Vert(j).X4 - Vert(CurrentIdx).X4
          b = Vert(j).Y4 - Vert(CurrentIdx).Y4
          If b = 0 Then
            If a > 0 Then Angle = Math.PI / 2
            If a < 0 Then Angle = Math.PI * 3 / 2
            If a = 0 Then Angle = 999#
          Else
            ' The angle is a bearing clockwise from +Y. From (0,0), the point (1,1) gives
            ' atan(1)=π/4, (1,0) gives π/2, and (0,-1) gives atan(0)+π=π.
            Angle = Math.Atan(a / b)
            If b < 0 Then Angle += Math.PI
            If Angle < 0 Then Angle += 2 * Math.PI
          End If
          ' After the walk reaches the largest-X vertex, bearings are turned by π, so the smallest
          ' one selects the next vertex on the return side.
          If Quad = True Then
            Angle = Angle + Math.PI
            If Angle >= 2 * Math.PI Then Angle = Angle - 2 * Math.PI
          End If
          If Angle < MinAngle Then
            MinAngle = Angle
            NextIdx = j
          End If
        End If
      Next j
      ' ns starts at 0, so the first step overwrites s(1); the kept sequence begins after the
      ' start vertex and ends when the walk returns to it.
      ns = ns + 1
      ' More steps than points means the walk never closed, so the code falls back to the bounding
      ' rectangle.
      If ns > Count Then GoTo errExit
      ReDim Preserve s(ns)
      s(ns) = NextIdx
      If NextIdx = FirstIdx Then Exit Do
      If NextIdx = idx Then Quad = True
      CurrentIdx = NextIdx
    Loop
    aHull.Model = Triangulator.cEnumModel.csHull
    For j = 1 To ns
      iRtn = s(j)
      aHull.AddVertex(Vert(iRtn).X4, Vert(iRtn).Y4, Vert(iRtn).Z, Vert(iRtn).T)
    Next j
    aConvexHull = aHull
    aHull = Nothing
    Return aConvexHull
errExit:       'Should never be at this point
    aHull.Model = Triangulator.cEnumModel.csHull
    ' The fallback outlines the corners of Bx in the order min/min, min/max, max/max, max/min, all
    ' at Bx.Min.Z.
    aHull.AddVertex(Bx.Min.X4, Bx.Min.Y4, Bx.Min.Z)
    aHull.AddVertex(Bx.Min.X4, Bx.Max.Y4, Bx.Min.Z)
    aHull.AddVertex(Bx.Max.X4, Bx.Max.Y4, Bx.Min.Z)
    aHull.AddVertex(Bx.Max.X4, Bx.Min.Y4, Bx.Min.Z)
    aConvexHull = aHull
    aHull = Nothing
    Return aConvexHull
  End Function

  Public Sub AddVertex(ByRef X As Double, ByRef Y As Double,
               ByRef z As Double, Optional ByRef t As Double = 0.0#)
    Try
      Count += 1
      If Count > MaxCount Then
        MaxCount *= 2
        ReDim Preserve Vert(MaxCount)
      End If
      Vert(Count).X4 = X
      Vert(Count).Y4 = Y
      Vert(Count).Z = z
      'Use t to assign node # if missing (typically is)
      If t <> 0.0# Then Vert(Count).T = t Else Vert(Count).T = Count
      AssignBox3D(Bx, Vert(Count))
    Catch
    End Try
  End Sub

  Public Sub GetExtents(ByRef xmin As Double, ByRef ymin As Double, ByRef zmin As Double,
                            ByRef xmax As Double, ByRef ymax As Double, ByRef zmax As Double)
    xmin = Bx.Min.X4 : ymin = Bx.Min.Y4 : zmin = Bx.Min.Z
    xmax = Bx.Max.X4 : ymax = Bx.Max.Y4 : zmax = Bx.Max.Z
  End Sub

  Public Sub GetPoint(ByRef idx As Integer, ByRef X As Double,
           ByRef Y As Double, ByRef z As Double, Optional ByRef t As Double = 0.0#)
    ' For idx 0 or past Count, the sub returns with the outputs left as they were.
    If (idx > Count) Or (idx = 0) Then Exit Sub
    X = Vert(idx).X4
    Y = Vert(idx).Y4
    z = Vert(idx).Z
    If IsNothing(t) = False Then t = Vert(idx).T
  End Sub

  Private Sub Initialize()
    Model = Triangulator.cEnumModel.tdPoint
    ' Bx starts from InitBox3D so that the first AddVertex has a box to widen.
    Bx = InitBox3D()
  End Sub

  Public Sub New()
    Initialize()
  End Sub
End Class
