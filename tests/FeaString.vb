''' <summary>
''' A string of ten 30 ft tubes in a hole that builds from 0 to 30 degrees, set up with
''' FEACalc.SetupFEA and solved with CalcFEA as a caller does.
''' </summary>
Friend Class FeaString
    Public Const NElem As Integer = 10
    Public Const NNodes As Integer = NElem + 1
    Public Fea As New FEACalc
    ''' <summary>
    ''' RealVars and IntVars go to CalcFEA whole, and a few entries also go singly to SetupFEA, so
    ''' tests set those before Setup.
    ''' </summary>
    Public RealVars(11) As Double
    Public IntVars(12) As Integer
    Public E(NElem - 1), L(NElem - 1), Wb(NElem - 1), Mass(NElem - 1), BSRF(NElem - 1), OD(NElem - 1), ID(NElem - 1) As Double
    Public Sy(NElem - 1), RotInertia(NElem - 1), A(NElem - 1), AShear(NElem - 1), I(NElem - 1), J(NElem - 1), G(NElem - 1) As Double
    Public HingeMom(NElem - 1), YieldFor(NElem - 1), RPM(NElem - 1), HBL(NElem - 1), SSBL(NElem - 1), BendAngle(NElem - 1), BendDirection(NElem - 1) As Double
    Public ODGeom(NElem - 1, 1), Depth(NNodes - 1, 1), Weight(NNodes - 1), MuFactAx(NNodes - 1), MuFactTan(NNodes - 1), AddWCF(NNodes - 1) As Double
    Public FixDOF(5, NNodes - 1), RlApplied(5, NNodes - 1), Damping(3, NNodes - 1) As Double
    Public KJindex(0), KJxref(NElem - 1), CLindex(0), CLxref(NElem - 1) As Integer
    Public KJMaxAngle(0), KJBendAngle(0), CLarmwidth(0) As Double
    Public CLoffset(0), CLnumarms(0), CLtype(0) As Integer
    Public CLRFvsRP(4, 1, 0), CLcurve(9, 2, 0) As Double
    Public Dt As Double
    ' Depth (ft), hole ID (in), friction, inclination Theta (deg), azimuth Gamma (deg)
    Public HoleData(,) As Double = {{1000, 8.5, 0.3, 0, 0}, {1150, 8.5, 0.3, 15, 0}, {1300, 8.5, 0.3, 30, 0}}
    ''' <summary>
    ''' These output arrays start as Nothing and are assigned by CalcFEA; after an unsecured solve
    ''' Fx stays Nothing.
    ''' </summary>
    Public BHARadius(), RC(), KYZL(), KYZinc(), Utotal(), WCF(), RDL() As Double
    Public Rloc(,), Uloc(,,), Fx(,) As Double

    ''' <summary>
    ''' Secure defaults to 1, and a test passes 0 to get the solve that leaves 999 in IntVars(5).
    ''' </summary>
    Public Sub New(Optional ByVal Secure As Integer = 1)
        Dim k As Integer
        Fea.Secure(Secure)
        For k = 0 To NElem - 1
            ' L is in inches, so each tube is 30 ft, and ODGeom starts equal to the 5 in OD in
            ' both columns.
            E(k) = 30000000.0 : L(k) = 360 : OD(k) = 5 : ID(k) = 4.276 : Wb(k) = 1.6 : Mass(k) = 0.005 : Sy(k) = 120000
            ODGeom(k, 0) = 5 : ODGeom(k, 1) = 5
        Next
        For k = 0 To NNodes - 1
            MuFactAx(k) = 1 : MuFactTan(k) = 1
        Next
        For k = 0 To 5
            ' Only node 0 gets FixDOF entries, 1e9 for all six of them.
            FixDOF(k, 0) = 1000000000.0
        Next
        ' The top node starts at 1000 ft, the depth of the first hole row.
        Depth(0, 0) = 1000
        RealVars(1) = 1 : RealVars(4) = 0.01
        ' IntVars(10) = 3 matches the three rows of HoleData, and tests that swap in a two-row
        ' table change it to 2.
        IntVars(7) = 50 : IntVars(10) = 3
    End Sub

    Public Sub Setup()
        Fea.SetupFEA(NElem, E, L, Wb, Mass, BSRF, OD, ODGeom, ID, Sy, RotInertia, A, AShear, I, J, G, HingeMom, YieldFor,
                     Depth, Weight, IntVars(2), KJindex, KJxref, RealVars(8), IntVars(3), CLindex, CLxref)
    End Sub

    Public Sub Solve()
        Fea.CalcFEA(NElem, RealVars, IntVars, E, L, BSRF, ODGeom, MuFactAx, MuFactTan, BendAngle, BendDirection, Mass, A,
                    AShear, I, J, G, HingeMom, YieldFor, RotInertia, RPM, FixDOF, AddWCF, RlApplied, Depth, Weight,
                    BHARadius, RC, HBL, SSBL, KJxref, KJMaxAngle, KJBendAngle, HoleData, CLxref, CLoffset, CLnumarms,
                    CLtype, CLarmwidth, CLRFvsRP, CLcurve, Dt, Damping, Rloc, KYZL, KYZinc, Uloc, Utotal, WCF, RDL, Fx)
    End Sub
End Class
