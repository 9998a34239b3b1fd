''' <summary>
''' Builds a ten-element string with NewBend and configures it through SetFEAInfo, the hole table or
''' an initial shape, SetFOE and the curvature setters. It then runs Calculate and checks the
''' element arrays that Calculate fills. The handler NewBend attaches bumps Passes on every
''' ResCurvaturesUpdated event, and each solving test expects Passes to equal IterationCnt. The
''' hinge-moment and residual-curvature helpers are also checked on their own against hand-worked
''' values.
''' </summary>
Public Class CTBendFatigueTests
    Private Const NElem As Integer = 10
    Private ReadOnly Od As Double = 2.0, Id As Double = 1.75, Sy As Double = 80000, Pi As Double = 3000
    Private FixDOF(5, NElem) As Double
    Private Passes As Integer

    ' A coiled-tubing string of ten 1 ft elements with internal pressure, as the spreadsheet sets it up.
    Private Function NewBend() As CTBendFatigue
        ' L is in inches, and 12 per element gives the 1 ft elements, which is why Bottom(0) −
        ' Top(0) comes out as 1.0 below.
        Dim L(NElem - 1), ODs(NElem - 1), IDs(NElem - 1), Mass(NElem - 1), Wb(NElem - 1) As Double
        Dim E(NElem - 1), Sys(NElem - 1), Pis(NElem - 1), Po(NElem - 1) As Double
        Dim NodeDepth(,) As Double = Nothing
        For k = 0 To NElem - 1
            L(k) = 12 : ODs(k) = Od : IDs(k) = Id : Mass(k) = 0.16 : Wb(k) = 0.14 : E(k) = 30000000.0 : Sys(k) = Sy : Pis(k) = Pi
        Next
        For k = 0 To 5
            FixDOF(k, 0) = 1
        Next
        Dim Bend As New CTBendFatigue With {.RadiusOfReel_inch = 48}
        ' Counts every ResCurvaturesUpdated raised during Calculate into the Passes field.
        AddHandler Bend.ResCurvaturesUpdated, Sub() Passes += 1
        Bend.SetupFEA(NElem, L, ODs, IDs, Mass, Wb, E, Sys, Pis, Po, NodeDepth)
        Return Bend
    End Function

    <Fact>
    Public Sub Calculate_BendsOverReelFromHoleTable()
        Dim Bend = NewBend()
        Dim HoleData(,) As Double = {{0, 2.2, 0.3, 0, 0}, {5, 2.2, 0.3, 60, 0}, {10, 2.2, 0.3, 120, 0}}
        Dim ErrCode As Short
        ' The hinge moments read by Calculate are the ones from the pressure and then the end load.
        Assert.Equal(Bend.CalcHingeMoment(Od / 2, Id / 2, Sy, Pi) / 12, Bend.HingeMoment_ft_lb(0), 6)
        ' Straight tubing with no initial curvature keeps no residual curvature.
        Bend.SetIniCurvature(0)
        Assert.All(Bend.ResCurvature_per_ft, Sub(v) Assert.Equal(0.0, v))
        Bend.SetFEAInfo(0, 0.01, 1000, 50, 3, FixDOF)
        Bend.SetHoleData(3, HoleData)
        Bend.SetFOE(-2000)
        Bend.SetIniCurvature(0)

        Assert.True(Bend.Calculate(0.1, 20, ErrCode))
        Assert.Equal(0S, ErrCode)
        Assert.Equal(Bend.IterationCnt, Passes)
        Assert.True(Bend.UpdateVal <= 0.1)
        ' The hinge moment for the same pressure and the −2000 end load given to SetFOE, scaled by
        ' 1/12 like the pressure-only value checked first.
        Dim Mh = Bend.CalcHingeMoment(Od / 2, Id / 2, Sy, Pi, 0, -2000) / 12
        For Each Values In {Bend.Top, Bend.Bottom, Bend.TopTheta, Bend.BottomTheta, Bend.CurCurvature_per_ft, Bend.Moment_ft_lb,
                            Bend.HingeMoment_ft_lb, Bend.ResCurvature_per_ft, Bend.ElasticCurvatureRange, Bend.BottomFx}
            Assert.Equal(NElem, Values.Length)
            Assert.All(Values, Sub(v) Assert.False(Double.IsNaN(v) OrElse Double.IsInfinity(v)))
        Next
        For k = 0 To NElem - 1
            Assert.Equal(Mh, Bend.HingeMoment_ft_lb(k), 6)
            ' The reel caps curvature: 1/48 per inch is 12/48 = 0.25 per foot, plus a tiny
            ' rounding margin.
            Assert.True(Bend.CurCurvature_per_ft(k) <= 12 / 48 + 0.000000001)
            Assert.True(Math.Abs(Bend.Moment_ft_lb(k)) <= Mh + 0.000001)
        Next
        Assert.Equal(1.0, Bend.Bottom(0) - Bend.Top(0), 9)
    End Sub

    <Fact>
    Public Sub Calculate_WithoutCenterlineOrHoleTable_StopsAtSolverLimit()
        Dim Bend = NewBend()
        Dim ErrCode As Short
        ' With neither a hole table nor an initial shape, and 0 and 5 where the other tests pass
        ' 1000 and 50, Calculate returns False and sets ErrCode to 1.
        Bend.SetFEAInfo(0, 0.01, 0, 5, 0, FixDOF)
        Assert.False(Bend.Calculate(0.1, 20, ErrCode))
        Assert.Equal(1S, ErrCode)
    End Sub

    <Fact>
    Public Sub Calculate_FromGivenShapeAndResidualCurvature()
        Dim Bend = NewBend()
        Dim ResC(NElem - 1) As Double
        For k = 0 To NElem - 1
            ResC(k) = 0.01
        Next
        Bend.SetFEAInfo(0, 0.01, 1000, 50, 0, FixDOF)
        Bend.SetInitialShape({0, 10}, {0, 60}, {0, 0})
        ' The shape is interpolated along depth: element 1's top sits at 1 ft, a tenth of the way
        ' to 10 ft, so its angle is 60 × 0.1 = 6 degrees.
        Assert.Equal(6.0, Bend.TopTheta(1), 9)
        Bend.SetResCurvature(ResC)
        Assert.True(Bend.Calculate(0.1, 20))
        Assert.Equal(Bend.IterationCnt, Passes)
        Assert.All(Bend.ResCurvature_per_ft, Sub(v) Assert.False(Double.IsNaN(v)))
    End Sub

    <Fact>
    Public Sub HingeMoment_FallsWithPressureAndTorque()
        Dim Plain = HingeMoment.CalcHingeMom(1, 0.875, 80000)
        ' This is the plastic moment of a tube, 4/3·Sy·(ro³ − ri³): 1 − 0.875³ = 0.33008, and
        ' times 80000 times 4/3 that is about 35208.
        Assert.Equal(4 / 3 * 80000 * (1 - 0.875 ^ 3), Plain, 1)
        Assert.Equal(Plain, New CTBendFatigue().CalcHingeMoment(1, 0.875, 80000), 9)
        Assert.True(HingeMoment.CalcHingeMom(1, 0.875, 80000, 3000) < Plain)
        Assert.True(HingeMoment.CalcHingeMom(1, 0.875, 80000, 0, 0, 0, 20000) < Plain)
    End Sub

    <Fact>
    Public Sub HingeMoment_UnderAxialForce()
        ' 100000 is above the full-section yield load, 80000 × π × (1 − 0.875²) ≈ 58900, and the
        ' moment comes back below 1.
        Assert.True(Math.Abs(HingeMoment.CalcHingeMom(1, 0.875, 80000, 0, 0, 100000)) < 1)
        Assert.InRange(HingeMoment.CalcHingeMom(1, 0.875, 80000, 0, 0, 20000), 30316, 30336)
    End Sub

    <Fact>
    Public Sub CalcResCurvature_ClipsToHingeMoment()
        Dim Bend As New CTBendFatigue
        Dim M As Double = 1500
        ' All three cases fit one rule: M less the residual curvature times the stiffness is
        ' clipped to the hinge moment, and the excess over stiffness is added to the curvature.
        ' Here 1500 clips to 1000, adding 500 / 1e6 = 0.0005.
        Assert.Equal(0.0005, Bend.CalcResCurvature(0, 1000000.0, 1000, M), 12)
        Assert.Equal(1000.0, M)
        M = -1500
        ' −1500 − 0.001 × 1e6 = −2500 clips to −1000, so the result is 0.001 − 1500 / 1e6 =
        ' −0.0005.
        Assert.Equal(-0.0005, Bend.CalcResCurvature(0.001, 1000000.0, 1000, M), 12)
        Assert.Equal(-1000.0, M)
        M = 800
        ' 800 − 0.0001 × 1e6 = 700 stays within 1000, so the curvature is unchanged and only M
        ' drops.
        Assert.Equal(0.0001, Bend.CalcResCurvature(0.0001, 1000000.0, 1000, M), 12)
        Assert.Equal(700.0, M)
    End Sub
End Class
