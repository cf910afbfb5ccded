Namespace TORTERIOAcadConn

    ''' <summary>Curves as points, with their curved pieces cut into chords.</summary>
    Public Module TORTERIOCurveSegmented

        ''' <summary>
        ''' The points of the curve from start to end. Line ends and polyline vertices (at whole
        ''' parameters) are kept as they are; straight pieces give no more points, while arcs,
        ''' circles, ellipses, splines and bulge segments are halved until no chord lies further than
        ''' ChordTolerance from the curve.
        ''' A point within Tolerance of the one before it is left out.
        ''' </summary>
        Public Function CurveToPoints_SegArcsOnly(Curve As Curve, ChordTolerance As Double, Tolerance As Double) As Point3dCollection
            Dim Params As New List(Of Double) From {Curve.StartParam}
            If TypeOf Curve Is Line Then
                Params.Add(Curve.EndParam)
            ElseIf TypeOf Curve Is Polyline OrElse TypeOf Curve Is Polyline2d OrElse TypeOf Curve Is Polyline3d Then
                For i As Integer = CInt(Curve.StartParam) + 1 To CInt(Curve.EndParam)
                    Params.Add(i)
                Next
            Else
                ' Four pieces to start with, so that a closed curve's chord is never a single point.
                For i As Integer = 1 To 4
                    Params.Add(Curve.StartParam + (Curve.EndParam - Curve.StartParam) * i / 4)
                Next
            End If
            Dim Pnts As New Point3dCollection
            Pnts.Add(Curve.GetPointAtParameter(Params(0)))
            For i As Integer = 1 To Params.Count - 1
                addSegmentPoints(Curve, Params(i - 1), Params(i), ChordTolerance, Tolerance, Pnts)
            Next
            Return Pnts
        End Function

        Private Sub addSegmentPoints(Curve As Curve, Param1 As Double, Param2 As Double, ChordTolerance As Double, Tolerance As Double, Pnts As Point3dCollection)
            Dim P1 As Point3d = Curve.GetPointAtParameter(Param1)
            Dim P2 As Point3d = Curve.GetPointAtParameter(Param2)
            Dim ParamMid As Double = (Param1 + Param2) / 2
            Dim PMid As Point3d = Curve.GetPointAtParameter(ParamMid)
            Dim Chord As Vector3d = P2 - P1
            Dim Deviation As Double = If(Chord.Length > 0, (PMid - P1).CrossProduct(Chord).Length / Chord.Length, PMid.DistanceTo(P1))
            If Deviation > ChordTolerance AndAlso Param2 - Param1 > 0.000000001 Then
                addSegmentPoints(Curve, Param1, ParamMid, ChordTolerance, Tolerance, Pnts)
                addSegmentPoints(Curve, ParamMid, Param2, ChordTolerance, Tolerance, Pnts)
            ElseIf Pnts(Pnts.Count - 1).DistanceTo(P2) >= Tolerance Then
                Pnts.Add(P2)
            End If
        End Sub

    End Module

End Namespace
