''' <summary>
''' Stores quads as four X/Y/Z corners each in a 1-based array and keeps a bounding box, Bx, that is
''' widened by every corner added. AddQuad grows the array by exactly one slot per call, copying the
''' existing quads each time. GetQuad reads one quad back by its index.
''' </summary>
<System.Runtime.InteropServices.ProgId("QuadMesh_NET.QuadMesh")> _
Public Class QuadMesh
  Public Model As Triangulator.cEnumModel
  Public QuadCount As Integer

  Private Quads() As rQuad
  Private Bx As Box3

  Public Sub AddQuad(ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double,
                     ByRef x2 As Double, ByRef y2 As Double, ByRef z2 As Double,
                     ByRef x3 As Double, ByRef y3 As Double, ByRef z3 As Double,
                     ByRef x4 As Double, ByRef y4 As Double, ByRef z4 As Double)
    'Adds the 4 points of a standard quad
    QuadCount += 1
    ' Preserve keeps the earlier quads; Quads(0) is never filled, so valid indices run from 1 to
    ' QuadCount.
    ReDim Preserve Quads(QuadCount)
    With Quads(QuadCount)
      .Corner1.X4 = x1 : .Corner1.Y4 = y1 : .Corner1.Z = z1
      .Corner2.X4 = x2 : .Corner2.Y4 = y2 : .Corner2.Z = z2
      .Corner3.X4 = x3 : .Corner3.Y4 = y3 : .Corner3.Z = z3
      .Corner4.X4 = x4 : .Corner4.Y4 = y4 : .Corner4.Z = z4
      ' All four corners feed Bx, so the box covers every quad added so far.
      AssignBox3D(Bx, .Corner1)
      AssignBox3D(Bx, .Corner2)
      AssignBox3D(Bx, .Corner3)
      AssignBox3D(Bx, .Corner4)
    End With
  End Sub

  Public Sub GetQuad(ByRef idx As Integer, ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double,
                    ByRef x2 As Double, ByRef y2 As Double, ByRef z2 As Double,
                    ByRef x3 As Double, ByRef y3 As Double, ByRef z3 As Double,
                    ByRef x4 As Double, ByRef y4 As Double, ByRef z4 As Double)
    'Serial return of the 4 points of a quad
    If (idx = 0) Or (idx > QuadCount) Then Exit Sub
    ' This is reached only for idx in 1..QuadCount; any other idx leaves the outputs untouched.
    With Quads(idx)
      x1 = .Corner1.X4 : y1 = .Corner1.Y4 : z1 = .Corner1.Z
      x2 = .Corner2.X4 : y2 = .Corner2.Y4 : z2 = .Corner2.Z
      x3 = .Corner3.X4 : y3 = .Corner3.Y4 : z3 = .Corner3.Z
      x4 = .Corner4.X4 : y4 = .Corner4.Y4 : z4 = .Corner4.Z
    End With
  End Sub

  Private Sub Initialize()
    ' Bx starts from InitBox3D so that the first AddQuad has a box to widen.
    Bx = InitBox3D()
  End Sub

  Public Sub New()
    Initialize()
  End Sub
End Class
