Option Compare Text
Option Explicit On

Imports FEAEngine.HingeMoment
Imports System.Runtime.InteropServices
Imports System.Math

''' <summary>
''' ComClass exposes this class to COM clients under the two GUIDs below. Registered clients bind to
''' these exact values, so they must stay fixed.
''' </summary>
<ComClass(CTBendFatigue.ClassID, CTBendFatigue.InterfaceID)> _
Public Class CTBendFatigue

#Region "Class Globals---------------------------------------------------"
    ''' <summary>
    ''' Keep these GUIDs constant. A new value makes this a different COM class and interface for
    ''' clients that are already registered.
    ''' </summary>
    Friend Const ClassID As String = "24607bda-4ce2-48f9-810a-ae76fc2954bf"
    Friend Const InterfaceID As String = "b4ac9a1c-6eaa-4eb2-b1ad-12a5cf295e9f"

    Public Event ResCurvaturesUpdated()

    Private myFEA As FEACalc                    'Class-level Object Variable
    Private mElemCnt As Integer                 'Number of pipe elements
    Private mNodeCnt As Integer                 'mElemCnt + 1
    Private mElemL() As Double                  'Length of the Nth elem
    Private mElemGeomOD(,) As Double            'OD (inch) of the Nth elem
    Private mElemOD() As Double                 'OD average for Nth element
    Private mElemID() As Double                 'Nominal element ID
    Private mElemMass() As Double               'Lbs. of pipe material per inch of pipe length [lb/in]
    Private mElemWb() As Double                 'Distributed weight due to bounoyancy
    Private mElemE() As Double                  'Line pipe elastic modulus for the Nth elem
    Private mElemSy() As Double                 'Line pipe Ultimate Yield Strength of the Nth elem
    Private mElemBSRF() As Double               'Buckling Safety Reduction Factor

    Private mElemMuAxFactor() As Double         'Axial Dynamic Friction factor "μ"
    Private mElemMuTanFactor() As Double        'Transverse Dynamic Friction factor "μ"
    Private mHoleDataCnt As Integer             'Size of the Hole Data table
    Private mHoleData(,) As Double              'Hole data table
    Private mElemTheta() As Double              'Element Theta (degrees)
    Private mElemGamma() As Double              'Element Gamma (degrees)
    Private mNodeTheta() As Double              'Theta at each node
    Private mNodeGamma() As Double              'Gamma at each node
    Private mPi() As Double                     'Internal Pres. (psi)
    Private mPo() As Double                     'External Pres. (psi)
    Private mFixDOF(,) As Double                'Fixed nodal DOF's (0 = Unknown, 1 = Fixed)
    Private mRealVars(11) As Double             'The real variables for in/out to solver1
    Private mIntVars(12) As Integer             'The int variables for in/out to solver1
    Private mRgApplied(,) As Double             '[6 x Node] array of applied external loading
    Private mRlApplied(,) As Double             '[6 x Node] array of distributed load to each node.  [0 to 5, 0]=[Fx, Fy to Mz]
    Private mReelR As Double                    'Radius of the vessel/reel in inch
    Private mIniC As Double                     'Initial Curvature.  0 = None prior to bending over reel
    Private mElemC() As Double                  'Curvature at the Nth elem
    Private mElemM() As Double                  'Internal Moment at the Nth elem
    Private mElemResC() As Double               'Residual Curvature (i.e. Curvature at the Nth elem w/o Moment Input to Elastic Modulus) from bending
    Private mElemMh() As Double                 'Hinge Moment at the Nth elem
    'The following are working arrarys passed to arrays expecting pointers
    Private tmpInt1(0) As Integer
    Private tmpInt2() As Integer
    Private tmpDbl1(0) As Double
    Private tmpDbl2() As Double
    Private tmpDbl3(4, 1, 0) As Double
    Private tmpDbl4(9, 2, 0) As Double

    Private mElemA() As Double                  'Cross sectional area of the Nth pipe member
    Private mElemI() As Double                  'Moment of Inertia of the Nth pipe member
    Private mElemAs() As Double                 'Effective Cross Sectional Area for Transverse Shear
    Private mElemG() As Double                  'Modulus of Rigidity
    Private mElemJ() As Double                  'Polar Moment of Inertia

    Private mElemYieldF() As Double             'Yield Factor for the Nth element

    Private mDepth(,) As Double                 'As Inverse of Stacking Rate: [, 0] = Node down to (-)(+)Reel Center.  [, 1] = Node down to Bottom
    Private mNodeDep() As Double                'As Inverse of Stacking Rate: Node down to (-)(+)Reel Center
    Private mNodeWt() As Double                 'Weight at each node
    Private mNodeFx() As Double                 'Applied Load at each node for the Tangential and Torsional, Mx, direction
    Private mIterCnt As Integer                 'Number of calc. iterations
    Private mUpdateVal As Double                'The difference, in radians, for the last iteration

    'Calculation constants
    Private Const DegToRad As Double = PI / 180     '.017453292519943295

#End Region    'Class Globals------------------------------------------------

    Public Sub New()
        myFEA = New FEACalc : myFEA.Secure(1)
        mRealVars(1) = 1    '1 = No stress intensification for bend stress.  2 = Yes for fatigue analysis
        mIntVars(12) = 1    '1 = Apply simplified fatigue analysis Von Mises Stress calculation.  0 = Original Stress functions
    End Sub

    'Object properties
    Public ReadOnly Property CalcEngine() As FEACalc
        Get
            Return myFEA
        End Get
    End Property
    Public Property RadiusOfReel_inch() As Double
        Get
            Return mReelR
        End Get
        Set(ByVal Value As Double)
            mReelR = Value
        End Set
    End Property

    'Methods to execute the Class---------------------------------------------
    Public Sub SetupFEA(ByRef nElem As Integer, ByRef L() As Double, ByRef OD() As Double, ByRef ID() As Double, _
                        ByRef Mass() As Double, ByRef Wb() As Double, ByRef E() As Double, _
                        ByRef Sy() As Double, ByRef Pi() As Double, ByRef Po() As Double, _
                        ByRef NodeDepth(,) As Double)
        Dim i As Integer

        myFEA.Secure(1)
        ' The incoming arrays are stored by reference, not copied. Later changes the caller makes
        ' to L, OD, ID and the others also change this object's inputs.
        mElemCnt = nElem
        mNodeCnt = mElemCnt + 1
        mElemL = L
        mElemOD = OD
        mElemID = ID
        mElemMass = Mass
        mElemWb = Wb
        mElemE = E
        mElemSy = Sy
        mPi = Pi
        mPo = Po
        ReDim mElemGeomOD(nElem - 1, 1)
        ReDim mElemMuAxFactor(mNodeCnt - 1)
        ReDim mElemMuTanFactor(mNodeCnt - 1)
        ReDim mElemBSRF(mElemCnt - 1)
        ReDim mElemTheta(mElemCnt - 1)
        ReDim mElemGamma(mElemCnt - 1)
        ReDim mNodeTheta(mNodeCnt - 1)
        ReDim mNodeGamma(mNodeCnt - 1)
        ReDim mElemA(mElemCnt - 1)
        ReDim mElemI(mElemCnt - 1)
        ReDim mElemAs(mElemCnt - 1)
        ReDim mElemG(mElemCnt - 1)
        ReDim mElemJ(mElemCnt - 1)
        ReDim mDepth(mNodeCnt - 1, 1)
        ReDim mNodeDep(mNodeCnt - 1)
        ReDim mNodeWt(mNodeCnt - 1)
        ReDim mNodeFx(mNodeCnt - 1)
        ' Sized by node count, unlike the other per-element arrays.
        ReDim mElemYieldF(mNodeCnt - 1)
        ' These ReDims discard any earlier FixDOF, RgApplied and RlApplied. Call SetFEAInfo,
        ' SetRgApplied and SetRlApplied after SetupFEA, or their arrays are lost.
        ReDim mFixDOF(5, mNodeCnt - 1)
        ReDim mRgApplied(5, mNodeCnt - 1)
        ReDim mRlApplied(5, mNodeCnt - 1)
        ReDim tmpInt2(nElem - 1)
        ReDim tmpDbl2(nElem - 1)
        ReDim mElemC(mElemCnt - 1)
        ReDim mElemM(mElemCnt - 1)
        ReDim mElemResC(mElemCnt - 1)
        ReDim mElemMh(mElemCnt - 1)

        'First, assume the curvature due to the hinge moment is zero.  Then get the bending Hinge Moment for the Nth element
        For i = 0 To mElemCnt - 1
            mElemGeomOD(i, 0) = mElemOD(i)
            mElemGeomOD(i, 1) = mElemOD(i)
            ' This first hinge moment uses internal pressure only, with zero axial force and
            ' torque. SetFOE later replaces it with one that includes axial force.
            mElemMh(i) = CalcHingeMom(mElemOD(i) / 2, mElemID(i) / 2, mElemSy(i), mPi(i), 0, 0, 0)
        Next
        'Setup the Analysis sub-routine in the mathematics solver1
        myFEA.SetupFEA(mElemCnt, mElemE, mElemL, mElemWb, _
                       mElemMass, mElemBSRF, mElemOD, _
                       mElemGeomOD, mElemID, _
                       mElemSy, tmpDbl2, mElemA, _
                       mElemAs, mElemI, mElemJ, mElemG, _
                       tmpDbl2, mElemYieldF, mDepth, _
                       mNodeWt, 0, tmpInt1, _
                       tmpInt2, 0, 0, tmpInt1, tmpInt2)
        'Setup friction factor
        For i = 0 To mNodeCnt - 1
            mElemMuAxFactor(i) = 1          '1st column = 2nd column for Static friction coeff.
            mElemMuTanFactor(i) = 1         '1st column = 2nd column for Static friction coeff.
            ' mDepth is read only after the solver setup call above, so nodes get whatever depths
            ' that call left in it.
            mNodeDep(i) = mDepth(i, 1)
        Next
        ' The caller receives the same array object as mDepth, so editing it changes this object's
        ' depths.
        NodeDepth = mDepth
    End Sub
    Public Sub SetFEAInfo(ByVal KHold As Double, ByVal MaxErr As Double, ByVal KCenterline As Double, _
                          ByVal MaxIterations As Integer, ByVal HoleDataCnt As Integer, _
                          ByRef FixDOF(,) As Double)
        mRealVars(0) = KHold
        mRealVars(4) = MaxErr
        mRealVars(7) = KCenterline
        mIntVars(7) = MaxIterations
        ' mIntVars(10) is also written by SetHoleData and SetInitialShape. Whichever of these runs
        ' last decides the hole-data count the solver sees.
        mIntVars(10) = HoleDataCnt
        ' Expected shape is [6 x node], matching the ReDim in SetupFEA.
        mFixDOF = FixDOF
    End Sub
    Public Sub SetRgApplied(ByRef Value(,) As Double)
        mRgApplied = Value
    End Sub
    ''' <summary>
    ''' Overwrites every hinge moment from SetupFEA, using Value as the axial force. Call it before
    ''' SetIniCurvature and Calculate, because both read mElemMh.
    ''' </summary>
    Public Sub SetFOE(ByRef Value As Double)
        Dim i As Integer
        For i = 0 To mElemCnt - 1
            mElemMh(i) = CalcHingeMom(mElemOD(i) / 2, mElemID(i) / 2, mElemSy(i), mPi(i), 0, Value, 0)
        Next i
    End Sub
    Public Sub SetRlApplied(ByRef Value(,) As Double)
        mRlApplied = Value
    End Sub
    ''' <summary>
    ''' Needs mNodeDep, so call it after SetupFEA.
    ''' </summary>
    Public Sub SetHoleData(ByRef DataCnt As Integer, ByRef HoleData(,) As Double)
        Dim i As Integer
        Dim tmpD(3) As Double

        mHoleDataCnt = DataCnt
        mHoleData = HoleData
        mIntVars(10) = mHoleDataCnt

        'Setup the Theta and Gamma for the stacked pipe at the orig. condition.
        'Interpolation Method: The hole's Theta corresponding to the depth is the reference document.
        For i = 0 To mNodeCnt - 1
            ' Only node Theta and Gamma are kept. The other outputs land in the scratch tmpD and
            ' are discarded.
            myFEA.HoleInfo(mHoleDataCnt, mNodeDep(i), DegToRad, mHoleData, tmpD(0), tmpD(1), mNodeTheta(i), mNodeGamma(i), tmpD(3))
        Next i
        For i = 0 To mElemCnt - 1
            'Redundency: Assign the average element Theta and Gamma at the Nth element
            mElemTheta(i) = (mNodeTheta(i) + mNodeTheta(i + 1)) / 2
            mElemGamma(i) = (mNodeGamma(i) + mNodeGamma(i + 1)) / 2
            ' Theta is in degrees and depth in feet, so dividing by 12 gives rad/in. Example:
            ' Theta going from 10 to 11 deg with Gamma 0 over 1 ft gives -(11 - 10)*0.017453/1/12
            ' = -0.001454 rad/in. Two nodes at equal depth divide by zero and give an infinite or
            ' NaN curvature.
            mElemC(i) = -(mNodeTheta(i + 1) - mNodeTheta(i) * Cos(mNodeGamma(i) * DegToRad)) * DegToRad / (mNodeDep(i + 1) - mNodeDep(i)) / 12
        Next i
    End Sub
    ''' <summary>
    ''' Depth must be ascending for GetInterpolation. Nodes outside its range take the end values of
    ''' Theta and Gamma.
    ''' </summary>
    Public Sub SetInitialShape(ByRef Depth() As Double, ByRef Theta() As Double, ByRef Gamma() As Double)
        Dim i As Integer

        'NOTE: This method only used where actual stacked pipe data is required to initialize bending
        'Interpolation Method: The hole's Theta corresponding to the depth is the reference document.
        For i = 0 To mNodeCnt - 1
            mNodeTheta(i) = GetInterpolation(mNodeDep(i), Depth, Theta)
            mNodeGamma(i) = GetInterpolation(mNodeDep(i), Depth, Gamma)
        Next i
        'Redundency: Assign the average element Theta and Gamma at the Nth element
        'NOTE: mElemTheta is not used in the calc.
        For i = 0 To mElemCnt - 1
            mElemTheta(i) = (mNodeTheta(i) + mNodeTheta(i + 1)) / 2
            mElemGamma(i) = (mNodeGamma(i) + mNodeGamma(i + 1)) / 2
            mElemC(i) = -(mNodeTheta(i + 1) - mNodeTheta(i) * Cos(mNodeGamma(i) * DegToRad)) * DegToRad / (mNodeDep(i + 1) - mNodeDep(i)) / 12
        Next i
        ' With the count at zero, the solver gets no hole table. The shape comes only from the
        ' Theta and Gamma pushed below.
        mHoleDataCnt = 0
        mIntVars(10) = mHoleDataCnt

        'Update the solver
        myFEA.SetTheta(mNodeTheta)
        myFEA.SetGamma(mNodeGamma)
    End Sub
    ''' <summary>
    ''' Needs mElemC from SetHoleData or SetInitialShape, and hinge moments from SetupFEA or SetFOE.
    ''' While mElemI is still zero, EI is zero and Mh/EI becomes infinite or NaN.
    ''' </summary>
    Public Sub SetIniCurvature(ByVal rads_per_inch As Double)
        Dim i As Integer
        Dim EI As Double
        Dim IniResC As Double

        'NOTE: This method only used when the pipe is NOT stacked in the reel before bending to another reel
        'First, assume there's no stress prior to bending over the reel.  Note that if the pipe is stacked and there are IniResCurvature(), this part of the procedure is not required
        mIniC = rads_per_inch
        For i = 0 To mElemCnt - 1
            EI = mElemE(i) * mElemI(i)
            'The assumed residual curvature in the pipe prior to bending to the reel
            IniResC = IIf(mIniC > 0, mIniC - mElemMh(i) / EI, IIf(mIniC < 0, mIniC + mElemMh(i) / EI, 0))
            mElemM(i) = EI * mElemC(i)
            ' mElemM is passed by reference and comes back clipped to within +/-Mh.
            mElemResC(i) = CalcResCurvature(IniResC, EI, mElemMh(i), mElemM(i))
        Next i
    End Sub
    Public Sub SetResCurvature(ByRef rads_per_ft() As Double)
        Dim i As Integer

        'NOTE: This method only used when the pipe is NOT stacked in the reel before bending to another reel
        'First, assume there's no stress prior to bending over the reel.  Note that if the pipe is stacked and there are IniResCurvature(), this part of the procedure is not required
        For i = 0 To mElemCnt - 1
            ' Converts rad/ft to rad/in. The array needs at least mElemCnt entries.
            mElemResC(i) = rads_per_ft(i) / 12  '[rad/in]
        Next i
    End Sub
    ''' <summary>
    ''' Elastic-perfectly-plastic update: moment above the hinge moment becomes added residual
    ''' curvature instead of added moment.
    ''' </summary>
    Public Function CalcResCurvature(ByVal PrevResCurvature As Double, ByVal EI As Double, ByVal HingeMoment As Double, _
                         ByRef CurMoment As Double) As Double
        'Returns the Residual Curvature (radians) given the current Bending Moment M_N, Hinge Moment M_h and the previous Residual Curvature
        '   EI is the elastic modulus times the element Inertia
        'Bending is prevented if Mh is greater than M.  Take out the bending
        '   CurMoment is the current moment assuming that bending does not occur due to the Hinge moment constraint.
        '   It is returned as the output moment.  I.E. If -Mh <= M_N <= +Mh then Mr_n = M_n, else Mr_n = Mh continued bending
        '   The function returns the Residual Curvature if the pipe is in the plastic region

        Dim residualM As Double         'The moment carried by the previous residual curvature
        Dim tmpM As Double              'Temporary Momemnt used to test if pipe is loaded beyond the Hinge Moment
        Dim resCurvature As Double      'The residual curvature

        residualM = EI * PrevResCurvature
        'curMoment is the final moment with the Elastic Modulus before the final convergence is reached
        tmpM = CurMoment - residualM
        resCurvature = PrevResCurvature
        ' Example: EI 1e6, previous residual 0, CurMoment 1500, Mh 1000 gives residual 0.0005
        ' rad/in, and CurMoment is returned as 1000.
        If tmpM > HingeMoment Then
            resCurvature = resCurvature + (tmpM - HingeMoment) / EI
            tmpM = HingeMoment
        ElseIf tmpM < -HingeMoment Then
            resCurvature = resCurvature - (-tmpM - HingeMoment) / EI
            tmpM = -HingeMoment
        End If
        ' CurMoment is ByRef, so the caller's moment is replaced by the moment net of the residual
        ' part, clipped to +/-Mh.
        CurMoment = tmpM
        Return resCurvature
    End Function

    Public Function CalcHingeMoment(ByVal ro As Double, ByVal ri As Double, _
                                    ByVal Sy As Double, _
                                    Optional ByVal pi As Double = 0, Optional ByVal po As Double = 0, _
                                    Optional ByVal AxialForce As Double = 0, Optional ByVal Torque As Double = 0) As Double
        Return CalcHingeMom(ro, ri, Sy, pi, po, AxialForce, Torque)
    End Function
    Public Function Calculate(Optional ByVal IterationTolerance As Double = 0.1, Optional ByVal MaxIterations As Integer = 100, Optional ByRef ErrCode As Short = 0) As Boolean
        ' Any runtime error jumps to L1. The function then returns False, and ErrCode keeps its
        ' last value: -1, or the solver's code.
        On Error GoTo L1
        Dim i As Integer
        Dim BendAngle(mElemCnt - 1) As Double              'Initial Theta between the nodes passed to the solver
        Dim BendDirection(mElemCnt - 1) As Double          'Initial Gamma between the nodes passed to the solver
        Dim RgApplied(5, mNodeCnt - 1) As Double           'Array of applied external loads
        Dim RnLateral(mNodeCnt - 1) As Double              'Reaction array used only to avoid pass-by-ref errors by the solver
        Dim Theta_Last(mNodeCnt - 1) As Double             'Theta at the Nth node from the last iteration
        Dim Spr(1, mNodeCnt - 1) As Double             'Axial (Element 0) and Circumferential (Element 1) springs.  [Nth spring element, Node]
        Dim dRStaticWts(mNodeCnt - 1) As Double            'Delta Reaction due to static node weight at fixed nodes
        Dim dRStaticNodeBuoy(mNodeCnt - 1) As Double       'Delta Force due to static node boyancy that's normal to the pipe axis
        Dim dRSpring(mNodeCnt - 1) As Double               'Delta spring reaction at the fixed nodes
        Dim dXPipe(mNodeCnt - 1) As Double                 'Dancing pipe deflection at the unfixed nodes
        Dim dRStaticBendWts(mNodeCnt - 1) As Double        'Delta Reaction due to static bend weight at fixed nodes
        Dim dXs(mNodeCnt - 1) As Double                    'Displacement from last iteration at the unfixed nodes
        Dim RuAB(11, mElemCnt - 1) As Double       'An array of element loads
        Dim RuABM(11, mElemCnt - 1, 2) As Double   'An array of moment loads
        Dim dX(mNodeCnt * 6 - 1) As Double                 'Changes in displacement of all DOF, ie matrix [(NodeCnt x 6) x 1]
        Dim Rr(mNodeCnt - 1) As Double                     'The resultant external load at the Nth node
        Dim EI As Double                                   'Elastic modulus times the element inertia
        Dim ElemC_Last(mElemCnt - 1) As Double             'Elem curvature (rad/in) from last iteration
        Dim ElemM_Last(mElemCnt - 1) As Double             'Elem moment (in-lb) from last iteration
        Dim ElemResC_Last(mElemCnt - 1) As Double          'Elem residual curvature (rad/in) from last iteration

        mIterCnt = 0
        ' Starting at 100 forces at least two passes, because the first pass never computes a
        ' Theta change. The only exception is a tolerance of 100 or more.
        mUpdateVal = 100
        ErrCode = -1
        ' The test value is the square root of the summed squared node-Theta changes between
        ' passes, in the units of mNodeTheta.
        Do While Abs(mUpdateVal) > IterationTolerance
            With myFEA
                .Secure(1)
                .IsBendingFatigueApp = True '++ Enables the Bend modeling, i.e. ignore the 1.5 Hinge moment constraints
                .TorqueOverride = False     '++ Enables better convergence.  Setting to T assumes that no torque is lost in the reel based pipes
                .SkipKGdyn = True           '++ For min. time reason
                .SetRgApplied(mRgApplied)       '++ added on 11.29.2000.  Note, applied external force from pipe weight and buoyancy is zero
                'Setup the pipe
                .SetupFEA(mElemCnt, mElemE, mElemL, mElemWb, _
                          mElemMass, mElemBSRF, mElemOD, _
                          mElemGeomOD, mElemID, _
                          mElemSy, tmpDbl2, mElemA, _
                          mElemAs, mElemI, mElemJ, mElemG, _
                          tmpDbl2, mElemYieldF, mDepth, _
                          mNodeWt, 0, tmpInt1, _
                          tmpInt2, 0, 0, tmpInt1, tmpInt2)
                .SetTheta(mNodeTheta)    'Assign the pipe node Theta (Note, this should ONLY be called after .SetupFEA is called
                'Initial Theta and Gamma between the nodes
                For i = 0 To mElemCnt - 1
                    ' Converts residual curvature into a joint angle in degrees over the element
                    ' length. Example: 0.001 rad/in over 12 length units gives 0.001*57.2958*12 =
                    ' 0.69 deg.
                    BendAngle(i) = mElemResC(i) / DegToRad * mElemL(i)   'Init. Theta between the nodes (descent negative)
                    BendDirection(i) = 180          'Init. Gamma between the nodes
                Next i
                .CalcFEA(mElemCnt, mRealVars, mIntVars, mElemE, mElemL, mElemBSRF, mElemGeomOD, _
                        mElemMuAxFactor, mElemMuTanFactor, BendAngle, BendDirection, _
                        mElemMass, mElemA, mElemAs, mElemI, mElemJ, mElemG, _
                        mElemMh, mElemYieldF, tmpDbl2, tmpDbl2, mFixDOF, RnLateral, _
                        mRlApplied, mDepth, mNodeWt, dRStaticWts, dRStaticNodeBuoy, _
                        tmpDbl2, tmpDbl2, tmpInt2, tmpDbl1, tmpDbl1, mHoleData, tmpInt2, _
                        tmpInt1, tmpInt1, tmpInt1, tmpDbl1, tmpDbl3, tmpDbl4, 0, _
                        RgApplied, RuAB, dRSpring, dXPipe, RuABM, dX, Rr, _
                        dRStaticBendWts, Spr)
                ' Solver status comes back in mIntVars(5). On a nonzero value the function returns
                ' False, and arrays keep the values from the last completed pass.
                ErrCode = mIntVars(5)
                If ErrCode <> 0 Then Exit Function
                ' Replaces mNodeTheta with the solver's array. Theta_Last still holds the previous
                ' pass for the comparison below.
                mNodeTheta = .Theta       '++ Return the Theta from .CalcFEA()

            End With

            'Get the stress moment
            For i = 0 To mElemCnt - 1
                ' The loop covers elements only, so the last node's spring force is copied after
                ' the loop.
                mNodeFx(i) = Spr(0, i)        '[lbs]
                ElemC_Last(i) = mElemC(i)
                ElemM_Last(i) = mElemM(i)
                ElemResC_Last(i) = mElemResC(i)
                EI = mElemE(i) * mElemI(i)
                mElemC(i) = (mNodeTheta(i + 1) - mNodeTheta(i)) * DegToRad          '++ Theta difference between the nodes
                ' Depth change is in feet, hence the factor of 12. The minus sign makes descending
                ' angle positive curvature. Equal node depths divide by zero.
                mElemC(i) = mElemC(i) / (-(mDepth(i + 1, 0) - mDepth(i, 0)) * 12)   '++ Change from 12.18.2002
                ' Only positive curvature is capped. With mReelR at 0, 1/mReelR is +Infinity and
                ' nothing is capped.
                If mElemC(i) > 1 / mReelR Then mElemC(i) = 1 / mReelR     '++ Changed on 5.11.2009.  Use Curvature on the tangent foot
                'Get the Moment.  If it is less the the hinge moment then return it as mElemM().  Otherwise, reduce the momemnt to the hinge moment constraint
                mElemM(i) = EI * mElemC(i)
                ' Residual curvature builds on the previous pass's value. mElemM is overwritten
                ' with the clipped moment.
                mElemResC(i) = CalcResCurvature(ElemResC_Last(i), EI, mElemMh(i), mElemM(i))
            Next i
            mNodeFx(mNodeCnt - 1) = Spr(0, mNodeCnt - 1)

            'Get the difference between the last iterative Theta and the current iterative theta
            If mIterCnt > 0 Then
                mUpdateVal = 0
                For i = 0 To mNodeCnt - 1
                    mUpdateVal = mUpdateVal + (mNodeTheta(i) - Theta_Last(i)) ^ 2
                Next i
                mUpdateVal = Sqrt(mUpdateVal)
            End If
            'Save the last Theta
            For i = 0 To mNodeCnt - 1
                Theta_Last(i) = mNodeTheta(i)
            Next i
            'Move on to the next iteration
            mIterCnt = mIterCnt + 1
            ' Raised once per pass after curvatures, moments and Theta are updated, so handlers
            ' can read the output properties.
            RaiseEvent ResCurvaturesUpdated()

            ' Returns True after MaxIterations + 1 passes even if not converged. Check UpdateVal
            ' against the tolerance to know whether it converged. This limit is separate from the
            ' solver's own mIntVars(7).
            If mIterCnt > MaxIterations Then
                Return True
            End If

        Loop
        Calculate = True
L1:
    End Function

    'Object Props
    Public Overloads ReadOnly Property IterationCnt() As Integer
        Get
            Return mIterCnt
        End Get
    End Property
    Public Overloads ReadOnly Property UpdateVal() As Double
        Get
            Return mUpdateVal
        End Get
    End Property
    ''' <summary>
    ''' One entry per element: the depth of its top node (node i).
    ''' </summary>
    Public Overloads ReadOnly Property Top() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Node) = Node's depth (-) when << reel center (+)
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mNodeDep(i)
            Next i
            Return tmpArr
        End Get
    End Property
    ''' <summary>
    ''' One entry per element: the depth of its bottom node (node i + 1).
    ''' </summary>
    Public Overloads ReadOnly Property Bottom() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Node) = Node's depth (-) when << reel center (+)
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mNodeDep(i + 1)
            Next i
            Return tmpArr
        End Get
    End Property
    Public Overloads ReadOnly Property TopTheta() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Node) = Node's Theta to the bottom pipe
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mNodeTheta(i)
            Next i
            Return tmpArr
        End Get
    End Property
    Public Overloads ReadOnly Property BottomTheta() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Node) = Node's Theta to the bottom pipe
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mNodeTheta(i + 1)
            Next i
            Return tmpArr
        End Get
    End Property
    Public Overloads ReadOnly Property CurCurvature_per_ft() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Elem) = Current curvature per ft
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mElemC(i) * 12
            Next i
            Return tmpArr
        End Get
    End Property
    Public Overloads ReadOnly Property Moment_ft_lb() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Elem) = Current moment in ft-lb
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mElemM(i) / 12
            Next i
            Return tmpArr
        End Get
    End Property
    Public Overloads ReadOnly Property HingeMoment_ft_lb() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Elem) = Hinge moment in ft-lb
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mElemMh(i) / 12
            Next i
            Return tmpArr
        End Get
    End Property
    Public Overloads ReadOnly Property ResCurvature_per_ft() As Double()
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Elem) = Residual curvature if the hinge moment is > the moment of the profile
            For i = 0 To mElemCnt - 1
                tmpArr(i) = mElemResC(i) * 12
            Next i
            Return tmpArr
        End Get
    End Property
    Public ReadOnly Property ElasticCurvatureRange() As Double()
        Get
            'Assume that the elastic curvature range the same size the + to - hinge moment curve
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Elem) = elastic curvature range per ft
            For i = 0 To mElemCnt - 1
                ' Full elastic range is -Mh..+Mh, i.e. 2*Mh/EI, converted to per ft. Example: Mh
                ' 1000 in-lb, EI 1e6 gives 2*1000/1e6*12 = 0.024 rad/ft.
                tmpArr(i) = 2 * mElemMh(i) / mElemE(i) / mElemI(i) * 12
            Next i
            Return tmpArr
        End Get
    End Property
    Public Overloads ReadOnly Property BottomFx() As Double()
        'Normal spring Fx restraint necessary to prevent the pipe from slipping rotationally when in the reel
        Get
            Dim i As Integer
            Dim tmpArr(mElemCnt - 1) As Double   'tmpArr(Elem) = Spring Fx at the bottom node of the element
            For i = 0 To mElemCnt - 1
                ' Uses the bottom node (i + 1) of each element. That last node is filled by the
                ' copy after the element loop in Calculate.
                tmpArr(i) = mNodeFx(i + 1)
            Next i
            Return tmpArr
        End Get
    End Property
    ''' <summary>
    ''' X must be ascending. Values below or above the table clamp to the end Y values. If X0 is
    ''' NaN, no test matches and 0 is returned.
    ''' </summary>
    Private Function GetInterpolation(ByRef X0 As Double, ByRef X() As Double, ByRef Y() As Double) As Double
        'Used for simulating the initial shape by using the depth as reference
        'This method interpolates for the corresponding Y0 from the input X0.  Note, X0 function of Depth and Y is the linear interpolation
        Dim i As Integer
        Dim X0min As Double, X0plus As Double, XsizeOrig As Double

        If X0 <= X(0) Then Return Y(0)
        If X0 >= X(UBound(X)) Then Return Y(UBound(X))
        For i = 0 To UBound(X) - 1
            ' An interval with equal X values never matches, so duplicate X entries cause no
            ' divide by zero.
            If X0 >= X(i) And X0 < X(i + 1) Then
                X0min = X(i + 1) - X0
                X0plus = X0 - X(i)
                XsizeOrig = X(i + 1) - X(i)
                ' Example: X = {0, 10}, Y = {0, 5}, X0 = 4 gives (6*0 + 4*5)/10 = 2.
                Return (X0min * Y(i) + X0plus * Y(i + 1)) / XsizeOrig
            End If
        Next i
    End Function

End Class
