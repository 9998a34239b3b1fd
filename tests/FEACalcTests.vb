''' <summary>
''' Drives FEACalc two ways: as whole solves through FeaString, which must run Setup before Solve,
''' and as direct calls to single routines with small hand-built arrays. The solve checks compare
''' outputs with values worked from the FeaString inputs (30 ft tubes, 1.6 weight per inch, an 8.5
''' in hole) and not with stored results. A zero left in IntVars(5) is what every successful solve
''' case expects.
''' </summary>
Public Class FEACalcTests
    Private Const DegToRad As Double = 0.0174532925199433

    Private Shared Function Solved(ByVal s As FeaString) As FeaString
        s.Setup()
        s.Solve()
        Return s
    End Function

    <Fact>
    Public Sub CalcFEA_StringInHole()
        Dim s = Solved(New FeaString)
        Assert.Equal(0, s.IntVars(5))
        ' The first node is at 1000 ft and each tube is 360 in, so the second node is at 1000 + 30
        ' = 1030 ft.
        Assert.Equal(1030.0, s.Depth(1, 0), 9)
        For k = 1 To FeaString.NNodes - 1
            Assert.True(s.Fx(0, k) < s.Fx(0, k - 1))
            ' Stretch accumulates downward: each node adds its own force times the element length,
            ' over A·E of the element above it.
            Assert.Equal(s.Fea.Stretch(k - 1) + s.Fx(0, k) * s.L(k - 1) / (s.A(k - 1) * s.E(k - 1)), s.Fea.Stretch(k), 9)
        Next
        ' The upper bound is the full string weight, 10 × 360 in × 1.6 = 5760.
        Assert.InRange(s.Fx(0, 0), 0, 5760)
        Assert.Equal(0.0, s.Fea.Stretch(0))
        Assert.True(s.WCF.Sum() > 0)
        ' 24/720 is 1/30: the node's contact force spread over the two half-tubes around it, 180 +
        ' 180 in = 30 ft.
        Assert.Equal(24 * s.WCF(5) / 720, s.Fea.WCFperFt(5), 9)
    End Sub

    <Fact>
    Public Sub CalcFEA_WithoutSecure_Answers999()
        Dim s = Solved(New FeaString(0))
        Assert.Equal(999, s.IntVars(5))
        Assert.Null(s.Fx)
    End Sub

    <Fact>
    Public Sub SetupFEA_ZeroOD_Throws()
        Dim s As New FeaString
        s.OD(3) = 0
        ' The exception comes from Setup alone, before any solve, when a single OD is zero.
        Assert.Throws(Of DivideByZeroException)(Sub() s.Setup())
    End Sub

    <Fact>
    Public Sub CalcFEA_KnuckleJointBendsToItsMaximumAngle()
        Dim s As New FeaString
        ' One knuckle joint at element 4 with a 2 degree limit; the solve bends it to about that
        ' limit and moves only that element's BSRF off 1.
        s.IntVars(2) = 1 : s.KJindex(0) = 4 : s.RealVars(8) = 0.01 : s.KJMaxAngle(0) = 2
        Solved(s)
        Assert.Equal(0, s.IntVars(5))
        Assert.InRange(s.KJBendAngle(0), 1.9, 2.1)
        Assert.InRange(s.BSRF(4), 0.01, 1)
        Assert.Equal(1.0, s.BSRF(3))
    End Sub

    <Fact>
    Public Sub CalcFEA_CentralizerSetsEffectiveOD()
        Dim s As New FeaString
        s.IntVars(3) = 1 : s.IntVars(9) = 1 : s.CLindex(0) = 5 : s.CLnumarms(0) = 4 : s.CLarmwidth(0) = 1
        s.CLRFvsRP(0, 0, 0) = 0.5 : s.CLRFvsRP(0, 1, 0) = 1000 : s.CLRFvsRP(1, 0, 0) = 1.5
        Solved(s)
        Assert.Equal(0, s.IntVars(5))
        Assert.Equal(8.5, s.Fea.CLHist(0))
        ' The centralized element's effective OD is the 8.5 in hole less twice the first curve
        ' point, while element 4 keeps its 5 in OD.
        Assert.Equal(2 * (8.5 / 2 - s.CLcurve(0, 0, 0)), s.ODGeom(5, 0), 9)
        Assert.Equal(5.0, s.ODGeom(4, 0))
    End Sub

    <Fact>
    Public Sub CalcFEA_DynamicStepKeepsGivenShape()
        Dim s As New FeaString
        s.IntVars(6) = 1 : s.Dt = 0.1
        Solved(s)
        Assert.Equal(0, s.IntVars(5))
        ' The hole table is not read in a time step: the string hangs straight, off the wall.
        Assert.InRange(s.Fx(0, 0), s.Weight.Sum() - s.Weight(0) - 1, s.Weight.Sum() - s.Weight(0))
        ' There is no wall contact anywhere, and the top load above lies within 1 of the total
        ' node weight less the top node's own share.
        Assert.Equal(0.0, s.WCF.Sum())
    End Sub

    <Fact>
    Public Sub CalcFEA_TortuosityAddsWallContact()
        ' Bottom load and tortuosity period: hanging in tension, and pushed into compression.
        For Each c In {New Double() {0, 10}, New Double() {-20000, 100}}
            Dim p As New FeaString
            p.RlApplied(0, 10) = c(0)
            Dim Plain = Solved(p).WCF.Sum()
            Dim s As New FeaString
            s.RlApplied(0, 10) = c(0)
            s.Fea.IncludeTortuosity = True
            ' One tortuosity entry spans 1000 to 1300 ft, the whole depth range of the hole table,
            ' with the period taken from the case.
            s.Fea.SetTortuosityInfo(1, {1000}, {1300}, {c(1)}, {2})
            Solved(s)
            Assert.Equal(0, s.IntVars(5))
            Assert.True(s.WCF.Sum() > Plain + 1000)
        Next
    End Sub

    <Fact>
    Public Sub CalcFEA_BuckledContactBelowHelicalLoad()
        Dim s As New FeaString
        s.HoleData = {{1000, 8.5, 0.3, 30, 0}, {1300, 8.5, 0.3, 30, 0}}
        ' IntVars(10) becomes 2 to go with the two-row hole table, just as the constructor pairs 3
        ' with three rows.
        s.IntVars(10) = 2 : s.IntVars(11) = 1 : s.RealVars(7) = 1000 : s.RlApplied(0, 10) = -60000
        s.Setup()
        ' Buckling loads are computed first because HBL and SSBL are inputs that Solve passes to
        ' CalcFEA.
        s.Fea.CalcBucklingForTube(FeaString.NElem, 2, New Integer(FeaString.NElem - 1) {}, s.L, s.E, s.I, s.HoleData,
                                  s.ODGeom, s.Wb, s.Depth, s.HBL, s.SSBL)
        s.Solve()
        Assert.Equal(-4, s.IntVars(11))
        For k = 0 To FeaString.NElem - 1
            Assert.True(s.Rloc(6, k) < s.HBL(k))
            ' Each element's buckled contact force is RC·F²/(4EI) times its length, where F is the
            ' axial load in Rloc(6, k).
            Assert.Equal(s.RC(k) * s.Rloc(6, k) ^ 2 / (4 * s.E(k) * s.I(k)) * s.L(k), s.Fea.BuckWCF(k), 6)
        Next
    End Sub

    <Fact>
    Public Sub HoleInfo_InterpolatesAndClamps()
        Dim f As New FEACalc
        Dim Hole(,) As Double = {{0, 8.5, 0.2, 0, 350}, {100, 8.5, 0.4, 10, 10}, {200, 6, 0.3, 20, 20}}
        Dim HoleID, Mu, Theta, Gamma, ThetaHT As Double
        ' 150 ft is halfway between the rows at 100 and 200, giving ID 7.25, friction 0.35 and 15
        ' for both angles; ThetaHT is the angle of a 2.5 in ID change over 100 ft.
        f.HoleInfo(3, 150.0, DegToRad, Hole, HoleID, Mu, Theta, Gamma, ThetaHT)
        Assert.Equal({7.25, 0.35, 15, 15}, {HoleID, Mu, Theta, Gamma})
        Assert.Equal(Math.Atan(2.5 / 12 / 100) / DegToRad, ThetaHT, 9)
        f.HoleInfo(3, 50.0, DegToRad, Hole, HoleID, Mu, Theta, Gamma, ThetaHT)
        ' Gamma interpolates across the wrap: 350 to 10 is taken as 350 to 370, and halfway is
        ' 360.
        Assert.Equal(360.0, Gamma, 9)
        ' Depths above the first row or below the last take that row's values unchanged.
        f.HoleInfo(3, -10.0, DegToRad, Hole, HoleID, Mu, Theta, Gamma, ThetaHT)
        Assert.Equal({8.5, 0.2, 0, 350}, {HoleID, Mu, Theta, Gamma})
        f.HoleInfo(3, 300.0, DegToRad, Hole, HoleID, Mu, Theta, Gamma, ThetaHT)
        Assert.Equal({6, 0.3, 20, 20}, {HoleID, Mu, Theta, Gamma})
        Dim Unsorted(,) As Double = {{100, 8.5, 0.2, 0, 0}, {50, 8.5, 0.4, 10, 10}}
        f.HoleInfo(2, 60.0, DegToRad, Unsorted, HoleID, Mu, Theta, Gamma, ThetaHT)
        Assert.Equal(120000.0, HoleID)
    End Sub

    <Fact>
    Public Sub BucklingLoad_Branches()
        Dim f As New FEACalc
        Dim it As Integer
        ' A and S are the parts of the helical load −√(8EI·W·sinθ/Dr) that each branch below
        ' builds on, with Dr as 1.75 in expressed in feet.
        Dim EI = 30000000.0 * 12 / 144, Dr = 1.75 / 12, W = 19.2, A = 8 * EI / Dr, S = Math.Sin(0.5)
        Assert.Equal(-Math.Sqrt(A * W * S), f.BucklingLoad(EI, Dr, 0.5, 0, 0, W, 0.1, 0.3, 0, 0, it), 6)
        ' A ninth argument of 1 multiplies the squared load by 1.3.
        Assert.Equal(-Math.Sqrt(A * W * S * 1.3), f.BucklingLoad(EI, Dr, 0.5, 0, 0, W, 0.1, 0.3, 1, 0, it), 6)
        ' A vertical hole takes the minimum load.
        Assert.Equal(-1.94 * (EI * W ^ 2) ^ (1 / 3), f.BucklingLoad(EI, Dr, 0.0, 0, 0, W, 0.1, 0.3, 0, 0, it), 6)
        Dim K1 = -0.5 * A * 0.001
        ' A nonzero fourth argument shifts the root by K1 = −0.5·A·0.001, and the load is the root
        ' of the resulting quadratic.
        Assert.Equal(K1 - Math.Sqrt(K1 ^ 2 + A * W * S), f.BucklingLoad(EI, Dr, 0.5, 0.001, 0, W, 0.1, 0.3, 0, 0, it), 6)
        Dim Az = A * 0.001 * S
        ' A nonzero fifth argument gives a quartic in the load, solved in closed form through Az =
        ' A·0.001·S.
        Assert.Equal(-Math.Sqrt(Az ^ 2 / 2 + Math.Sqrt(Az ^ 4 / 4 + (A * W * S) ^ 2)),
                     f.BucklingLoad(EI, Dr, 0.5, 0, 0.001, W, 0.1, 0.3, 0, 0, it), 6)
        Dim Load = f.BucklingLoad(EI, Dr, 0.5, 0.001, 0.001, W, 0.1, 0.3, 0, 0, it)
        Assert.True(it > 0)
        Dim Fixed = -Math.Sqrt(A * Math.Sqrt((Load * 0.001 * S) ^ 2 + (-Load * 0.001 + W * S) ^ 2))
        ' With both nonzero the routine iterates (it > 0), and the result satisfies the combined
        ' equation to within 0.2 percent.
        Assert.True(Math.Abs(Load - Fixed) < 0.002 * Math.Abs(Load))
    End Sub

    <Fact>
    Public Sub CalcBucklingForTube_HelicalAndSinusoidal()
        Dim s As New FeaString
        s.HoleData = {{1000, 8.5, 0.3, 30, 0}, {1300, 8.5, 0.3, 30, 0}}
        s.Setup()
        Dim TJ(FeaString.NElem - 1) As Integer
        TJ(9) = 1
        s.Fea.CalcBucklingForTube(FeaString.NElem, 2, TJ, s.L, s.E, s.I, s.HoleData, s.ODGeom, s.Wb, s.Depth, s.HBL, s.SSBL)
        ' Built by hand: 1.6 lb/in × 12 = 19.2 lb/ft, 30 degrees, radial clearance (8.5 − 5)/2 =
        ' 1.75 in, and the 1.3 factor that the second argument 2 selects.
        Dim Expected = -Math.Sqrt(8 * s.E(0) * s.I(0) / 144 * s.Wb(0) * 12 * Math.Sin(30 * DegToRad) / (1.75 / 12) * 1.3)
        Assert.Equal(Expected, s.HBL(0), 6)
        ' SSBL is HBL / √2, and the element flagged in TJ gets negative infinity.
        Assert.Equal(Expected / Math.Sqrt(2), s.SSBL(0), 6)
        Assert.Equal(Double.NegativeInfinity, s.HBL(9))
    End Sub

    <Fact>
    Public Sub CentralizerArmCalc_RevealCurve()
        Dim f As New FEACalc
        Dim RF(4, 1, 0), Curve(9, 2, 0) As Double
        RF(0, 0, 0) = 0.5 : RF(0, 1, 0) = 1000 : RF(1, 0, 0) = 1.0 : RF(1, 1, 0) = 600 : RF(2, 0, 0) = 1.5
        Dim nPts As Integer
        f.CentralizerArmCalc(0, 0, 0, 4, nPts, 1.0, 4.25, RF, Math.PI, Curve)
        ' Three force rows are filled, nPts comes back 3, and the curve starts at the 4.25 radius
        ' less the 1.5 of the last row.
        Assert.Equal(3, nPts)
        Assert.Equal(4.25 - 1.5, Curve(0, 0, 0), 9)
        For k = 1 To 9
            Assert.True(Curve(k, 0, 0) > Curve(k - 1, 0, 0))
        Next
        Assert.True(Curve(9, 1, 0) > Curve(0, 1, 0))
        Assert.Throws(Of DivideByZeroException)(Sub() f.CentralizerArmCalc(0, 0, 0, 0, nPts, 1.0, 4.25, RF, Math.PI, Curve))
    End Sub

    <Fact>
    Public Sub SoftStringTFM_FrictionFollowsAxialSpeed()
        Dim f As New FEACalc
        Dim Top As New List(Of Double)
        For Each Speed In {1.0, 0.0, -1.0}
            f.SetTheta({30, 30, 30, 30})
            f.SetGamma({0, 0, 0, 0})
            Dim RPM(2), ODGeom(2, 1), Radius(3), Applied(5, 3), HBL(2), RC(3), E(2), I(2), AddWCF(3) As Double
            Dim Fx(,) As Double = Nothing
            f.SoftStringTFM(4, {100, 200, 200, 100}, {0.3, 0.3, 0.3, 0.3}, {1, 1, 1, 1}, Speed, RPM, ODGeom, Radius, Applied,
                            False, 0, HBL, RC, E, I, {120, 120, 120}, AddWCF, Fx)
            ' The sign of FaWCF is opposite to the speed, and it is zero at rest, since
            ' Math.Sign(0) is 0.
            Assert.Equal(-Math.Sign(Speed), Math.Sign(f.FaWCF(1)))
            Top.Add(Fx(0, 0))
        Next
        ' 75 = 0.3 × sin 30° × 500, which is friction on 500 of the 600 node weight; one direction
        ' lowers the top load by that amount and the other raises it.
        Assert.Equal(Top(1) - 75, Top(0), 6)
        Assert.Equal(Top(1) + 75, Top(2), 6)
    End Sub

    <Fact>
    Public Sub GetVersion_GivesNumberAndDate()
        Dim Num As Integer, VerDate(2) As Integer
        Call New FEACalc().GetVersion(Num, VerDate)
        Assert.Equal(8, Num)
        Assert.Equal({2008, 8, 5}, VerDate)
    End Sub
End Class
