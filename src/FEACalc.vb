Option Compare Text
Option Explicit On

''' <summary>
''' Exposes the drill-string finite element model to COM under the class and interface identifiers
''' below. A caller enables it with Secure(1), derives section properties with SetupFEA, then calls
''' CalcFEA once per load case or time step. Results persist in the m-prefixed fields between calls
''' and are read through the properties, so one instance holds the state of one string.
''' </summary>
<ComClass(FEACalc.ClassID, FEACalc.InterfaceID)> _
Public Class FEACalc
    'Main FEA
    'Revision history
    'version 1.0 (Sep 2007)

#Region "   Constant Definitions "

    ''' <summary>
    ''' GetVersion copies these four constants out unchanged, the last three into a three-element
    ''' date array.
    ''' </summary>
    Const VERSION_NUM As Integer = 8
    Const VERSION_YEAR As Integer = 2008
    Const VERSION_MONTH As Integer = 8
    Const VERSION_DAY As Integer = 5

    ''' <summary>
    ''' Friend so that the ComClass attribute on the class can reference them; changing either
    ''' string changes the COM identity that registered clients bind to.
    ''' </summary>
    Friend Const ClassID As String = "ced956bd-d94f-4cf1-96dd-030ef9e194a5"
    Friend Const InterfaceID As String = "97e7591e-2e2e-4c70-b134-f1d5347ca674"

    ''' <summary>
    ''' DegToRad is passed ByRef into most routines and is also read directly as a field.
    ''' SoftStringTFM instead uses its own Math.PI/180 constant, so the two paths can differ in the
    ''' last digits.
    ''' </summary>
    Const PI As Double = 3.14159265358979
    Const DegToRad As Double = 0.0174532925199433 'Pi/180.

#End Region

#Region "   Local data used in FEA (also to be read from file)"

    ''' <summary>
    ''' Overwritten with a copy of the assembled load vector in every CalcFEA iteration, just before
    ''' the banded solve. After a run it therefore holds the right-hand side of the last iteration,
    ''' and GetData hands out this same array.
    ''' </summary>
    Dim mData() As Double     'Moved here to prevent garbage collection
    Dim switchWCF As Boolean = True     'Use buckled wcf
    ''' <summary>
    ''' Selects how CalcFEA recovers node axial forces near the end of each iteration. Scheme 0
    ''' averages local end forces at interior nodes, scheme 1 pairs them the other way and
    ''' extrapolates the ends, and any other value adds the weight shares held in bvect. At its
    ''' default of 0 the first scheme runs and bvect stays zero.
    ''' </summary>
    Dim Ver As Short = 0                'Version number of the axial force scheme; default = 0
    ''' <summary>
    ''' When True, DispVeloc keeps the tangential direction sine as computed and ignores the
    ''' VtMin/VtMax ramp.
    ''' </summary>
    Dim SkipIt As Boolean = False       'Skip condition for VtMin and VtMax
    'Vt stands for v_total
    Protected VtMin As Double = 0.392699 'PI/8.   These values are in FEAMain
    ''' <summary>
    ''' Tangential speed thresholds used in DispVeloc. At or below VtMin the tangential friction
    ''' share is zeroed, at or above VtMax it is left whole, and between them it is scaled linearly.
    ''' CalcFEA replaces both from RealVars(10) and RealVars(11) when those are supplied and
    ''' ordered, and the new values persist for later calls.
    ''' </summary>
    Protected VtMax As Double = 0.785398 'PI/4.
    ''' <summary>
    ''' Gate for CalcFEA: any value other than 1 makes it return at once with 999 in IntVars(5). Set
    ''' through Secure; starts at 0.
    ''' </summary>
    Dim isecure As Integer

#End Region

#Region "   Output parameters "
    ''' <summary>
    ''' Per-node tangential and axial friction forces, each the wall contact force times the
    ''' speed-weighted friction ratio from DispVeloc. AppliedForces feeds them back as loads in the
    ''' next iteration.
    ''' </summary>
    Dim mFtWCF() As Double
    Dim mFaWCF() As Double
    ''' <summary>
    ''' Per-node friction coefficient, filled by HoleInfo through CalcRC and read by SoftStringTFM
    ''' and DispVeloc.
    ''' </summary>
    Dim mMu() As Double                 'angle adjustments including speed effects
    ''' <summary>
    ''' Per-node inclination in degrees, set from hole data by CalcRC. After each solve it is
    ''' replaced by the angle of each element's displaced chord.
    ''' </summary>
    Dim mTheta() As Double
    Dim mGamma() As Double
    ''' <summary>
    ''' Copies of the node angles taken after the hole lookup and before any iteration, so the
    ''' starting geometry of the last CalcFEA call stays available.
    ''' </summary>
    Dim mTheta0() As Double
    Dim mGamma0() As Double
    ''' <summary>
    ''' Per-element angles that BeamElement uses to build the transformation matrix. CalcFEA
    ''' refreshes them from the node angles before the first iteration and after every solve.
    ''' </summary>
    Dim mThetaElem() As Double
    Dim mGammaElem() As Double
    ''' <summary>
    ''' Two columns per node; CalcRC writes column 1 with the taper angle that HoleInfo returns at
    ''' the node's depth.
    ''' </summary>
    Dim mThetaHT(,) As Double
    ''' <summary>
    ''' One row per knuckle joint: column 0 holds the last measured bend angle and column 1 the
    ''' bending stiffness factor that went with it. KnuckleJoint treats a zero in column 1 as no
    ''' history and otherwise uses the pair for a secant update.
    ''' </summary>
    Dim mKJHist(,) As Double
    ''' <summary>
    ''' Hole ID last used to build each centralizer's arm curve. CalcFEA rebuilds the curve only
    ''' when the hole ID at the centralizer differs from this value.
    ''' </summary>
    Dim mCLhist() As Double
    'NOTE: rows in KL corresp to the 6 DOF in x,y,z,Tx,Ty, & Tz, respectively
    Dim mKL(,,) As Double
    ''' <summary>
    ''' Per-element stiffness rotated to global axes, with the fixed-DOF and holding springs added.
    ''' ConstructKInit scatters it into the banded matrix.
    ''' </summary>
    Dim mKG(,,) As Double
    ''' <summary>
    ''' Per-element 12 by 12 transformation between global and local axes, set by BeamElement on the
    ''' first iteration only.
    ''' </summary>
    Dim mT(,,) As Double
    ''' <summary>
    ''' Per-element 3 by 3 matrix that projects a translation onto the element's two lateral axes.
    ''' It is used to add wall springs without stiffening the axial direction.
    ''' </summary>
    Dim mTxTT(,,) As Double
    ''' <summary>
    ''' Sine of the node inclination, the starting value of the wall spring factor in FindKYZL.
    ''' </summary>
    Dim mKYZweight() As Double
    ''' <summary>
    ''' Per-node scale for the wall spring: weight over clearance, or weight alone when the
    ''' centerline stiffness is positive. It is halved at interior nodes because two elements add it
    ''' there.
    ''' </summary>
    Dim mKYZnormal() As Double
    ''' <summary>
    ''' When True, CalcFEA calls StraightR before iterating, so mRLStraight is rebuilt from the
    ''' current angles. When False, the stored values are used as they are.
    ''' </summary>
    Dim mBendRlStraight As Boolean = True
    ''' <summary>
    ''' Twelve local loads per element that pre-bend the beam to the hole curvature and to any bent
    ''' sub angle. AppliedForces subtracts them, and CalcFEA adds them back when it recovers local
    ''' forces.
    ''' </summary>
    Dim mRLStraight(,) As Double
    ''' <summary>
    ''' Direction of each node's lateral displacement in radians, set by DispVeloc.
    ''' </summary>
    Dim mPhi() As Double
    ''' <summary>
    ''' Contact force per element from a buckled section, set when the element's axial force falls
    ''' below its helical buckling load.
    ''' </summary>
    Dim mBuckWCF() As Double
    ''' <summary>
    ''' When True, dynamic stiffness enters through the TxTTdyn projections. When False, FDRKCalcLoc
    ''' builds the full rotated KGdyn and ConstructKFinal adds it instead.
    ''' </summary>
    Dim mSkipKGdyn As Boolean = True
    ''' <summary>
    ''' Per-node axial stretch from CalcStretch, zero at the axially fixed end.
    ''' </summary>
    Dim mStretch() As Double
    ''' <summary>
    ''' Per-node wall contact force divided by the length of string the node represents, in lbf per
    ''' foot.
    ''' </summary>
    Dim mWCFperFt() As Double
    ''' <summary>
    ''' Per-node wall contact force in lbf, as last stored by CalcWCFperFt.
    ''' </summary>
    Dim mWCFlbf() As Double
    ''' <summary>
    ''' Components of each node's wall contact force along the lateral y and z axes, from
    ''' CalcWCFComponents.
    ''' </summary>
    Dim mWCFy() As Double
    Dim mWCFz() As Double
    ''' <summary>
    ''' When True, CalcFEA finishes with CalcTorque, which rewrites the torsional and bending
    ''' entries of Rloc and Uloc.
    ''' </summary>
    Dim mTorqueOverride As Boolean = True
    Dim mKcenterlineIterations As Integer = 3
    ''' <summary>
    ''' Per-node global loads, six components each, added straight into the global load vector;
    ''' Nothing means there are none.
    ''' </summary>
    Dim mRgApplied(,) As Double 'Applied global reactions
    ''' <summary>
    ''' Tortuosity forces are added only when this is True and hole data are present.
    ''' </summary>
    Dim mIncludeTortuosity As Boolean
    ''' <summary>
    ''' Number of rows CalcCapstanWCF reads from each of the four tortuosity arrays below; each
    ''' array needs at least this many entries.
    ''' </summary>
    Dim mTortDataRowCnt As Integer
    Dim mTortDepthFrom() As Double
    Dim mTortDepthTo() As Double
    Dim mTortPeriod() As Double
    Dim mTortAmplitude() As Double
    ''' <summary>
    ''' When True, compressive axial force reaches the beam stiffness even without hole data.
    ''' Otherwise such elements are built with zero axial force.
    ''' </summary>
    Dim mSnubbing As Boolean = False
    ''' <summary>
    ''' When True, StraightR leaves pre-bend moments uncapped by the hinge moment.
    ''' </summary>
    Dim mBendingFatigue As Boolean = False


    Public Property IncludeTortuosity() As Boolean
        Get
            Return mIncludeTortuosity
        End Get
        Set(ByVal value As Boolean)
            mIncludeTortuosity = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the caller's arrays by reference, so later changes to them reach the next CalcFEA
    ''' call. Depths are in feet like HoleData, and CalcCapstanWCF treats period as feet and
    ''' amplitude as inches.
    ''' </summary>
    Public Sub SetTortuosityInfo(ByVal DataRowCnt As Integer, _
                                 ByVal DepthFrom() As Double, ByVal DepthTo() As Double, _
                                 ByVal Period() As Double, ByVal Amplitude() As Double)
        mTortDataRowCnt = DataRowCnt
        mTortDepthFrom = DepthFrom
        mTortDepthTo = DepthTo
        mTortPeriod = Period
        mTortAmplitude = Amplitude
    End Sub

    ''' <summary>
    ''' Returns the live array, not a copy. The next CalcFEA iteration assigns a new array to the
    ''' field, so a reference held by the caller keeps the old values.
    ''' </summary>
    Public Function GetData() As Double()
        Return mData
    End Function

    Public Property IsSnubbingApp() As Boolean
        Get
            Return mSnubbing
        End Get

        Set(ByVal Value As Boolean)
            mSnubbing = Value
        End Set
    End Property

    Public Property IsBendingFatigueApp() As Boolean
        Get
            Return mBendingFatigue
        End Get

        Set(ByVal Value As Boolean)
            mBendingFatigue = Value
        End Set
    End Property

    ''' <summary>
    ''' When False, whatever SetRlStraight last stored, or a previous run left, serves as the
    ''' pre-bend loads.
    ''' </summary>
    Public Property UseBendingRlStraight() As Boolean
        Get
            Return mBendRlStraight
        End Get
        Set(ByVal value As Boolean)
            mBendRlStraight = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the reference. The expected shape is six rows by one column per node, since
    ''' AppliedForces reads RgApplied(j, node).
    ''' </summary>
    Public Sub SetRgApplied(ByRef Value(,) As Double)
        mRgApplied = Value
    End Sub

    Public ReadOnly Property WCFy() As Double()
        Get
            Return mWCFy
        End Get
    End Property

    Public ReadOnly Property WCFz() As Double()
        Get
            Return mWCFz
        End Get
    End Property

    ''' <summary>
    ''' AppliedForces allocates fresh zeroed friction arrays on the first iteration of CalcFEA, so a
    ''' value set here does not carry into the solve.
    ''' </summary>
    Public Property FtWCF() As Double()
        Get
            Return mFtWCF 'made these changes to prevent garbage collection
        End Get

        Set(ByVal Value() As Double)
            mFtWCF = Value
        End Set
    End Property

    ''' <summary>
    ''' Same as FtWCF; SoftStringTFM and the first AppliedForces pass both replace this array.
    ''' </summary>
    Public Property FaWCF() As Double()
        Get
            Return mFaWCF 'made these changes to prevent garbage collection
        End Get

        Set(ByVal Value() As Double)
            mFaWCF = Value
        End Set
    End Property

    Public ReadOnly Property Mu() As Double()
        Get
            Return mMu
        End Get
    End Property

    Public ReadOnly Property Theta() As Double()
        Get
            Return mTheta
        End Get
    End Property

    ''' <summary>
    ''' Copies the values into a new array, unlike SetGamma, which keeps the caller's reference.
    ''' CalcFEA reallocates mTheta and, in a static run with hole points, overwrites it from hole
    ''' data. A seeded value therefore survives only with array preservation and no hole lookup.
    ''' </summary>
    Public Sub SetTheta(ByRef value() As Double)
        ReDim mTheta(value.Length - 1)
        Dim j As Integer
        For j = 0 To value.Length - 1
            mTheta(j) = value(j)
        Next
    End Sub
    ''' <summary>
    ''' Stores the reference. CalcFEA recomputes mThetaElem from the node angles before using it, so
    ''' this value is overwritten at the start of a run.
    ''' </summary>
    Public Sub SetElementTheta(ByRef value As Double())
        Me.mThetaElem = value
    End Sub

    Public ReadOnly Property ElementTheta() As Double()
        Get
            Return mThetaElem
        End Get
    End Property

    Public ReadOnly Property Gamma() As Double()
        Get
            Return mGamma
        End Get
    End Property

    ''' <summary>
    ''' Keeps the caller's reference only until CalcFEA reallocates the field.
    ''' </summary>
    Public Sub SetGamma(ByRef value As Double())
        Me.mGamma = value
    End Sub

    ''' <summary>
    ''' Stores the reference; CalcFEA recomputes mGammaElem from the node angles at the start of a
    ''' run.
    ''' </summary>
    Public Sub SetElementGamma(ByRef value As Double())
        Me.mGammaElem = value
    End Sub

    Public ReadOnly Property ElementGamma() As Double()
        Get
            Return mGammaElem
        End Get
    End Property

    Public ReadOnly Property ThetaHT() As Double(,)
        Get
            Return mThetaHT
        End Get
    End Property

    Public ReadOnly Property KJHist() As Double(,)
        Get
            Return mKJHist
        End Get
    End Property

    Public ReadOnly Property CLHist() As Double()
        Get
            Return mCLhist
        End Get
    End Property

    Public ReadOnly Property KL() As Double(,,)
        Get
            Return mKL
        End Get
    End Property

    Public ReadOnly Property KG() As Double(,,)
        Get
            Return mKG
        End Get
    End Property

    Public ReadOnly Property T() As Double(,,)
        Get
            Return mT
        End Get
    End Property

    Public ReadOnly Property TxTT() As Double(,,)
        Get
            Return mTxTT
        End Get
    End Property

    Public ReadOnly Property KYZweight() As Double()
        Get
            Return mKYZweight
        End Get
    End Property

    Public ReadOnly Property KYZnormal() As Double()
        Get
            Return mKYZnormal
        End Get
    End Property

    Public ReadOnly Property RLStraight() As Double(,)
        Get
            Return mRLStraight
        End Get
    End Property
    ''' <summary>
    ''' Stores the reference, which is used as the pre-bend loads when UseBendingRlStraight is
    ''' False. The expected shape is one row per element by 12 columns.
    ''' </summary>
    Public Sub SetRlStraight(ByRef value As Double(,))
        mRLStraight = value
    End Sub
    Public ReadOnly Property Phi() As Double()
        Get
            Return mPhi
        End Get
    End Property

    Public ReadOnly Property BuckWCF() As Double()
        Get
            Return mBuckWCF
        End Get
    End Property

    Public Property SkipKGdyn() As Boolean
        Get
            Return mSkipKGdyn
        End Get
        Set(ByVal value As Boolean)
            mSkipKGdyn = value
        End Set
    End Property

    Public Property TorqueOverride() As Boolean
        Get
            Return mTorqueOverride
        End Get
        Set(ByVal value As Boolean)
            Me.mTorqueOverride = value

        End Set
    End Property

    Public Property KcenterlineIterations() As Integer
        Get
            Return Me.mKcenterlineIterations
        End Get
        Set(ByVal value As Integer)
            Me.mKcenterlineIterations = value

        End Set
    End Property

    Public ReadOnly Property Stretch() As Double()
        Get
            Return mStretch
        End Get
    End Property

    Public ReadOnly Property WCFperFt() As Double()
        Get
            Return mWCFperFt
        End Get
    End Property
    ''' <summary>
    ''' CalcWCFperFt replaces this with a copy of the final wall contact forces, so a value set here
    ''' lasts only until the next CalcFEA run.
    ''' </summary>
    Public Property WCFlbf() As Double()
        Get
            Return mWCFlbf
        End Get
        Set(ByVal value As Double())
            Me.mWCFlbf = value

        End Set
    End Property

#End Region

#Region " Parameters "
    Private Enum AxialForceTypeEnum
        eTension
        eCompression
    End Enum

#End Region

#Region "   Public Methods"


    ''' <summary>
    ''' Derives section properties of each tube element from its stiffness OD and ID, fills the
    ''' undeformed and deformed depth columns, marks knuckle joints and centralizers, and lumps
    ''' element weight onto nodes. The caller sizes every array: element arrays with nElem entries,
    ''' Depth with nElem+1 rows of two columns, and Weight with nElem+1 entries. L is in inches and
    ''' Depth in feet.
    ''' </summary>
    Public Sub SetupFEA(ByRef nElem As Integer, ByRef E() As Double, ByRef L() As Double, ByRef Wb() As Double,
                        ByRef Mass() As Double, ByRef BSRF() As Double, ByRef BHAODStiff() As Double, ByRef BHAODGeom(,) As Double,
                        ByRef BHAID() As Double, ByRef SY() As Double, ByRef RotInertia() As Double, ByRef A() As Double,
                        ByRef AShear() As Double, ByRef I() As Double, ByRef J() As Double, ByRef G() As Double,
                        ByRef HingeMom() As Double, ByRef YieldFor() As Double, ByRef Depth(,) As Double, ByRef Weight() As Double,
                        ByRef NKJ As Integer, ByRef KJindex() As Integer, ByRef KJxref() As Integer, ByRef MinKJBSRF As Double,
                        ByRef NCL As Integer, ByRef CLindex() As Integer, ByRef CLxref() As Integer)
        'Initialize values based on input for tube element only portion

        Dim ie As Integer, jj As Integer
        Dim normC As Double
        Dim Nu As Double        'Poisson's ratio
        Dim maxloops As Integer
        Dim err As System.DivideByZeroException
        ' Prepared once and thrown when the diameter ratio or the shear area is infinite or NaN,
        ' which a zero stiffness OD produces.
        err = New System.DivideByZeroException("Division by zero in SetupFEA: BHAODStiff is probably 0")
        ' Number of nodes, one more than elements, for the weight loop below.
        maxloops = nElem + 1

        ' Fixed Poisson ratio, so the shear modulus is E/2.6; an E of 30e6 psi gives about 11.54e6
        ' psi.
        Nu = 0.3
        ' Column 0 holds undeformed depth in feet and column 1 the deformed depth. They start
        ' equal, and CalcFEA later moves column 1 with the axial displacement.
        Depth(0, 1) = Depth(0, 0)
        For ie = 0 To nElem - 1
            'BHA properties
            A(ie) = PI / 4 * (BHAODStiff(ie) ^ 2 - BHAID(ie) ^ 2)
            ' Tube second moment of area; an OD of 4.5 in and an ID of 3.826 in give about 9.61
            ' in^4. J is then taken as twice that value.
            I(ie) = PI / 64 * (BHAODStiff(ie) ^ 4 - BHAID(ie) ^ 4)
            J(ie) = I(ie) * 2 'thin-walled approximation of J for drill pipe
            G(ie) = E(ie) / (2 * (1 + Nu))
            ' L is in inches and depth in feet, so a 360 in element advances depth by 30 ft.
            Depth(ie + 1, 0) = Depth(ie, 0) + L(ie) / 12
            Depth(ie + 1, 1) = Depth(ie + 1, 0)
            ' Fully plastic moment of a tube, SY times (OD³−ID³)/6. A solid 4 in bar with SY of
            ' 100000 psi gives about 1.07e6 in·lbf, the cap StraightR applies to pre-bend moments.
            HingeMom(ie) = 4 / 3 * SY(ie) * (BHAODStiff(ie) ^ 3 - BHAID(ie) ^ 3) / 8
            'A(i) Should be minimum cross sectional area.  At this point we only have
            'a uniform parameter from which to base A(i).
            YieldFor(ie) = A(ie) * SY(ie)
            ' Polar mass moment of a tube, Mass times (Ro²+Ri²)/2, using the mean of the two
            ' geometric ODs. Abs keeps the result non-negative whatever sign the mass carries.
            RotInertia(ie) = Math.Abs((((BHAODGeom(ie, 0) + BHAODGeom(ie, 1)) / 2) ^ 2 + BHAID(ie) ^ 2) / 8 * Mass(ie))
            'Shear area
            normC = (BHAID(ie) / BHAODStiff(ie)) ^ 2
            ' normC is (ID/OD)², and the divisor is the shear form factor of a hollow circular
            ' section. For a solid bar normC is 0 and the shear area becomes A·6(1+ν)/(7+6ν),
            ' about 0.886·A with ν of 0.3.
            AShear(ie) = A(ie) / (((7 + 6 * Nu) * (1 + normC) ^ 2 + (20 + 12 * Nu) * normC) / (6 * (1 + Nu) * (1 + normC) ^ 2))
            If Double.IsInfinity(normC) Or Double.IsNaN(normC) Or Double.IsInfinity(AShear(ie)) Or Double.IsNaN(AShear(ie)) Then
                Throw err
            End If
            ' Every element starts with full bending stiffness. A knuckle joint element instead
            ' starts at the minimum factor, which KnuckleJoint later adjusts.
            BSRF(ie) = 1
            ' −1 marks an element without a knuckle joint; otherwise the value is the index into
            ' the knuckle joint arrays. If KJindex lists an element twice, the later index wins.
            KJxref(ie) = -1

            'Knuckle Joints
            If NKJ >= 0 Then
                For jj = 0 To NKJ - 1
                    If KJindex(jj) = ie Then
                        KJxref(ie) = jj
                        BSRF(ie) = MinKJBSRF
                    End If
                Next jj
            End If

            'Centralizers
            CLxref(ie) = -1
            ' Same cross-reference scheme for centralizers; CalcFEA reads CLxref to find which
            ' centralizer, if any, sits on each element.
            If NCL >= 0 Then
                For jj = 0 To NCL - 1
                    If CLindex(jj) = ie Then
                        CLxref(ie) = jj
                    End If
                Next
            End If
        Next ie

        'Applied weight
        For ie = 0 To maxloops - 1
            ' Each node takes half the weight, Wb times L, of each adjoining element. With Wb of 2
            ' lbf/in and 360 in elements, an interior node gets 720 lbf and each end node 360 lbf.
            ' The last node reads element nElem−1.
            If ie = 0 Then
                Weight(ie) = Wb(ie) * L(ie) / 2
            ElseIf ie = maxloops - 1 Then
                Weight(ie) = Wb(ie - 1) * L(ie - 1) / 2
            Else
                Weight(ie) = (Wb(ie - 1) * L(ie - 1) + Wb(ie) * L(ie)) / 2
            End If
        Next
    End Sub

    ''' <summary>
    ''' Solves the string's static deflection, or one time step when dynamic is 1, by repeated
    ''' linear solves. It unpacks control values from RealVars and IntVars, sizes the working
    ''' arrays, and gets starting axial forces from SoftStringTFM. Each pass rebuilds changed
    ''' elements, tunes wall springs, assembles and solves the banded system, recovers local forces,
    ''' derives contact, friction, centralizer and axial forces, and updates element angles.
    ''' Iteration count, error code and final error go back through IntVars and RealVars.
    ''' </summary>
    Public Sub CalcFEA(ByRef nElem As Integer, ByRef RealVars() As Double, ByRef IntVars() As Integer, ByRef E() As Double,
                       ByRef L() As Double, ByRef BSRF() As Double, ByRef BHAODgeom(,) As Double, ByRef MuFactAx() As Double,
                       ByRef MuFactTan() As Double, ByRef BendAngle() As Double, ByRef BendDirection() As Double,
                       ByRef Mass() As Double, ByRef A() As Double, ByRef AShear() As Double, ByRef I() As Double,
                       ByRef J() As Double, ByRef G() As Double, ByRef HingeMom() As Double, ByRef YieldFor() As Double,
                       ByRef RotInertia() As Double, ByRef RPM() As Double, ByRef FixDOF(,) As Double, ByRef AddWCF() As Double,
                       ByRef RlApplied(,) As Double, ByRef Depth(,) As Double, ByRef weight() As Double, ByRef BHARadius() As Double,
                       ByRef RC() As Double, ByRef HBL() As Double, ByRef SSBL() As Double, ByRef KJxref() As Integer,
                       ByRef KJMaxAngle() As Double, ByRef KJBendAngle() As Double, ByRef HoleData(,) As Double,
                       ByRef CLxref() As Integer, ByRef CLoffset() As Integer, ByRef CLnumarms() As Integer, ByRef CLtype() As Integer,
                       ByRef CLarmwidth() As Double, ByRef CLRFvsRP(,,) As Double, ByRef CLcurve(,,) As Double,
                       ByRef dt As Double, ByRef Damping(,) As Double, ByRef Rloc(,) As Double, ByRef KYZL() As Double,
                       ByRef KYZinc() As Double, ByRef Uloc(,,) As Double, ByRef Utotal() As Double, ByRef WCF() As Double,
                       ByRef RDL() As Double, ByRef Fx(,) As Double)
        'NOTE: RPM input must be positive. negative RPM is handled by changing the sign
        'of the excitation frequency in SoftStringTFM.
        'This program uses numerical finite element to calculate deflection profile.

        Dim AxialSpeed As Double            'Axial speed of the string
        Dim AxiMuVelRatio() As Double       'Axial friction factor per node including speed effects
        Dim BendAngleKJ As Double           'Current knuckle joint bend angle
        Dim StartElem As Integer
        Dim ClChanged As Boolean            'Flag indicating a centralizer changed the effective OD
        Dim nPtsCL() As Integer             'Number of points on each centralizer spring curve
        Dim kk As Integer
        Dim DeStabForce As Double
        Dim DeStabOffset As Double
        Dim DeStabPeriod As Double
        Dim dynamic As Integer
        Dim ErrCode As Integer
        Dim NodeMaxF As Integer             'Node for which max cumulative force error was applied
        Dim Fa1 As Double                   'Axial force at current element
        Dim Err As Double                   'Cumulative force error
        Dim flag As Integer
        Dim Theta1 As Double
        Dim Gamma1 As Double
        Dim HoleID As Double
        Dim DOFIdx() As Integer
        Dim it As Integer                   'Number of iterations it=1,2,3... so on
        Dim MaxIt As Integer
        Dim Kcalc(,) As Double
        Dim Kcenterline As Double
        Dim Khold As Double                 'Holding value for FEA
        Dim Kdyn(,) As Double
        Dim KGdyn(,,) As Double
        Dim Fadiff As Double
        Dim Ktotal(,) As Double
        Dim KYZLmin As Double
        Dim KYZLmult As Double
        Dim LastErr As Double               'Force error of the previous iteration
        Dim LastYZ() As Integer
        Dim xref As Integer
        Dim MaxBendErr As Double
        Dim MaxErr As Double                'Maximum allowable error
        Dim MaxInc As Integer
        Dim MinKJBSRF As Double
        Dim ii As Integer
        Dim jj As Integer
        Dim ni As Integer                   'temporary array index variable
        Dim nCL As Integer
        Dim nCLTypes As Integer
        Dim nDOF As Integer
        Dim nHolePts As Integer
        Dim nKJ As Integer
        Dim nNodes As Integer
        Dim nTows As Integer
        Dim Rdyn(,) As Double
        Dim Rloc0(,) As Double
        Dim Rtotal() As Double
        Dim SRF As Double
        Dim TanMuVelRatio() As Double       'Tangential friction factor per node including speed effects
        Dim HoleDummy As Double
        Dim NodeErr As Double
        Dim ElChanged As Boolean
        Dim ElemChanged As Boolean          'Flag indicating changes to BSRF or KYZL array
        Dim KJChanged As Boolean
        Dim dx As Double, dy As Double, dz As Double
        Dim Ferrmax As Double
        Dim ErrRatio As Double
        Dim WCFtmp As Double
        Dim ibeg As Integer
        Dim iend As Integer
        Dim bvect() As Double
        Dim Ktrans As Double                'Transverse force constant
        Dim UseHBL As Boolean = False
        Dim PreserveArrays As Boolean = False
        Dim VtMinEa As Double = -1 'this denotes VtMin for each element
        ' Per-element projections for dynamic stiffness: indices 0 to 2 pair lateral axes and
        ' index 3 carries torsion. BeamElement fills them.
        Dim TxTTdyn(nElem - 1, 3, 2, 2) As Double
        ' Axial forces at the start of each pass, compared with the new values to measure
        ' convergence.
        Dim Fx0(nElem) As Double

        ' Without Secure(1) nothing is computed, and the caller sees 999 as the error code.
        If isecure <> 1 Then
            IntVars(5) = 999
            Exit Sub
        End If

        ' Six DOF per node, so 10 elements give 11 nodes and 66 unknowns.
        nNodes = nElem + 1
        nDOF = nNodes * 6

        'Transfer values from IO arrays to local working values
        Khold = RealVars(0)
        ' RealVars layout: 0 holding stiffness, 1 axial stiffness factor, 2 axial speed, 3 error,
        ' 4 tolerance, 5, 6 and 9 destabilizing force, period and phase, 7 centerline stiffness, 8
        ' minimum knuckle factor, and optionally 10 to 12.
        SRF = RealVars(1)
        AxialSpeed = RealVars(2)
        Err = RealVars(3)
        MaxErr = RealVars(4)
        DeStabForce = RealVars(5)
        DeStabPeriod = RealVars(6)
        Kcenterline = RealVars(7)
        MinKJBSRF = RealVars(8)
        DeStabOffset = RealVars(9)
        ' VtMin and VtMax are replaced only when both are present and VtMin does not exceed VtMax.
        ' Otherwise the values from the previous call, or the field defaults, stay.
        If UBound(RealVars) >= 11 Then
            If RealVars(10) <= RealVars(11) Then
                VtMin = RealVars(10)
                VtMax = RealVars(11)
            End If
        End If
        ' When the centerline stiffness is positive, this value is returned in RealVars(4) in
        ' place of the tolerance.
        If UBound(RealVars) >= 12 Then
            VtMinEa = RealVars(12)
        Else
            VtMinEa = -1
        End If

        ' IntVars layout: 1 tow count, 2 knuckle joints, 3 centralizers, 4 iteration count out, 5
        ' error code, 6 dynamic flag, 7 iteration cap, 8 start element, 9 centralizer types, 10
        ' hole points, 11 buckling switch, and optionally 12 array preservation.
        nTows = IntVars(1)
        nKJ = IntVars(2)
        nCL = IntVars(3)
        it = IntVars(4)
        ErrCode = IntVars(5)
        dynamic = IntVars(6)
        MaxIt = IntVars(7)
        StartElem = IntVars(8)
        nCLTypes = IntVars(9)
        nHolePts = IntVars(10)
        ' Any nonzero value enables the buckling checks. The buckling branch later writes −4 here,
        ' which still reads as enabled on the next call.
        UseHBL = (IntVars(11) <> 0)
        If UBound(IntVars) >= 12 Then
            PreserveArrays = (IntVars(12) <> 0)
        End If

        'Constructing the arrays for the first time
        'NOTE: ReDim Preserve does not work if the second/third/etc. dimension
        'is not changed at the same time.

        If Not PreserveArrays Then
            ' Fresh zeroed arrays. Arrays passed ByRef, such as Rloc, Uloc, KYZL and WCF, are
            ' rebound in the caller too, so after the call the caller sees the new arrays and has
            ' lost any earlier contents.
            ReDim mFaWCF(nNodes - 1), mFtWCF(nNodes - 1), mMu(nNodes - 1), mTheta(nNodes - 1), mGamma(nNodes - 1)
            ReDim mThetaElem(nElem - 1), mGammaElem(nElem - 1), mTheta0(nNodes - 1), mGamma0(nNodes - 1)
            ' The helper rebuilds two- and three-dimensional arrays because ReDim Preserve may
            ' change only the last dimension.
            MyRedim2(mThetaHT, nNodes - 1, 1, False)
            ReDim AxiMuVelRatio(nNodes - 1), TanMuVelRatio(nNodes - 1)
            ' With no knuckle joints nKJ−1 is −1, which yields an empty array rather than an
            ' error.
            MyRedim2(mKJHist, nKJ - 1, 1, False)
            ReDim mCLhist(nCL - 1)
            MyRedim3(mKL, nElem - 1, 11, 11, False)
            MyRedim3(mKG, nElem - 1, 11, 11, False)
            MyRedim3(mT, nElem - 1, 11, 11, False)
            MyRedim3(mTxTT, nElem - 1, 2, 2, False)
            ReDim mKYZweight(nNodes - 1), mKYZnormal(nNodes - 1)
            MyRedim2(mRLStraight, nElem - 1, 11, False)
            ReDim mPhi(nNodes - 1), mBuckWCF(nElem - 1)
            ReDim nPtsCL(nCLTypes - 1), DOFIdx(nDOF - 1)
            ' Band storage for the global stiffness. Each of the nDOF rows keeps 23 columns:
            ' column 11 is the diagonal, with 11 neighbours on each side, which covers one
            ' element's 12 coupled DOF.
            MyRedim2(Kcalc, nDOF - 1, 22, False)
            MyRedim3(KGdyn, nElem - 1, 11, 11, False)
            MyRedim2(Ktotal, nDOF - 1, 22, False)
            ReDim Rtotal(nDOF - 1), LastYZ(nNodes - 1)
            MyRedim2(Rdyn, nElem - 1, 11, False)
            MyRedim2(Kdyn, nElem - 1, 11, False)
            ReDim BHARadius(nNodes - 1), RC(nNodes - 1), KJBendAngle(nKJ - 1)
            ' Local forces are stored DOF by element here, the transpose of the element-by-DOF
            ' layout of mRLStraight.
            MyRedim2(Rloc, 11, nElem - 1, False)
            ReDim KYZL(nNodes - 1), KYZinc(nNodes - 1)
            MyRedim3(Uloc, 11, nElem - 1, 2, False)
            ReDim Utotal(nDOF - 1), WCF(nNodes - 1), RDL(nNodes - 1), Fx(1, nNodes - 1), mWCFy(nNodes - 1), mWCFz(nNodes - 1)
        Else
            ' Keeps contents from the previous call, which dynamic runs need for the displacement
            ' history in Uloc and the axial forces in Fx.
            ReDim Preserve mFaWCF(nNodes - 1), mFtWCF(nNodes - 1), mMu(nNodes - 1), mTheta(nNodes - 1), mGamma(nNodes - 1)
            ReDim Preserve mThetaElem(nElem - 1), mGammaElem(nElem - 1), mTheta0(nNodes - 1), mGamma0(nNodes - 1)
            MyRedim2(mThetaHT, nNodes - 1, 1, True)
            ReDim Preserve AxiMuVelRatio(nNodes - 1), TanMuVelRatio(nNodes - 1)
            MyRedim2(mKJHist, nKJ - 1, 1, True)
            ReDim Preserve mCLhist(nCL - 1)
            MyRedim3(mKL, nElem - 1, 11, 11, True)
            MyRedim3(mKG, nElem - 1, 11, 11, True)
            MyRedim3(mT, nElem - 1, 11, 11, True)
            MyRedim3(mTxTT, nElem - 1, 2, 2, True)
            ReDim Preserve mKYZweight(nNodes - 1), mKYZnormal(nNodes - 1)
            MyRedim2(mRLStraight, nElem - 1, 11, True)
            ReDim Preserve mPhi(nNodes - 1), mBuckWCF(nElem - 1)
            ReDim Preserve nPtsCL(nCLTypes - 1), DOFIdx(nDOF - 1)
            MyRedim2(Kcalc, nDOF - 1, 22, True)
            MyRedim3(KGdyn, nElem - 1, 11, 11, True)
            MyRedim2(Ktotal, nDOF - 1, 22, True)
            ReDim Preserve Rtotal(nDOF - 1), LastYZ(nNodes - 1)
            MyRedim2(Rdyn, nElem - 1, 11, True)
            MyRedim2(Kdyn, nElem - 1, 11, True)
            ReDim Preserve BHARadius(nNodes - 1), RC(nNodes - 1), KJBendAngle(nKJ - 1)
            MyRedim2(Rloc, 11, nElem - 1, True)
            ReDim Preserve KYZL(nNodes - 1), KYZinc(nNodes - 1)
            MyRedim3(Uloc, 11, nElem - 1, 2, True)
            ReDim Preserve Utotal(nDOF - 1), WCF(nNodes - 1), RDL(nNodes - 1), Fx(1, nNodes - 1)
            ReDim Preserve mWCFy(nNodes - 1), mWCFz(nNodes - 1)
        End If

        ' Copy of the local forces as they came in, handed to CalcTorque at the end.
        Rloc0 = CType(Rloc.Clone, Double(,))
        If dynamic <> 1 Then ReDim Fx(1, nNodes - 1)

        Try
            ' Hole lookups fill clearance, wall spring scale, BHA radius, friction and angles per
            ' node at the deformed depth. Dynamic steps keep the values already held.
            If dynamic = 0 AndAlso nHolePts > 0 Then
                CalcRC(nNodes, nHolePts, HoleData, BHAODgeom, weight, dynamic, Depth, mKYZnormal, mKYZweight, RC,
                       BHARadius, HoleID, mMu, mTheta, mGamma, mThetaHT, DegToRad, Kcenterline)
            End If
            ' Array.Copy needs the target to be at least as long as the source; both were sized to
            ' nNodes above.
            Array.Copy(mTheta, mTheta0, mTheta.Length)
            Array.Copy(mGamma, mGamma0, mGamma.Length)
            For ii = 0 To nElem - 1
                ' Element inclination is the mean of its two end nodes, while azimuth takes the
                ' start node's value. This way an azimuth step across ±180° is not averaged into a
                ' wrong direction.
                mThetaElem(ii) = (mTheta(ii) + mTheta(ii + 1)) / 2
                mGammaElem(ii) = mGamma(ii)
            Next
            ' Pre-bend loads depend on the angles just set, so this call must follow the hole
            ' lookup and precede the soft-string pass and assembly.
            If mBendRlStraight Then
                StraightR(nElem, E, I, L, mTheta, mGamma, mGammaElem, Utotal, mRLStraight, BSRF, BendAngle, BendDirection,
                          DegToRad, HingeMom)
            End If
            ' The soft-string pass sets the starting axial forces in Fx row 0 and the axial
            ' friction. The first iteration uses those forces in each element's stiffness.
            SoftStringTFM(nNodes, weight, Mu, MuFactAx, AxialSpeed, RPM, BHAODgeom, BHARadius, RlApplied, UseHBL, Kcenterline,
                          HBL, RC, E, I, L, AddWCF, Fx)
        Catch ex As System.DivideByZeroException
            ' Rethrowing keeps the original exception and stack. Each lower routine raises
            ' DivideByZeroException with a message naming the likely zero input.
            Throw
        End Try

        If dynamic = 1 Then
            Try
                ' Builds inertial and damping loads and the effective stiffness from the three
                ' displacement slots of Uloc.
                FDRKCalcLoc(nNodes, nElem, nDOF, mT, Uloc, dt, Rdyn, Kdyn, KGdyn, Mass, Damping, RotInertia)
            Catch ex As System.DivideByZeroException
                Throw
            End Try
            ' Shifts the history back one step: slot 0 becomes the oldest, slot 1 the previous
            ' solution, and slot 2 is left for this step's result.
            For ii = 0 To nElem - 1
                For jj = 0 To 11
                    Uloc(jj, ii, 0) = Uloc(jj, ii, 1)
                    Uloc(jj, ii, 1) = Uloc(jj, ii, 2)
                Next
            Next
        End If

        'Construct holding value adjustment matrix
        ConstructKInit(nElem, nDOF, mKG, Ktotal)

        ' MaxInc caps same-direction wall spring steps and KYZLmult is the step growth and shrink
        ' factor. KYZLmin is the smallest working spring factor, and MaxBendErr is the knuckle
        ' angle tolerance in degrees.
        MaxInc = 2
        KYZLmult = 1.6
        KYZLmin = 0.0001
        MaxBendErr = 0.1
        ErrCode = 0
        ' The incoming error from RealVars(3) is discarded; from here Err holds this run's largest
        ' clearance overshoot.
        Err = 0

        ' Each pass is one linear solve. The exits below stop the loop early on convergence or
        ' runaway compression, or at MaxIt.
        For it = 1 To MaxIt

            ElemChanged = False
            For ii = 0 To nElem - 1
                ElChanged = False

                'Current KJ measure and correction
                If KJxref(ii) >= 0 Then
                    xref = KJxref(ii)
                    ' The bend angle in degrees is the magnitude of the difference between end and
                    ' start rotations about the two lateral axes. On the first pass, slot 2 holds
                    ' the last solution or zeros.
                    BendAngleKJ = Math.Sqrt((Uloc(10, ii, 2) - Uloc(4, ii, 2)) ^ 2 + (Uloc(11, ii, 2) - Uloc(5, ii, 2)) ^ 2) / DegToRad
                    KJBendAngle(xref) = BendAngleKJ
                    ' And binds tighter than Or. A bend above the limit therefore always triggers
                    ' the adjustment, while a bend below it does so only while the factor is still
                    ' above its minimum.
                    If BendAngleKJ > KJMaxAngle(xref) + MaxBendErr Or BendAngleKJ < KJMaxAngle(xref) - MaxBendErr And BSRF(ii) > MinKJBSRF Then
                        KnuckleJoint(it, xref, BendAngleKJ, KJMaxAngle(xref), MaxBendErr, MinKJBSRF, mKJHist, BSRF(ii), ElChanged)
                    End If
                End If

                ' An element is rebuilt on the first pass, when its knuckle factor changed, or
                ' when its start node's axial force moved by more than 0.01% of yield since the
                ' last build. A yield force of 500000 lbf sets a 50 lbf threshold.
                If it = 1 Or ElChanged Or Math.Abs(Fx(0, ii) - Fx(1, ii)) > 0.0001 * YieldFor(ii) Then
                    ElChanged = True
                    ElemChanged = True
                    Theta1 = mThetaElem(ii)
                    Gamma1 = mGammaElem(ii)
                    ' Element axial force is the mean of its two nodes; negative values are
                    ' compression.
                    Fa1 = (Fx(0, ii) + Fx(0, ii + 1)) / 2
                    ' Compression is dropped from the element stiffness unless snubbing is on or
                    ' hole data exist.
                    If Not mSnubbing And nHolePts <= 0 AndAlso Fa1 < 0 Then
                        Fa1 = 0
                    End If
                    Try
                        ' The same second moment and shear area are passed for both bending
                        ' planes, so BeamElement copies the first plane's terms to the second.
                        BeamElement(E(ii), G(ii), J(ii), A(ii), AShear(ii), AShear(ii), L(ii), I(ii), I(ii), Theta1, Gamma1,
                                    mKL, mKG, mT, SRF, Khold, FixDOF, mTxTT, TxTTdyn, DegToRad, BSRF(ii),
                                    Fa1, ii, nElem, it, dynamic)
                    Catch ex As System.DivideByZeroException
                        Throw
                    End Try
                    ' Records the start-node force the element was built with, for the change test
                    ' on the next pass.
                    Fx(1, ii) = Fx(0, ii)
                End If
            Next

            ' Reassembled only when some element changed, since assembly reads every element
            ' matrix.
            If ElemChanged Then ConstructKInit(nElem, nDOF, mKG, Ktotal)

            'Calculating Kyz
            Try
                ' Wall springs are tuned from the previous pass's lateral displacement and
                ' clearance, so they lag the solve by one pass. ConstructKFinal then works on a
                ' copy of Ktotal, so wall and dynamic terms do not accumulate across passes.
                FindKYZL(it, nNodes, KYZL, mKYZweight, KYZinc, KYZLmin, RDL, RC, LastYZ, KYZLmult, MaxInc, FixDOF,
                         Err, MaxErr, LastErr, Kcenterline, dynamic)
            Catch ex As System.DivideByZeroException
                Throw
            End Try

            'Construct final total K matrix
            ConstructKFinal(nElem, nDOF, Ktotal, KYZL, mKYZnormal, Kdyn, mTxTT, TxTTdyn, Kcalc, dynamic, KGdyn)

            'Applied loads
            AppliedForces(it, nNodes, nElem, nDOF, mT, RlApplied, mRgApplied, mFaWCF, Rtotal, mRLStraight, weight, mFtWCF,
                          BHARadius, mPhi, KYZL, Kcenterline, Depth, DeStabForce, DeStabPeriod, DeStabOffset, dynamic, Rdyn)
            ' The load vector above is rebuilt every pass because friction, inertial loads and the
            ' destabilizing force depend on the current state. Round-off sized loads below 1e−9
            ' are cleared.
            For ii = 0 To nDOF - 1
                If Math.Abs(Rtotal(ii)) < 0.000000001 Then Rtotal(ii) = 0
            Next
            ' BandedSolve overwrites its right-hand side with the solution, so Utotal receives a
            ' copy of the loads and comes back as the global displacements.
            Utotal = CType(Rtotal.Clone, Double())
            mData = CType(Rtotal.Clone, Double())

            'BC implementation and Solver
            flag = 0
            Try
                ' Eleven band columns on each side of the diagonal inside a 23-column row.
                BandedSolve(Kcalc, nDOF, 11, 11, nDOF, 23, 11, flag, Utotal)
            Catch ex As System.DivideByZeroException
                Throw
            End Try

            ' Local forces are rebuilt from zero every pass.
            ReDim Rloc(11, nElem - 1)
            For ii = 0 To nElem - 1
                For jj = 0 To 11
                    Uloc(jj, ii, 2) = 0
                Next jj
                ' Element ii's global DOF start at 6·ii, and its 12 DOF overlap the next element's
                ' first six, so each shared node feeds both elements.
                For kk = 0 To 11
                    ni = ii * 6 + kk
                    For jj = 0 To 11
                        Uloc(jj, ii, 2) = Uloc(jj, ii, 2) + mT(ii, kk, jj) * Utotal(ni)
                    Next jj
                Next kk
                ' Local force is the local stiffness times the local displacement, plus wall
                ' stiffness on the lateral translation diagonals and pre-bend moments on the
                ' rotational diagonals. The diagonal test makes each extra term enter once per
                ' DOF.
                For kk = 0 To 11
                    For jj = 0 To 11
                        Ktrans = 0
                        Fadiff = 0
                        If jj = kk Then
                            If jj = 1 Or jj = 2 Then
                                Fadiff = KYZL(ii) * mKYZnormal(ii)
                                If (ii = 0) Then
                                    ' At the string's first node, and at its last node below, the
                                    ' wall term used in force recovery is halved.
                                    Fadiff = Fadiff / 2
                                End If
                            ElseIf jj = 7 Or jj = 8 Then
                                Fadiff = KYZL(ii + 1) * mKYZnormal(ii + 1)
                                If (ii = nElem - 1) Then
                                    Fadiff = Fadiff / 2
                                End If
                            ElseIf jj = 4 Or jj = 5 Then
                                Ktrans = mRLStraight(ii, jj)
                            ElseIf jj = 10 Or jj = 11 Then
                                Ktrans = mRLStraight(ii, jj)
                            End If
                        End If
                        Rloc(jj, ii) = Rloc(jj, ii) + (Uloc(kk, ii, 2) * (mKL(ii, jj, kk) + Fadiff) + Ktrans)
                    Next jj
                Next kk
                ' Adds the axial pre-bend entries, which the diagonal loop above skips.
                Rloc(0, ii) = Rloc(0, ii) + mRLStraight(ii, 0)
                Rloc(6, ii) = Rloc(6, ii) + mRLStraight(ii, 6)
            Next

            ' Keeps the previous pass's error for FindKYZL's adaptive minimum.
            LastErr = Err
            Err = 0
            'WCF must be re-initialized, otherwise it will carry forward old values.
            ReDim WCF(nNodes - 1)

            '------------------------------------------------------------
            'Buckling in Tube elements
            '------------------------------------------------------------
            If UseHBL AndAlso Kcenterline <> 0 Then
                ' Runs only with the buckling switch on and a nonzero centerline stiffness. An
                ' element whose local end axial force is below its helical buckling load gets a
                ' contact force RC·F²/(4EI)·L, split evenly between its nodes. RC of 1 in, F of
                ' −20000 lbf, EI of 3e8 lbf·in² and L of 360 in give 120 lbf; −4 is written to
                ' IntVars(11).
                ReDim mBuckWCF(nElem - 1)
                For ii = 0 To nElem - 1
                    If Rloc(6, ii) < HBL(ii) Then
                        IntVars(11) = -4
                        mBuckWCF(ii) = RC(ii) * Rloc(6, ii) ^ 2 / (4 * E(ii) * I(ii)) * L(ii)
                        WCF(ii) = WCF(ii) + mBuckWCF(ii) / 2
                        WCF(ii + 1) = WCF(ii + 1) + mBuckWCF(ii) / 2
                    End If
                Next
            End If

            For ii = 0 To nNodes - 1
                Try
                    ' Sets each node's lateral distance from the hole axis and its direction, and
                    ' splits its friction ratio into axial and tangential shares.
                    DispVeloc(ii, nElem, nNodes, Uloc, dynamic, dt, AxialSpeed, RPM, BHAODgeom, BHARadius(ii), PI,
                              mMu, MuFactAx, MuFactTan, RDL(ii), mPhi(ii), AxiMuVelRatio(ii), TanMuVelRatio(ii), it, VtMin, VtMax)
                Catch ex As System.DivideByZeroException
                    Throw
                End Try
            Next ii

            For ii = 0 To nNodes - 1
                ' Wall force from the spring is distance times spring factor times scale. Interior
                ' nodes not held laterally take twice this, matching the half scale CalcRC gives
                ' them, and the larger of this and any buckling share is kept.
                WCFtmp = RDL(ii) * KYZL(ii) * mKYZnormal(ii)
                If (FixDOF(1, ii) = 0 And FixDOF(2, ii) = 0) AndAlso (Not ii = 0 And Not ii = nNodes - 1) Then
                    WCFtmp = WCFtmp * 2
                End If
                If WCFtmp > WCF(ii) Then WCF(ii) = WCFtmp

                ' Axial displacement is in inches. End nodes take their single element end over
                ' 12, and interior nodes average the two element ends, hence the 24.
                If ii = 0 Then
                    Depth(ii, 1) = Depth(ii, 0) + Uloc(0, ii, 2) / 12
                ElseIf ii = nNodes - 1 Then
                    Depth(ii, 1) = Depth(ii, 0) + Uloc(6, ii - 1, 2) / 12
                Else
                    Depth(ii, 1) = Depth(ii, 0) + (Uloc(6, ii - 1, 2) + Uloc(0, ii, 2)) / 24
                End If
            Next

            ClChanged = False

            'Centralizers
            If nCL > 0 Then
                ' Centralizers depend on the current lateral position and can change the effective
                ' OD, which then needs a fresh clearance lookup.
                For ii = 0 To nElem - 1
                    If CLxref(ii) >= 0 Then
                        xref = CLxref(ii)
                        Try
                            ' Only the hole ID is needed here; the other outputs all go to a
                            ' shared dummy.
                            HoleInfo(nHolePts, Depth(ii, 1), DegToRad, HoleData, HoleID, HoleDummy, HoleDummy, HoleDummy, HoleDummy)
                        Catch ex As System.DivideByZeroException
                            Throw
                        End Try
                        ' Fresh arrays hold 0, so the curve is built on the first pass and
                        ' afterwards only when the hole ID at the centralizer changes.
                        If mCLhist(xref) <> HoleID Then
                            mCLhist(xref) = HoleID
                            Try
                                ' Spring curve, arm count, offset and width are picked by the
                                ' centralizer's type, while the curve is stored under the
                                ' centralizer's own index. The point count found is written back
                                ' into nPtsCL.
                                CentralizerArmCalc(CLtype(xref), xref, CLoffset(CLtype(xref)), CLnumarms(CLtype(xref)),
                                                   nPtsCL(CLtype(xref)), CLarmwidth(CLtype(xref)), HoleID / 2, CLRFvsRP, PI, CLcurve)
                            Catch ex As System.DivideByZeroException
                                Throw
                            End Try
                        End If

                        Try
                            ' May rewrite the element's start OD and the contact forces of its two
                            ' nodes, and sets ClChanged when the effective OD moves.
                            Centralizer(it, ii, xref, RDL, BHAODgeom(ii, 0), HoleID, CLcurve, WCF, MaxErr, ClChanged)
                        Catch ex As System.DivideByZeroException
                            Throw
                        End Try
                        ' Keeps the element's end OD equal to the centralizer's effective OD, so
                        ' clearance at both nodes uses it.
                        BHAODgeom(ii, 1) = BHAODgeom(ii, 0)
                        If ClChanged Then
                            Try
                                ' A changed effective OD changes clearance and wall spring scale,
                                ' so the lookup is repeated for every node.
                                CalcRC(nNodes, nHolePts, HoleData, BHAODgeom, weight, dynamic, Depth, mKYZnormal,
                                       mKYZweight, RC, BHARadius, HoleID, mMu, mTheta, mGamma, mThetaHT, DegToRad, Kcenterline)
                            Catch ex As System.DivideByZeroException
                                Throw
                            End Try
                        End If
                        ' Stops after the highest centralizer index, which assumes centralizers
                        ' are numbered in element order.
                        If xref >= nCL - 1 Then Exit For

                    End If
                Next
            End If

            'Custom additions and friction components
            For ii = 0 To nNodes - 1
                ' Custom contact force is added only at nodes already in contact, taken as more
                ' than 0.1 lbf.
                If WCF(ii) > 0.1 Then WCF(ii) = WCF(ii) + AddWCF(ii)
                ' Axial friction takes the opposite sign of its ratio and tangential friction the
                ' same sign; both scale with the full contact force.
                mFaWCF(ii) = -WCF(ii) * AxiMuVelRatio(ii)
                mFtWCF(ii) = WCF(ii) * TanMuVelRatio(ii)

                CalcWCFComponents(WCF(ii), Uloc, nNodes, ii, mWCFy(ii), mWCFz(ii))

                ' Tracks the largest amount by which a node in contact, or pushed past the wall,
                ' overshoots its clearance. A node replaces Err only when its overshoot is larger,
                ' so Err ends at the maximum and NodeMaxF at that node.
                If nHolePts > 0 AndAlso (KYZL(ii) > KYZLmin Or RDL(ii) > RC(ii)) AndAlso RDL(ii) - RC(ii) > Math.Abs(Err) Then
                    If Kcenterline > 0 Then
                        Err = Math.Abs(RC(ii) - RDL(ii))
                    Else
                        Err = Math.Abs(RC(ii) - RDL(ii))
                    End If
                    NodeMaxF = ii
                End If
            Next

            ' Snapshot taken before axial forces are recomputed, for the convergence test below.
            For ii = 0 To nNodes - 1
                Fx0(ii) = Fx(0, ii)
            Next
            ' Weight shares per element, built back from the last node: b(last)=2·w(last) and
            ' b(i)=2·w(i+1)−b(i+1). Node weights of 100, 200, 200 and 100 give 200 for each of the
            ' three elements. The shares stay zero for schemes 0 and 1.
            ReDim bvect(nElem - 1)
            If Not Ver = 0 And Not Ver = 1 Then
                bvect(nElem - 1) = 2 * weight(nNodes - 1)
                For ii = nElem - 2 To 0 Step -1
                    bvect(ii) = 2 * weight(ii + 1) - bvect(ii + 1)
                Next
            End If

            ' With the first node fixed axially, that node's friction is added to its force;
            ' otherwise friction is removed from the last node. Interior nodes take the mean of
            ' the end force of the element before and the negated start force of the element
            ' after.
            If FixDOF(0, 0) > 0 Then
                If Ver = 0 Then
                    Fx(0, 0) = Rloc(6, 0) + mFaWCF(0)

                    For ii = 1 To nNodes - 2
                        Fx(0, ii) = (Rloc(6, ii - 1) - Rloc(0, ii)) / 2
                    Next
                    Fx(0, nNodes - 1) = Rloc(6, nElem - 1)
                ElseIf Ver = 1 Then
                    ' Scheme 1 extrapolates each end node by half the difference to the
                    ' neighbouring element and pairs indices the other way at interior nodes.
                    Fx(0, 0) = Rloc(6, 0) + (Rloc(6, 0) - Rloc(6, 1)) / 2
                    For ii = 1 To nNodes - 2
                        Fx(0, ii) = (Rloc(6, ii) - Rloc(0, ii - 1)) / 2
                    Next
                    Fx(0, nNodes - 1) = Rloc(6, nElem - 1) + (Rloc(6, nElem - 1) - Rloc(6, nElem - 2)) / 2
                Else
                    ' The general scheme adds the cosine of each element's inclination times half
                    ' its weight share to the element's end force, and takes the free end straight
                    ' from the applied load.
                    For ii = 0 To nElem - 1
                        Fx(0, ii) = Rloc(6, ii) + Math.Cos(mThetaElem(ii) * DegToRad) * bvect(ii) / 2
                    Next
                    Fx(0, nNodes - 1) = RlApplied(0, nNodes - 1)
                End If
            Else
                If Ver = 0 Then
                    Fx(0, 0) = Rloc(6, 0)
                    For ii = 1 To nNodes - 2
                        Fx(0, ii) = (Rloc(6, ii - 1) - Rloc(0, ii)) / 2
                    Next
                    Fx(0, nNodes - 1) = Rloc(6, nElem - 1) - mFaWCF(nNodes - 1)
                ElseIf Ver = 1 Then
                    Fx(0, 0) = Rloc(6, 0) + (Rloc(6, 0) - Rloc(6, 1)) / 2
                    For ii = 1 To nNodes - 2
                        Fx(0, ii) = (Rloc(6, ii) - Rloc(0, ii - 1)) / 2
                    Next
                    Fx(0, nNodes - 1) = Rloc(6, nElem - 1) + (Rloc(6, nElem - 1) - Rloc(6, nElem - 2)) / 2
                Else
                    Fx(0, 0) = RlApplied(0, 0)
                    For ii = 0 To nElem - 1
                        Fx(0, ii + 1) = Rloc(6, ii) + Math.Cos(mThetaElem(ii) * DegToRad) * bvect(ii) / 2
                    Next
                End If
            End If

            ' Tortuosity adds an equivalent contact force from each element's freshly updated
            ' axial force. Friction and force components are then recomputed at both nodes it
            ' touches.
            If nHolePts > 0 And mIncludeTortuosity Then
                For ii = 0 To nElem - 1
                    'The tortuosity force is added as an equivalent WCF
                    'and each node gets half the WCF of the element to the left
                    'and to the right
                    WCFtmp = CalcCapstanWCF(Depth(ii, 1), Depth(ii + 1, 1), Fx(0, ii), Fx(0, ii + 1),
                                            (BHAODgeom(ii, 0) + BHAODgeom(ii, 1)) / 2, nHolePts,
                                            HoleData, mTortDataRowCnt, mTortDepthFrom, mTortDepthTo, mTortPeriod, mTortAmplitude)
                    WCF(ii) = WCF(ii) + WCFtmp / 2
                    WCF(ii + 1) = WCF(ii + 1) + WCFtmp / 2

                    'NOTE:  Tortuosity forces misaligned slightly with WCFy and WCFz in this implementation
                    mFaWCF(ii) = -WCF(ii) * AxiMuVelRatio(ii)
                    mFtWCF(ii) = WCF(ii) * TanMuVelRatio(ii)
                    mFaWCF(ii + 1) = -WCF(ii + 1) * AxiMuVelRatio(ii + 1)
                    mFtWCF(ii + 1) = WCF(ii + 1) * TanMuVelRatio(ii + 1)

                    CalcWCFComponents(WCF(ii), Uloc, nNodes, ii, mWCFy(ii), mWCFz(ii))
                    CalcWCFComponents(WCF(ii + 1), Uloc, nNodes, ii + 1, mWCFy(ii + 1), mWCFz(ii + 1))
                Next
            End If


            ' New angles come from each element's displaced chord: axial length L plus the change
            ' in axial displacement, against the lateral change. With dx of 360, dy of 0 and dz of
            ' 0.5 in, inclination is about 0.08° and azimuth 90°.
            For ii = 0 To nElem - 1
                ibeg = 6 * ii
                iend = 6 * (ii + 1)
                dx = L(ii) + Utotal(iend) - Utotal(ibeg)
                dy = Utotal(iend + 1) - Utotal(ibeg + 1)
                dz = Utotal(iend + 2) - Utotal(ibeg + 2)
                mTheta(ii) = Math.Atan2(Math.Sqrt(dy ^ 2 + dz ^ 2), dx) / DegToRad
                ' Lateral changes under 0.01 in count as zero, so a nearly straight element gets
                ' azimuth 0 rather than a noisy angle.
                If Math.Abs(dz) < 0.01 Then dz = 0
                If Math.Abs(dy) < 0.01 Then dy = 0
                If dy = 0 And dz = 0 Then
                    mGamma(ii) = 0
                Else
                    mGamma(ii) = Math.Atan2(dz, dy) / DegToRad
                End If
            Next
            ' The last node has no element after it, so it repeats the last element's angles.
            mTheta(nNodes - 1) = mTheta(nNodes - 2)
            mGamma(nNodes - 1) = mGamma(nNodes - 2)

            ' Elements take their start node's angles for the next pass.
            For ii = 0 To nElem - 1
                mThetaElem(ii) = mTheta(ii)
                mGammaElem(ii) = mGamma(ii)
            Next ii

            ' Convergence uses relative change for nodes above 10000 lbf and absolute change below
            ' that.
            Ferrmax = 0
            ErrRatio = 0

            For ii = 0 To nNodes - 1
                ' A force below −1e7 lbf ends the run with error code −13 and reports that node's
                ' change as the error.
                If it > 0 AndAlso Fx(0, ii) < -10000000.0# Then
                    ErrCode = -13
                    Err = Math.Abs(Fx(0, ii) - Fx0(ii))
                    Exit For
                End If
                If Math.Abs(Fx(0, ii)) > 10000.0# Then
                    NodeErr = Math.Abs((Fx(0, ii) - Fx0(ii)) / Fx0(ii))
                    If NodeErr > ErrRatio Then ErrRatio = NodeErr
                Else
                    NodeErr = Math.Abs(Fx(0, ii) - Fx0(ii))
                    If NodeErr > Ferrmax Then Ferrmax = NodeErr
                End If
            Next ii

            If ErrCode = -13 Then Exit For

            ' Knuckle joints are rechecked with the new rotations, so a bend still off target
            ' prevents an early exit.
            KJChanged = False
            If nKJ >= 1 Then
                For ii = 0 To nElem - 1
                    If KJxref(ii) >= 0 Then
                        xref = KJxref(ii)
                        BendAngleKJ = Math.Sqrt((Uloc(10, ii, 2) - Uloc(4, ii, 2)) ^ 2 + (Uloc(11, ii, 2) - Uloc(5, ii, 2)) ^ 2) / DegToRad
                        KJBendAngle(xref) = BendAngleKJ
                        If BendAngleKJ > KJMaxAngle(xref) + MaxBendErr Or BendAngleKJ < KJMaxAngle(xref) - MaxBendErr And BSRF(ii) > MinKJBSRF Then
                            KJChanged = True
                        End If
                        If xref >= nKJ - 1 Then Exit For  'Added to prevent reading beyond array bounds
                    End If
                Next
            End If

            ' With hole data and no positive centerline stiffness, the run ends once no knuckle
            ' joint or centralizer changed and the clearance overshoot is within MaxErr.
            If Not KJChanged AndAlso Not ClChanged AndAlso Kcenterline <= 0 AndAlso (nHolePts > 0 And Math.Abs(Err) <= MaxErr) Then
                Exit For
            End If
            ' With a positive centerline stiffness, convergence is judged by axial force, never on
            ' the first pass. It requires a relative change under 0.1% among large forces, or,
            ' with no large forces, an absolute change under 10 lbf.
            If Kcenterline > 0 Then
                If it > 1 AndAlso ErrRatio > 0 AndAlso ErrRatio < 0.001 Then Exit For
                If it > 1 AndAlso ErrRatio = 0 AndAlso Ferrmax < 10 Then Exit For
            End If
            ' Leaving by Exit For keeps it at MaxIt. Falling out of the loop would leave it one
            ' higher, so IntVars(4) reports MaxIt rather than MaxIt+1.
            If it >= MaxIt Then Exit For
        Next it

        'Calculate Stretch in ft, WCF in lbf/ft, & Torque in in*lbf
        CalcStretch(nNodes, L, A, E, Fx, FixDOF)
        ' Post-processing uses the axial and contact forces of the last pass.
        CalcWCFperFt(nElem, WCF, L)
        If mTorqueOverride Then
            ' Replaces the torsional and bending entries of Rloc and Uloc with values propagated
            ' from the applied torque.
            CalcTorque(nElem, BHARadius, RlApplied, E, G, I, J, L, BSRF, Rloc, Rloc0, Uloc)
        End If

        ' Hitting the cap adds 1 to the code, so a run that stopped at MaxIt with no other error
        ' reports 1.
        If it >= MaxIt AndAlso ErrCode <> -13 Then ErrCode = ErrCode + 1

        ' Returns the final overshoot. Slot 4 gets VtMinEa when the centerline stiffness is
        ' positive, and the tolerance otherwise.
        RealVars(3) = Err
        If Kcenterline > 0 Then
            RealVars(4) = VtMinEa
        Else
            RealVars(4) = MaxErr
        End If
        IntVars(4) = it
        IntVars(5) = ErrCode
    End Sub

    ''' <summary>
    ''' VerDate must have at least three elements.
    ''' </summary>
    Public Sub GetVersion(ByRef VerNum As Integer, ByRef VerDate() As Integer)
        VerNum = VERSION_NUM
        VerDate(0) = VERSION_YEAR
        VerDate(1) = VERSION_MONTH
        VerDate(2) = VERSION_DAY
    End Sub
    ''' <summary>
    ''' Only the value 1 lets CalcFEA run.
    ''' </summary>
    Public Sub Secure(ByRef input As Integer)
        isecure = input
    End Sub
    ''' <summary>
    ''' Builds a ten-row table for one centralizer: reveal radius, total arm contact force, and net
    ''' lateral force. The radius is stepped evenly from where an arm reaches the last spring curve
    ''' point up to a geometric limit. At each step, every arm's spring force is looked up from
    ''' RFvsRP, with deflection in column 0 and force in column 1, and resolved into components.
    ''' </summary>
    Public Sub CentralizerArmCalc(ByRef CLtype As Integer, ByRef CLnum As Integer, ByRef offset As Integer, ByRef nArms As Integer, ByRef nPts As Integer, ByRef w As Double, ByRef rh As Double, ByRef RFvsRP(,,) As Double, ByRef Pi As Double, ByRef CLCurve(,,) As Double)
        'Calculates centralizer reveal curve assuming the spring bows
        'to a fixed force every time it contacts the wall.

        Dim Alpha As Double
        Dim Alpha2 As Double
        Dim ThetaCL As Double       'Angle between CL center high side
        Dim FyArm As Double
        Dim FxArm As Double
        Dim WCF0 As Double
        Dim theta1 As Double        'Angle between upper arm and vertical
        Dim deltatheta As Double    'Angle between arms
        Dim Beta0 As Double
        Dim k As Integer
        Dim err As System.DivideByZeroException
        Dim i As Integer
        Dim RF As Double
        Dim Rmax As Double
        Dim Sterm As Double
        Dim Betaw As Double
        Dim totalWCF As Double      'Total WCF
        Dim totalFy As Double       'Total Force Y
        Dim totalFx As Double       'Total Force X
        Dim Rmid As Double
        Dim Rd As Double            'Reveal radius
        Dim Rcone As Double
        Dim Rt As Double            'Radius from hole center to arm/hole intersection
        Dim Rp As Double            'Distance from spring contact to spring center
        Dim deltar As Double
        Dim Beta As Double

        ' Thrown from several checks below, so its message lists each zero input that can lead to
        ' it.
        err = New System.DivideByZeroException("Division by zero in CentralizerArmCalc: nArms=0, CLRFvsRP(0,0,NCL)=0 & CLarmwidth=0, hole radius=0, or Alpha2=Betaw")

        'Determine how many points input
        nPts = 2
        ' Counts curve points from positive deflections in rows 2 to 4, overwriting the caller's
        ' nPts. The checks are independent, so a positive row 4 gives five points even after a
        ' zero row 3.
        If RFvsRP(2, 0, CLtype) > 0 Then
            nPts = 3
        End If
        If RFvsRP(3, 0, CLtype) > 0 Then
            nPts = 4
        End If
        If RFvsRP(4, 0, CLtype) > 0 Then
            nPts = 5
        End If

        ' Angular spacing of the arms; four arms give π/2. A nonzero offset rotates the first arm
        ' by half a spacing.
        deltatheta = 2 * Pi / nArms
        If nArms = 0 Then
            Throw err
        End If
        theta1 = 0
        If offset <> 0 Then theta1 = deltatheta / 2

        ' Smallest reveal radius sampled: the hole radius minus the last curve deflection, where
        ' the arm is fully deflected. It is clamped at zero.
        Rt = rh - RFvsRP(nPts - 1, 0, CLtype)
        If Rt < 0 Then Rt = 0
        ' Distance from the arm's centre to the edge of its width at the first curve deflection;
        ' Beta0 is the angle of that edge.
        deltar = Math.Abs(RFvsRP(0, 0, CLtype) ^ 2 + (w / 2) ^ 2)
        deltar = Math.Sqrt(deltar)
        Beta0 = RFvsRP(0, 0, CLtype) / deltar
        If deltar = 0 Then Throw err
        If Beta0 > 1 Then
            Beta0 = 1
        End If
        If Beta0 < -1 Then
            Beta0 = -1
        End If
        Beta0 = Math.Acos(Beta0)
        ThetaCL = theta1 - Beta0
        ' Largest reveal radius sampled, found from the first arm's angle against the hole wall
        ' and never less than Rt.
        Rcone = Math.Abs(rh ^ 2 - (deltar * Math.Sin(ThetaCL)) ^ 2)
        Rcone = Math.Sqrt(Rcone) - deltar * Math.Cos(ThetaCL)
        If Rcone < Rt Then Rcone = Rt

        ' Ten evenly spaced samples from Rt to Rcone; starting one step below makes the first
        ' sample Rt. An Rt of 0 and an Rcone of 0.9 give 0, 0.1, and so on up to 0.9.
        Rmid = (Rcone - Rt) / 9
        Rd = Rt - Rmid
        For k = 0 To 9
            Rd = Rd + Rmid
            totalWCF = 0
            totalFy = 0
            totalFx = 0
            theta1 = 0
            If offset <> 0 Then theta1 = deltatheta / 2
            For i = 0 To nArms - 1
                ' Distance from the offset centralizer centre to the hole wall along the arm
                ' direction, from the chord of a circle of radius rh. With Rd of 0 this equals rh.
                Rp = Math.Sqrt(rh ^ 2 - Rd ^ 2 * Math.Sin(theta1) ^ 2) - Rd * Math.Cos(theta1)
                Alpha = (Rp + Rd * Math.Cos(theta1)) / rh
                If rh = 0 Then Throw err
                If Alpha > 1 Then
                    Alpha = 1
                End If
                If Alpha < -1 Then
                    Alpha = -1
                End If
                ' π/2 − acos(x) equals asin(x), so Alpha is the angle whose sine is the clamped
                ' ratio.
                Alpha = Pi / 2 - Math.Acos(Alpha)
                Sterm = w / (2 * rh) + Math.Cos(Alpha)
                If Sterm > 1 Then
                    Sterm = 1
                End If
                If Sterm < -1 Then
                    Sterm = -1
                End If
                Betaw = Alpha - Math.Acos(Sterm)
                ' Spring deflection the arm can reach at this position, allowing for the arm
                ' width; negative values are clamped to zero.
                Rmax = Rp - 2 * rh * Math.Sin(Betaw / 2) * Math.Cos(Alpha - Betaw / 2)
                If Rmax < 0 Then
                    Rmax = 0
                End If
                ' Below the first curve point the arm carries the first point's force, beyond the
                ' last point it carries none, and between points FindRF interpolates.
                If Rmax <= RFvsRP(0, 0, CLtype) Then
                    RF = RFvsRP(0, 1, CLtype)
                    Rmax = RFvsRP(0, 0, CLtype)
                ElseIf Rmax > RFvsRP(nPts - 1, 0, CLtype) Then
                    RF = 0
                Else
                    Try
                        RF = FindRF(nPts, CLtype, Rmax, RFvsRP)
                    Catch
                        Throw
                    End Try
                End If
                ' The curve force is for the whole centralizer, so each arm carries an equal
                ' share.
                RF = RF / nArms
                If RF > 0 Then
                    deltar = Math.Sqrt((w / 2) ^ 2 + Rmax ^ 2)
                    Beta0 = Math.Acos(Rmax / deltar)
                    ' Angle of the arm edge against the wall, used to tilt the arm force away from
                    ' the radial direction.
                    Alpha2 = (deltar + Rd * Math.Cos(theta1 - Beta0)) / rh

                    If Alpha2 > 1 Then
                        Alpha2 = 1
                    End If
                    If Alpha2 < -1 Then
                        Alpha2 = -1
                    End If
                    Alpha2 = Pi / 2 - Math.Acos(Alpha2)
                    Beta = Pi / 2 - Alpha2 + Beta0

                    ' Near a perpendicular contact the tilt is dropped, so the cosine below is 1.
                    If Alpha >= Pi / 2 * 0.995 And Alpha <= Pi / 2 * 1.005 Then Beta = 0
                    ' Contact force needed to carry the radial spring force at tilt Beta; an
                    ' infinite or NaN result throws.
                    WCF0 = RF / Math.Cos(Beta)
                    If Double.IsInfinity(WCF0) Or Double.IsNaN(WCF0) Then
                        Throw err
                    End If
                    ThetaCL = theta1 - Beta
                    ' Arms past π on the circle tilt the other way.
                    If theta1 > Pi Then
                        ThetaCL = theta1 + Beta
                    End If

                    ' The arm force splits into Fy along the cosine of the arm angle and Fx along
                    ' the sine; only the contact and Fy totals reach the table.
                    FyArm = WCF0 * Math.Cos(ThetaCL)
                    FxArm = WCF0 * Math.Sin(ThetaCL)
                    totalWCF = totalWCF + WCF0
                    totalFy = totalFy + FyArm
                    totalFx = totalFx + FxArm
                End If

                'Update Theta1 to that of the next arm
                theta1 = theta1 + deltatheta
            Next i
            ' Round-off sized values are stored as zero, so table lookups treat them as exact.
            If Math.Abs(Rd) < 0.001 Then Rd = 0
            If Math.Abs(totalWCF) < 0.01 Then totalWCF = 0
            If Math.Abs(totalFy) < 0.01 Then totalFy = 0
            ' Row k of this centralizer's table: radius, total contact force, and lateral force.
            CLCurve(k, 0, CLnum) = Rd
            CLCurve(k, 1, CLnum) = totalWCF
            CLCurve(k, 2, CLnum) = totalFy
        Next k

    End Sub
    ''' <summary>
    ''' Looks up the hole at one depth. HoleData rows carry depth in feet, ID, friction, inclination
    ''' and azimuth; depths must not decrease, and a repeated depth with two IDs marks a step. Above
    ''' the first row or below the last, the end row applies; between rows, values are interpolated.
    ''' ThetaHT returns a taper or step angle in degrees, and outputs not reached keep the caller's
    ''' values.
    ''' </summary>
    Public Sub HoleInfo(ByRef nHolePts As Integer, ByRef nDepth As Double, ByRef DegtoRad As Double, ByRef HoleData(,) As Double, ByRef HoleID As Double, ByRef Mu As Double, ByRef Theta As Double, ByRef Gamma As Double, ByRef ThetaHT As Double)
        'Given depth knowledge of hole data, returns the holeID, Mu, Theta, and Gamma at a requested depth

        Dim i As Integer
        Dim ValidData As Boolean = True     'Check for valid data
        Dim err As System.DivideByZeroException
        Dim Descending As Integer
        Dim DGammaAlt As Double
        Dim ThetaHTAlt As Double

        err = New System.DivideByZeroException("Division by zero in HoleInfo: DegToRad is probably 0")

        If DegtoRad = 0 Then
            Throw err
        End If
        ' Zero unless a taper or ID step is found below.
        ThetaHT = 0
        ' Any decreasing depth or non-positive ID marks the whole table invalid.
        For i = 0 To nHolePts - 1
            If i < nHolePts - 1 AndAlso HoleData(i, 0) > HoleData(i + 1, 0) Then
                Descending = 1
            Else
                Descending = 0
            End If
            If Descending Or HoleData(i, 1) <= 0 Then
                ValidData = False
                Exit For
            End If
        Next

        If nHolePts <= 0 Or Not ValidData Then
            ' With no usable hole data the ID is set far beyond any tool, so clearance is
            ' effectively unlimited; friction and angles are left as they were.
            HoleID = 120000
        ElseIf nDepth <= HoleData(0, 0) Then
            HoleID = HoleData(0, 1)
            Mu = HoleData(0, 2)
            Theta = HoleData(0, 3)
            Gamma = HoleData(0, 4)
            If nHolePts > 1 Then
                If HoleData(1, 0) <= HoleData(0, 0) And HoleData(1, 1) < HoleData(0, 1) Then
                    HoleID = HoleData(1, 1)
                    Mu = HoleData(1, 2)
                    Theta = HoleData(1, 3)
                    Gamma = HoleData(1, 4)
                End If
                ' Exactly at the first depth, with an ID change toward the next row, the taper
                ' angle is the atan of radial change per axial length. An ID going from 8 to 6 in
                ' over 10 ft gives atan(2/120), about 0.95°.
                If HoleData(1, 0) > HoleData(0, 0) And HoleData(1, 1) <> HoleData(0, 1) And nDepth = HoleData(0, 0) Then
                    'Theta adjustment between 2 segments to calculate the curvature effect
                    ThetaHT = Math.Atan((HoleData(0, 1) - HoleData(1, 1)) / 12 / (HoleData(1, 0) - HoleData(0, 0))) / DegtoRad
                End If
            End If
        ElseIf nDepth >= HoleData(nHolePts - 1, 0) Then
            ' At or below the last depth, the same rule keeps the smaller ID of a step at the
            ' bottom.
            HoleID = HoleData(nHolePts - 1, 1)
            Mu = HoleData(nHolePts - 1, 2)
            Theta = HoleData(nHolePts - 1, 3)
            Gamma = HoleData(nHolePts - 1, 4)
            If nHolePts > 1 Then
                If HoleData(nHolePts - 2, 0) >= HoleData(nHolePts - 1, 0) And HoleData(nHolePts - 2, 1) < HoleData(nHolePts - 1, 1) Then
                    HoleID = HoleData(nHolePts - 2, 1)
                    Mu = HoleData(nHolePts - 2, 2)
                    Theta = HoleData(nHolePts - 2, 3)
                    Gamma = HoleData(nHolePts - 2, 4)
                End If
            End If
        Else
            ' Rows are scanned pairwise, and an exact depth match is handled before interpolation.
            For i = 0 To nHolePts - 2
                ' This branch runs only when nDepth is past the first depth, so a match here has i
                ' of at least 1 and row i−1 exists.
                If nDepth = HoleData(i, 0) Then
                    'Hole data exists at this depth.
                    HoleID = HoleData(i, 1)
                    Mu = HoleData(i, 2)
                    Theta = HoleData(i, 3)
                    Gamma = HoleData(i, 4)
                    ' A step to a larger ID at the same depth returns −90 and keeps the current
                    ' row.
                    If HoleData(i + 1, 0) <= HoleData(i, 0) And HoleData(i + 1, 1) > HoleData(i, 1) Then
                        'BHA moving into a directional well
                        'Theta adjustment is easy because we just
                        'stay at the larger ID.
                        ThetaHT = -90.0
                        Exit Sub
                    ElseIf HoleData(i + 1, 0) <= HoleData(i, 0) And HoleData(i + 1, 1) < HoleData(i, 1) Then
                        'Leaving a directional well
                        'Hole ID is OK, but we stay at new theta
                        HoleID = HoleData(i + 1, 1)
                        Mu = HoleData(i + 1, 2)
                        Theta = HoleData(i + 1, 3)
                        Gamma = HoleData(i + 1, 4)
                        ' A step to a smaller ID returns 90 together with the next row's values.
                        ThetaHT = 90.0
                        Exit Sub
                    ElseIf HoleData(i + 1, 0) > HoleData(i, 0) And HoleData(i - 1, 0) < HoleData(i, 0) _
                    And HoleData(i + 1, 1) <> HoleData(i, 1) And HoleData(i - 1, 1) <> HoleData(i, 1) Then
                        ' At a joint between two tapers, the steeper of the two angles is
                        ' returned.
                        ThetaHT = Math.Atan((HoleData(i - 1, 1) - HoleData(i, 1)) / 12 / (HoleData(i, 0) - HoleData(i - 1, 0))) / DegtoRad
                        ThetaHTAlt = Math.Atan((HoleData(i, 1) - HoleData(i + 1, 1)) / 12 / (HoleData(i + 1, 0) - HoleData(i, 0))) / DegtoRad
                        If Math.Abs(ThetaHTAlt) > Math.Abs(ThetaHT) Then ThetaHT = ThetaHTAlt
                        Exit Sub
                    Else
                        ' With no step or taper, the row's values stand and the scan ends.
                        Exit For
                    End If
                ElseIf nDepth > HoleData(i, 0) And nDepth < HoleData(i + 1, 0) Then
                    'Need to interpolate to find the hole data
                    HoleID = HoleData(i, 1) + (HoleData(i + 1, 1) - HoleData(i, 1)) * (nDepth - HoleData(i, 0)) / (HoleData(i + 1, 0) - HoleData(i, 0))
                    ' Linear interpolation between the bracketing rows; a depth of 105 between
                    ' rows at 100 and 110 takes the midpoint.
                    Mu = HoleData(i, 2) + (HoleData(i + 1, 2) - HoleData(i, 2)) * (nDepth - HoleData(i, 0)) / (HoleData(i + 1, 0) - HoleData(i, 0))
                    Theta = HoleData(i, 3) + (HoleData(i + 1, 3) - HoleData(i, 3)) * (nDepth - HoleData(i, 0)) / (HoleData(i + 1, 0) - HoleData(i, 0))

                    ' Azimuth is interpolated the short way round. From 350° to 10° the change is
                    ' +20°, so the midpoint is 360°, which is not wrapped back.
                    DGammaAlt = HoleData(i + 1, 4) - HoleData(i, 4)
                    If DGammaAlt > 180 Then
                        DGammaAlt = DGammaAlt - 360
                    End If
                    If DGammaAlt < -180 Then
                        DGammaAlt = DGammaAlt + 360
                    End If
                    Gamma = HoleData(i, 4) + DGammaAlt * (nDepth - HoleData(i, 0)) / (HoleData(i + 1, 0) - HoleData(i, 0))

                    ' Inside a taper the taper angle is returned; equal IDs leave it at 0.
                    If HoleData(i, 1) <> HoleData(i + 1, 1) Then
                        ThetaHT = Math.Atan((HoleData(i, 1) - HoleData(i + 1, 1)) / 12 / (HoleData(i + 1, 0) - HoleData(i, 0))) / DegtoRad
                        Exit Sub
                    Else
                        'Hole IDs are equal. No T adjustment necessary
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each element, looks up the hole ID and friction at its midpoint and the inclination and
    ''' azimuth at each node, converts to feet, and calls BucklingLoad twice. Model 0 gives the
    ''' helical load and model 2 the sinusoidal one. Depth needs nElem+1 rows, and HBL and SSBL need
    ''' nElem entries.
    ''' </summary>
    Public Sub CalcBucklingForTube(ByRef nElem As Integer, ByRef nHolePts As Integer, ByRef TJElement() As Integer,
                                      ByRef L() As Double, ByRef E() As Double, ByRef I() As Double, ByRef HoleData(,) As Double,
                                      ByRef BHAODgeom(,) As Double, ByRef Wb() As Double, ByRef Depth(,) As Double,
                                      ByRef HBL() As Double, ByRef SSBL() As Double)

        'Calculates the helical and sinusoidal buckling loads of each tube element

        Dim Dazim_Ds As Double              'Slope of the azimuth along the wellbore
        Dim Dincl_Ds As Double              'Slope of the inclination along the wellbore
        Dim HoleGamma() As Double           'compass angle from true north
        Dim KnownHoleID(nElem - 1) As Double 'Hole ID at the middle of each element
        Dim HoleMu(nElem - 1) As Double     'hole friction coefficient
        Dim ie As Integer
        Dim RLpipe As Double                'Radial clearance of the pipe
        Dim Dummy As Double
        Dim iter As Integer
        Dim incl(nElem) As Double           'angle between the hole and vertical (degrees)

        ' Node-based like incl, one entry more than there are elements.
        ReDim HoleGamma(nElem)
        For ie = 0 To nElem
            Try
                If ie < nElem Then
                    ' The element's midpoint at deformed depth gives its ID and friction; Dummy
                    ' absorbs the outputs not needed.
                    HoleInfo(nHolePts, (Depth(ie, 1) + Depth(ie + 1, 1)) / 2, DegToRad, HoleData, KnownHoleID(ie), HoleMu(ie), Dummy, Dummy, Dummy)
                End If
                HoleInfo(nHolePts, Depth(ie, 1), DegToRad, HoleData, Dummy, Dummy, incl(ie), HoleGamma(ie), Dummy)
            Catch ex As System.DivideByZeroException
                Throw
            End Try
        Next
        For ie = 0 To nElem - 1
            'This part is written for the tube parts only, the coil part should be treated separately
            If TJElement(ie) = 0 Then
                ' Clearance uses the OD at the element's far end, which is the next element's
                ' start OD. The last element instead takes the previous element's end OD.
                If ie < nElem - 1 Then
                    RLpipe = (KnownHoleID(ie) - BHAODgeom(ie + 1, 0)) / 2
                Else
                    RLpipe = (KnownHoleID(ie) - BHAODgeom(ie - 1, 1)) / 2
                End If
                ' Zero or negative clearance is replaced by a tiny value, so BucklingLoad does not
                ' divide by zero.
                If RLpipe <= 0 Then
                    RLpipe = 0.0001
                End If
                ' L is in inches, so dividing the angle change by L and multiplying by 12 gives
                ' radians per foot.
                Dincl_Ds = DegToRad * (incl(ie + 1) - incl(ie)) / L(ie) * 12
                Dazim_Ds = DegToRad * (HoleGamma(ie + 1) - HoleGamma(ie)) / L(ie) * 12

                ' Units passed in feet: EI/144 gives lbf·ft², clearance over 12 is feet, and Wb
                ' times 12 is lbf per foot. Friction is switched on, and 0.1 is the requested
                ' accuracy.
                HBL(ie) = BucklingLoad(E(ie) * I(ie) / 144, RLpipe / 12, incl(ie) * DegToRad, Dincl_Ds, Dazim_Ds, Wb(ie) * 12, 0.1, HoleMu(ie), 1, 0, iter)
                SSBL(ie) = BucklingLoad(E(ie) * I(ie) / 144, RLpipe / 12, incl(ie) * DegToRad, Dincl_Ds, Dazim_Ds, Wb(ie) * 12, 0.1, HoleMu(ie), 1, 2, iter)
            Else
                ' Elements flagged in TJElement get negative infinity. No axial force falls below
                ' that, so CalcFEA and SoftStringTFM never treat them as buckled.
                HBL(ie) = Double.NegativeInfinity
                SSBL(ie) = Double.NegativeInfinity
            End If
        Next ie
    End Sub

#End Region 'Methods Declarations

#Region "    FEA Subroutines    "

    '*******************************************************
    '  Subroutine AppliedForces
    '*******************************************************
    'Computes the applied forces vector Rtotal.
    Protected Sub AppliedForces(ByRef it As Integer, ByRef nNodes As Integer, ByRef nElem As Integer,
                                ByRef nDOF As Integer, ByRef T(,,) As Double, ByRef RlApplied(,) As Double,
                                ByRef RgApplied(,) As Double, ByRef FaWCF() As Double, ByRef Rtotal() As Double,
                                ByRef RLStraight(,) As Double, ByRef Weight() As Double, ByRef FtWCF() As Double,
                                ByRef BHARadius() As Double, ByRef Phi() As Double, ByRef KYZL() As Double,
                                ByRef Kcenterline As Double, ByRef Depth(,) As Double,
                                ByRef DeStabForce As Double, ByRef DeStabPeriod As Double,
                                ByRef DeStabOffset As Double, ByRef dynamic As Integer, ByRef Rdyn(,) As Double)

        ' Builds the global load vector. Per-node applied local loads are split onto the elements
        ' sharing each node, pre-bend loads are subtracted, friction is added as axial force and
        ' torque, and dynamic and destabilizing loads follow. Each element's loads are then
        ' rotated and scattered into Rtotal, and global applied loads and node weights are added
        ' last.
        Dim i As Integer, j As Integer, xtranspose As Integer, ij As Integer
        Dim angvel, Fange As Double
        ' Local loads per element, stored DOF by element.
        Dim Rl(11, nElem - 1) As Double   'Matrix of applied forces in element coordinates

        'DeStabForce is destabilizing force vector including torque at the bit
        'DeStabPeriod is period between destabilizing forces including torque at the bit
        If it = 1 Then
            ' On the first pass the friction arrays are replaced by zeros, so the first solve
            ' carries no wall friction and the soft-string friction is not used as a load. The
            ' arrays are the class fields passed ByRef, so the reset reaches them.
            ReDim FaWCF(nNodes - 1), FtWCF(nNodes - 1)
        End If
        If DeStabForce <> 0 Then
            If DeStabPeriod <> 0 Then
                ' Angular rate of the destabilizing force along depth, 2π over the period in feet;
                ' a zero period gives a fixed direction.
                angvel = 6.283185307 / DeStabPeriod
            Else
                angvel = 0
            End If
            Fange = DeStabOffset * DegToRad
        End If
        ' Rebuilt from zero on each call.
        ReDim Rtotal(nDOF - 1)

        ReDim Rl(11, nElem - 1)
        For i = 0 To nElem - 1
            ' An interior node's applied load is split in half between its two elements, while an
            ' end node's load goes whole to its single element. A 100 lbf load on an interior node
            ' puts 50 lbf on each element.
            If Not RlApplied Is Nothing Then
                For j = 0 To 5
                    If i = 0 Then
                        Rl(j, i) = RlApplied(j, i)
                        Rl(j + 6, i) = RlApplied(j, i + 1) / 2
                    ElseIf i = nElem - 1 Then
                        Rl(j, i) = RlApplied(j, i) / 2
                        Rl(j + 6, i) = RlApplied(j, i + 1)
                    Else
                        Rl(j, i) = RlApplied(j, i) / 2
                        Rl(j + 6, i) = RlApplied(j, i + 1) / 2
                    End If
                Next

            End If
            ' Pre-bend loads are subtracted here and added back when CalcFEA recovers local
            ' forces.
            For xtranspose = 0 To 11
                Rl(xtranspose, i) = Rl(xtranspose, i) - RLStraight(i, xtranspose)
            Next

            'The borehole lateral reaction then is being transferred to the two closest nodes.
            If i = 0 Then
                ' Axial friction enters the axial DOF, and tangential friction times the BHA
                ' radius enters the torsion DOF, split by the same shares as applied loads. Both
                ' ends of an element use its start node's radius.
                Rl(0, i) = Rl(0, i) + FaWCF(i)
                Rl(3, i) = Rl(3, i) + FtWCF(i) * BHARadius(i)
                Rl(6, i) = Rl(6, i) + FaWCF(i + 1) / 2
                Rl(9, i) = Rl(9, i) + FtWCF(i + 1) / 2 * BHARadius(i)
            ElseIf i = nElem - 1 Then
                Rl(0, i) = Rl(0, i) + FaWCF(i) / 2
                Rl(3, i) = Rl(3, i) + FtWCF(i) / 2 * BHARadius(i)
                Rl(6, i) = Rl(6, i) + FaWCF(i + 1)
                Rl(9, i) = Rl(9, i) + FtWCF(i + 1) * BHARadius(i)
            Else
                Rl(0, i) = Rl(0, i) + FaWCF(i) / 2
                Rl(3, i) = Rl(3, i) + FtWCF(i) / 2 * BHARadius(i)
                Rl(6, i) = Rl(6, i) + FaWCF(i + 1) / 2
                Rl(9, i) = Rl(9, i) + FtWCF(i + 1) / 2 * BHARadius(i)
            End If

            ' Inertial and damping loads from FDRKCalcLoc.
            If dynamic = 1 Then
                For j = 0 To 11
                    Rl(j, i) = Rl(j, i) + Rdyn(i, j)
                Next
            End If

            ' The lateral destabilizing load is a fraction of node weight whose direction rotates
            ' with depth. Each element end carries half of its node's share, and the two elements
            ' at an interior node make it whole.
            If DeStabForce <> 0 Then
                Rl(1, i) = Rl(1, i) + DeStabForce * Weight(i) * Math.Cos(angvel * Depth(i, 1) + Fange) / 2
                Rl(2, i) = Rl(2, i) + DeStabForce * Weight(i) * Math.Sin(angvel * Depth(i, 1) + Fange) / 2
                Rl(7, i) = Rl(7, i) + DeStabForce * Weight(i + 1) * Math.Cos(angvel * Depth(i + 1, 1) + Fange) / 2
                Rl(8, i) = Rl(8, i) + DeStabForce * Weight(i + 1) * Math.Sin(angvel * Depth(i + 1, 1) + Fange) / 2
            End If
            ' Rotates the local loads by T and adds them at global DOF 6·i+j, so each shared node
            ' collects from both neighbours.
            For j = 0 To 11
                ij = i * 6 + j
                For xtranspose = 0 To 11
                    Rtotal(ij) = Rtotal(ij) + T(i, j, xtranspose) * Rl(xtranspose, i)  'column vector Rtotal
                Next xtranspose
            Next j
        Next i
        For i = 0 To nNodes - 1
            If Not RgApplied Is Nothing Then
                For j = 0 To 5
                    ij = i * 6 + j
                    Rtotal(ij) = Rtotal(ij) + RgApplied(j, i)  'column vector Rtotal
                Next j
            End If
            'Gravity force
            ij = i * 6
            ' Weight acts along global x, the first DOF of each node.
            Rtotal(ij) = Rtotal(ij) + Weight(i)
        Next i
        'End applied forces
    End Sub

    '******************************************************
    ' Function BandedSolve
    '******************************************************
    'Inputs:
    '   n = number of unknowns in B
    '   m1 = leftwidth
    '   m2 = rightwidth
    '   np = nrows
    '   mp = maxcols
    '   mpl = maxleftwidth
    '   flag = on exit  = 1 if a zero pivot was replaced
    '   b is the right-hand side on entry and the solution on exit

    'This program solves a linear system of the form AX=B.  A must be a
    'banded matrix.  When A was formed it must contain m1 columns of all 0's
    'in the first m1 rows of the matrix.  This storage is for use by the program.
    Protected Function BandedSolve(ByRef a(,) As Double, ByRef n As Integer, ByRef m1 As Integer, ByRef m2 As Integer,
                                   ByRef np As Integer, ByRef mp As Integer, ByRef mpl As Integer,
                                   ByRef Flag As Integer, ByRef b() As Double) As Boolean
        ' Gaussian elimination with partial pivoting on a band matrix whose rows store m1 entries
        ' left of the diagonal, the diagonal, and m2 to its right. Rows are first shifted so that,
        ' during elimination, the pivot of step j sits in column 0. Multipliers go to X and pivot
        ' rows to ic; the same swaps and multipliers are then applied to b, and back substitution
        ' writes the solution into b.
        Dim X(,) As Double 'multipliers of the decomposition
        Dim i, j, k, l, iz As Integer
        Dim hold As Double
        Dim ic() As Integer 'pivot vector
        Dim Const1, pivot, SmallNumber As Double
        Dim HasSolution As Boolean
        Dim err As System.DivideByZeroException
        ' Replaces an exact zero pivot, in which case Flag is set to 1.
        SmallNumber = 1.0E-20

        ReDim X(np - 1, m1 + m2)
        ReDim ic(n - 1)
        err = New System.DivideByZeroException("Division by zero in BandedSolve")
        ' Check for bad values of the width
        l = m1 + m2 + 1
        ' Row width must fit the storage; with 11 on each side that is 23 columns, exactly the
        ' allocated width.
        If l > mp Or m1 > mpl Then
            HasSolution = False
        Else
            'Rearrange the first m1 rows
            k = m1
            ' The first m1 rows have unused space on the left. Row 1 shifts left by m1, row 2 by
            ' m1−1 and so on, and the freed right-hand columns are zeroed.
            For i = 1 To m1
                For j = m1 + 2 - i To l
                    a(i - 1, j - k - 1) = a(i - 1, j - 1)
                Next j
                k -= 1
                For j = l - k To l
                    a(i - 1, j - 1) = 0
                Next j
            Next i
            ' Tracks the sign of the row permutation.
            Const1 = 1

            k = m1

            For j = 1 To n
                pivot = a(j - 1, 0)
                i = j
                ' k is the last row that has an entry under the current pivot, min(j+m1, n).
                If k < n Then k += 1

                ' Picks the largest magnitude in column 0 among rows j to k.
                For iz = j + 1 To k
                    If Math.Abs(a(iz - 1, 0)) > Math.Abs(pivot) Then
                        pivot = a(iz - 1, 0)
                        i = iz
                    End If
                Next iz
                ic(j - 1) = i
                If pivot = 0 Then
                    'Singular matrix: a small number is used so the division by zero is circumvented
                    a(j - 1, 0) = SmallNumber
                    Flag = 1
                End If
                ' Whole stored rows are swapped, and the choice is kept in ic for the right-hand
                ' side.
                If i <> j Then
                    Const1 = -Const1
                    For iz = 1 To l
                        hold = a(j - 1, iz - 1) 'working memory
                        a(j - 1, iz - 1) = a(i - 1, iz - 1)
                        a(i - 1, iz - 1) = hold
                    Next iz
                End If
                ' ready to modify rows j+1 through k
                For i = j + 1 To k
                    ' Each lower row loses its pivot-column entry and shifts one column left, so
                    ' its next candidate pivot moves to column 0.
                    pivot = a(i - 1, 0) / a(j - 1, 0)
                    If a(j - 1, 0) = 0 Then
                        Throw err
                    End If
                    X(j - 1, i - j - 1) = pivot
                    For iz = 2 To l
                        a(i - 1, iz - 2) = a(i - 1, iz - 1) - pivot * a(j - 1, iz - 1)
                    Next iz
                    a(i - 1, l - 1) = 0
                Next i
            Next j

            ' Check for bad values of the width
            l = m1 + m2 + 1
            If l > mp Or m1 > mpl Then
                HasSolution = False
            Else
                'Multiply the right hand side by the decomposition matrix
                'the pivot vector must be used
                k = m1
                ' Repeats the forward step on b with the recorded swaps and multipliers, since the
                ' factorization was done before b was touched.
                For j = 1 To n
                    i = ic(j - 1) 'i denotes pivot
                    If i <> j Then
                        pivot = b(j - 1)
                        b(j - 1) = b(i - 1)
                        b(i - 1) = pivot
                    End If
                    If k < n Then k += 1
                    For i = j + 1 To k
                        b(i - 1) = b(i - 1) - X(j - 1, i - j - 1) * b(j - 1)
                    Next i
                Next j
                ' Do a backward substitution
                k = 1
                ' Back substitution from the last row; k grows by one per row, up to the band
                ' width, as more upper entries exist.
                For i = n To 1 Step -1
                    pivot = b(i - 1)
                    For j = 2 To k
                        pivot = pivot - a(i - 1, j - 1) * b(j + i - 1 - 1)
                    Next j
                    b(i - 1) = pivot / a(i - 1, 0)
                    If a(i - 1, 0) = 0 Then Throw err
                    If k < l Then k += 1
                Next i
                HasSolution = True
            End If
        End If

        ' False only when the width check failed, in which case b is untouched.
        Return HasSolution

    End Function

    '*******************************************************
    '  Subroutine BeamElement
    '*******************************************************
    'Forms the local stiffness matrix, the transformation matrix and the global
    'stiffness matrix of element ne
    Protected Sub BeamElement(ByRef E As Double, ByRef G As Double, ByRef J2 As Double, ByRef A As Double,
                              ByRef ASy As Double, ByRef ASz As Double, ByRef L As Double, ByRef Iy As Double,
                              ByRef Iz As Double, ByRef Theta As Double, ByRef Gamma As Double,
                              ByRef Kl(,,) As Double, ByRef Kg(,,) As Double, ByRef T(,,) As Double,
                              ByRef SRF As Double, ByRef Khold As Double, ByRef FixDOF(,) As Double,
                              ByRef TxTT(,,) As Double, ByRef TxTTdyn(,,,) As Double, ByRef DegToRad As Double,
                              ByRef BSRF As Double, ByRef Fa As Double, ByRef ne As Integer, ByRef nElem As Integer,
                              ByRef it As Integer, ByRef dynamic As Integer)

        ' Builds element ne's local stiffness, its transformation on the first pass, and its
        ' global stiffness T·(Kl + local springs)·Tᵀ plus holding terms. Axial and torsion terms
        ' are simple; bending terms come from Kvalues with the axial force. Positive FixDOF values
        ' are spring stiffnesses added in local axes, and negative values add Khold; both are
        ' split by how many elements share the node.
        Dim ThetaRad As Double, GammaRad As Double
        Dim IncludeShear As Boolean
        Dim EIz As Double, EIy As Double, TorsionStiffness As Double, AxialStiffness As Double, EndShare As Double
        Dim StartShare As Double
        Dim Kfix As Double
        Dim i As Integer, j As Integer, k As Integer
        Dim Kprime(11, 11) As Double

        Dim err As System.DivideByZeroException

        ' Shear deformation is always included in the bending terms.
        IncludeShear = True
        err = New System.DivideByZeroException("Division by zero in BeamElement: Length is 0")

        For i = 0 To 11
            For j = 0 To 11
                If dynamic = 0 AndAlso it = 1 Then T(ne, i, j) = 0
                Kg(ne, i, j) = 0
                Kprime(i, j) = 0
                Kl(ne, i, j) = 0
            Next
        Next

        'Axial terms of the Kl array
        AxialStiffness = E * A / L * SRF
        ' Torsion stiffness GJ/L. The axial stiffness above is EA/L scaled by SRF, while bending
        ' below is scaled by BSRF.
        TorsionStiffness = G * J2 / L
        If L = 0 Then
            Throw err
        Else
            EIz = E * Iz * BSRF
            EIy = E * Iy * BSRF
            Try
                ' Bending in the plane of local z translation and rotation about y, including
                ' axial force Fa.
                Kvalues(IncludeShear, L, G, ASy, EIy, Fa, Kl(ne, 2, 2), Kl(ne, 4, 2), Kl(ne, 8, 2), Kl(ne, 10, 2), _
                        Kl(ne, 4, 4), Kl(ne, 8, 4), Kl(ne, 10, 4), Kl(ne, 8, 8), Kl(ne, 10, 8), Kl(ne, 10, 10))
                If Iz <> Iy Then
                    Kvalues(IncludeShear, L, G, ASz, EIz, Fa, Kl(ne, 1, 1), Kl(ne, 5, 1), Kl(ne, 7, 1), Kl(ne, 11, 1), _
                            Kl(ne, 5, 5), Kl(ne, 7, 5), Kl(ne, 11, 5), Kl(ne, 7, 7), Kl(ne, 11, 7), Kl(ne, 11, 11))
                Else
                    'Symmetric cross section: the terms of the second bending plane equal those of the first
                    Kl(ne, 1, 1) = Kl(ne, 2, 2)
                    Kl(ne, 5, 1) = Kl(ne, 4, 2)
                    Kl(ne, 7, 1) = Kl(ne, 8, 2)
                    Kl(ne, 11, 1) = Kl(ne, 10, 2)
                    Kl(ne, 5, 5) = Kl(ne, 4, 4)
                    Kl(ne, 7, 5) = Kl(ne, 8, 4)
                    Kl(ne, 11, 5) = Kl(ne, 10, 4)
                    Kl(ne, 7, 7) = Kl(ne, 8, 8)
                    Kl(ne, 11, 7) = Kl(ne, 10, 8)
                    Kl(ne, 11, 11) = Kl(ne, 10, 10)
                End If
            Catch ex As System.DivideByZeroException
                Throw
            End Try
            ' Rotation about z couples to y translation with the opposite sign to rotation about y
            ' with z, so these couplings are negated.
            Kl(ne, 5, 1) = -Kl(ne, 5, 1)
            Kl(ne, 11, 1) = -Kl(ne, 11, 1)

            Kl(ne, 7, 5) = -Kl(ne, 7, 5)
            Kl(ne, 11, 7) = -Kl(ne, 11, 7)


            ' Axial and torsion springs, with opposite-sign coupling between the two ends.
            Kl(ne, 0, 0) = AxialStiffness
            Kl(ne, 3, 3) = TorsionStiffness
            Kl(ne, 6, 6) = AxialStiffness
            Kl(ne, 9, 9) = TorsionStiffness
            Kl(ne, 6, 0) = -AxialStiffness
            Kl(ne, 9, 3) = -TorsionStiffness

        End If

        'Symmetric
        Kl(ne, 2, 4) = Kl(ne, 4, 2)
        ' The upper triangle mirrors the lower one.
        Kl(ne, 1, 5) = Kl(ne, 5, 1)
        Kl(ne, 0, 6) = Kl(ne, 6, 0)
        Kl(ne, 1, 7) = Kl(ne, 7, 1)
        Kl(ne, 5, 7) = Kl(ne, 7, 5)
        Kl(ne, 2, 8) = Kl(ne, 8, 2)
        Kl(ne, 4, 8) = Kl(ne, 8, 4)
        Kl(ne, 3, 9) = Kl(ne, 9, 3)
        Kl(ne, 2, 10) = Kl(ne, 10, 2)
        Kl(ne, 4, 10) = Kl(ne, 10, 4)
        Kl(ne, 8, 10) = Kl(ne, 10, 8)
        Kl(ne, 1, 11) = Kl(ne, 11, 1)
        Kl(ne, 5, 11) = Kl(ne, 11, 5)
        Kl(ne, 7, 11) = Kl(ne, 11, 7)

        'Transformation from local coord to global coord
        'T matrix calculation is done for the first loop
        If it = 1 Then
            ' The transformation is built only on the first pass. Angles updated during the run
            ' reach it on the next CalcFEA call.
            ThetaRad = Theta * DegToRad
            GammaRad = Gamma * DegToRad

            ' Snaps the azimuth to exactly 0, ±90° or 180° when within 1e−12 rad, so the sign
            ' functions below see clean values; −180° maps to +180°.
            If Math.Abs(GammaRad) < 0.000000000001 Then
                GammaRad = 0
            ElseIf Math.Abs(GammaRad - PI) < 0.000000000001 Then
                GammaRad = PI
            ElseIf Math.Abs(GammaRad + PI) < 0.000000000001 Then
                GammaRad = PI
            ElseIf Math.Abs(GammaRad - PI / 2) < 0.000000000001 Then
                GammaRad = PI / 2
            ElseIf Math.Abs(GammaRad + PI / 2) < 0.000000000001 Then
                GammaRad = -PI / 2
            End If

            ' Lateral rows use absolute values through the sign factors: row 1 holds |cos γ| and
            ' row 2 |sin γ|. Azimuths of 0° and 180° therefore give the same matrix.
            T(ne, 0, 0) = Math.Cos(ThetaRad)
            T(ne, 0, 1) = -Math.Sin(ThetaRad)
            T(ne, 0, 2) = 0
            T(ne, 1, 0) = Math.Sin(ThetaRad) * Math.Cos(GammaRad) * Math.Sign(Math.Cos(GammaRad))
            T(ne, 1, 1) = Math.Cos(ThetaRad) * Math.Cos(GammaRad) * Math.Sign(Math.Cos(GammaRad))
            T(ne, 1, 2) = -Math.Sin(GammaRad) * Math.Sign(Math.Sin(GammaRad))
            T(ne, 2, 0) = Math.Sin(ThetaRad) * Math.Sin(GammaRad) * Math.Sign(Math.Sin(GammaRad))
            T(ne, 2, 1) = Math.Cos(ThetaRad) * Math.Sin(GammaRad) * Math.Sign(Math.Sin(GammaRad))
            T(ne, 2, 2) = Math.Cos(GammaRad) * Math.Sign(Math.Cos(GammaRad))
            'torsional terms
            T(ne, 3, 3) = 1
            ' Rotational DOF are not rotated; their block is the identity.
            T(ne, 4, 4) = 1
            T(ne, 5, 5) = 1
            'The remaining transformation arrays are filled below
            For i = 0 To 2
                ' The end node's blocks copy the start node's blocks.
                For j = 0 To 2
                    T(ne, i + 6, j + 6) = T(ne, i, j)
                    T(ne, i + 9, j + 9) = T(ne, i + 3, j + 3)
                Next j
            Next i

            For j = 0 To 2
                For i = 0 To 2
                    TxTT(ne, j, i) = 0
                Next
            Next

            'TxTT is the T matrix suitable for the lateral displacement terms
            For j = 0 To 2
                ' Sum over the two lateral axes of the outer product, which removes the axial
                ' component; for an element along x the result is diag(0,1,1).
                For i = 0 To 2
                    TxTT(ne, j, i) = T(ne, j, 1) * T(ne, i, 1) + T(ne, j, 2) * T(ne, i, 2)
                Next
            Next
            ' Each element owns 36 consecutive entries of TxTTdyn (4·3·3), so clearing from ne·36
            ' resets only this element. Rows 0 to 2 hold products of rows of T, and row 3 has a
            ' single 1 for torsion.
            If mSkipKGdyn Then
                'Construct TxTTdyn(element,j,i,k)
                Array.Clear(TxTTdyn, ne * 36, 36)
                For j = 0 To 3
                    For i = 0 To 2
                        For k = 0 To 2
                            If j <> 3 Then TxTTdyn(ne, j, i, k) = T(ne, i, k) * T(ne, j, k)
                        Next
                    Next
                Next
                TxTTdyn(ne, 3, 0, 0) = 1
            End If
        End If

        ' A terminal node belongs to one element and gets the full fixity; an interior node gets
        ' half from each of its two elements.
        If ne = 0 Then
            StartShare = 1
        Else
            StartShare = 0.5
        End If

        If ne = nElem - 1 Then
            EndShare = 1
        Else
            EndShare = 0.5
        End If

        ' Kprime = (Kl + local springs)·Tᵀ.
        For j = 0 To 11
            For k = 0 To 11
                For i = 0 To 11
                    Kfix = 0
                    'Fixed degrees of freedom of the two terminal elements
                    If j = i Then
                        If i <= 5 Then
                            If FixDOF(i, ne) > 0 Then Kfix = FixDOF(i, ne) * StartShare
                        ElseIf FixDOF(i - 6, ne + 1) > 0 Then
                            Kfix = FixDOF(i - 6, ne + 1) * EndShare
                        End If
                    End If
                    Kprime(j, k) = Kprime(j, k) + (Kl(ne, j, i) + Kfix) * T(ne, k, i)
                Next
            Next
        Next
        ' Kg = T·Kprime, with the holding stiffness for negative FixDOF entries added.
        For j = 0 To 11
            For k = 0 To 11
                For i = 0 To 11
                    Kfix = 0
                    If j = i Then
                        If i <= 5 Then
                            If FixDOF(i, ne) < 0 Then
                                Kfix = Khold * StartShare
                            End If
                        ElseIf FixDOF(i - 6, ne + 1) < 0 Then
                            Kfix = Khold * EndShare
                        End If
                    End If
                    Kg(ne, j, k) = Kg(ne, j, k) + (T(ne, j, i) * Kprime(i, k) + Kfix)
                Next

            Next

        Next

    End Sub

    '*******************************************************
    '  Subroutine CalcRC
    '*******************************************************
    'Calculates the radial clearance RC at each node, the BHA radius and the normalized lateral stiffness.
    'Note that this alters the original values of BHARadius.

    Protected Sub CalcRC(ByRef nNodes As Integer, ByRef nHolePts As Integer, ByRef HoleData(,) As Double,
                         ByRef BHAODgeom(,) As Double, ByRef Weight() As Double, ByRef dynamic As Integer,
                         ByRef Depth(,) As Double, ByRef KYZnormal() As Double, ByRef KYZweight() As Double,
                         ByRef RC() As Double, ByRef BHARadius() As Double, ByRef HoleID As Double, ByRef Mu() As Double,
                         ByRef Theta() As Double, ByRef Gamma() As Double, ByRef ThetaHT(,) As Double,
                         ByRef DegToRad As Double, ByRef Kcenterline As Double)

        ' For each node, looks up the hole at deformed depth and derives radial clearance, wall
        ' spring scale and BHA radius. Clearance is (ID − OD)/2 using the adjoining element ODs,
        ' floored at 0.0001. ID 8.5 and OD 6.5 in give 1 in; with a 500 lbf node weight the scale
        ' is 500 at an end node and 250 at an interior one. HoleID is left at the last node's
        ' value.
        Dim i As Integer

        For i = 0 To nNodes - 1
            Try
                HoleInfo(nHolePts, Depth(i, 1), DegToRad, HoleData, HoleID, Mu(i), Theta(i), Gamma(i), ThetaHT(i, 1))
            Catch ex As System.DivideByZeroException
                Throw
            End Try

            If i = 0 Then
                RC(i) = (HoleID - BHAODgeom(i, 0)) / 2
                If RC(i) <= 0 Then RC(i) = 0.0001
                'KYZnormal is Weight/RC unless Kcenterline>0 then Weight
                If Kcenterline > 0 Then
                    KYZnormal(i) = Math.Abs(Weight(i))
                Else
                    KYZnormal(i) = Math.Abs(Weight(i)) / RC(i)
                End If
                BHARadius(i) = BHAODgeom(i, 0) / 2

            ElseIf i = nNodes - 1 Then
                RC(i) = (HoleID - BHAODgeom(i - 1, 1)) / 2
                If RC(i) <= 0 Then RC(i) = 0.0001
                If Kcenterline > 0 Then
                    KYZnormal(i) = Math.Abs(Weight(i))
                Else
                    KYZnormal(i) = Math.Abs(Weight(i)) / RC(i)
                End If
                BHARadius(i) = BHAODgeom(i - 1, 1) / 2

            Else
                ' The tighter of the two adjoining elements sets an interior node's clearance.
                RC(i) = Math.Min((HoleID - BHAODgeom(i - 1, 1)) / 2, (HoleID - BHAODgeom(i, 0)) / 2)
                If RC(i) <= 0 Then RC(i) = 0.0001
                If Kcenterline > 0 Then
                    KYZnormal(i) = Math.Abs(Weight(i)) / 2
                Else
                    KYZnormal(i) = Math.Abs(Weight(i)) / RC(i) / 2
                End If
                ' The larger of the two ODs sets the node's radius.
                If BHAODgeom(i - 1, 1) > BHAODgeom(i, 0) Then
                    BHARadius(i) = BHAODgeom(i - 1, 1) / 2
                Else
                    BHARadius(i) = BHAODgeom(i, 0) / 2
                End If
            End If
            ' A zero weight would give a zero wall spring, so the scale falls back to 1.
            If KYZnormal(i) = 0 Then KYZnormal(i) = 1
            ' Starting spring factor for FindKYZL: 1 at a horizontal node and 0 at a vertical one.
            KYZweight(i) = Math.Sin(Theta(i) * DegToRad)

        Next
    End Sub

    '*******************************************************
    '  Subroutine Centralizer
    '*******************************************************
    'Adjusts the effective OD of the element at a centralizer and the wall contact
    'forces from the centralizer reveal curve.

    'Assumptions:
    '   Hole IDs (for CL calculation) are the same as the hole IDs used for all
    '   other FEA calculations
    '   One centralizer per node

    Protected Sub Centralizer(ByRef it As Integer, ByRef n As Integer, ByRef CLnum As Integer,
                              ByRef RDL() As Double, ByRef CLOD As Double, ByRef HoleID As Double,
                              ByRef CLcurve(,,) As Double, ByRef WCF() As Double, ByRef maxerr As Double,
                              ByRef change As Boolean)

        ' Matches a centralizer's effective OD and contact forces to its arm table. Outside the
        ' table's radius range, the OD is set from the nearest end row. Inside it, the radius
        ' matching the current contact force sets a new OD, and the two nodes' contact forces are
        ' rescaled to the table's value at that radius. change is set whenever the OD moves.
        Dim HoleRadius As Double        'Hole Radius
        Dim DeltaOD As Double           'Change in effective OD
        Dim DeltaCL As Double           'Change in WCF
        Dim Umove As Double             'Average node movement
        Dim TotalWcfCL As Double        'Total Wcf from the Centralizer
        Dim TotalFyCL As Double         'Total Fy from the Centralizer
        Dim RDCL As Double              'Center of Arms Rd at the Centralizer
        Dim totalWCF As Double
        Dim err As System.DivideByZeroException
        err = New System.DivideByZeroException("Division by zero in Centralizer: Centralizer OD is 0")

        ' Mean lateral offset of the element's two nodes, and the contact force they share.
        Umove = (RDL(n) + RDL(n + 1)) / 2
        totalWCF = WCF(n) + WCF(n + 1)
        HoleRadius = HoleID / 2
        ' If the nodes sit nearer the axis than the smallest tabled radius less the tolerance, the
        ' OD is set from that radius and the routine returns without touching contact forces.
        If Umove < CLcurve(0, 0, CLnum) - maxerr Then
            DeltaOD = 2 * (HoleRadius - CLcurve(0, 0, CLnum))
            If DeltaOD >= HoleID * 0.99 Then DeltaOD = HoleID * 0.99  'Keeps DeltaOD < HoleID and prevents division by zero error
            If CLOD <> DeltaOD Then
                CLOD = DeltaOD
                change = True
                Exit Sub
            End If
        Else
            ' Beyond the largest tabled radius, the OD is set from that radius and processing
            ' continues.
            If Umove > CLcurve(9, 0, CLnum) + maxerr Then
                DeltaOD = 2 * (HoleRadius - CLcurve(9, 0, CLnum))
                If DeltaOD >= HoleID * 0.99 Then DeltaOD = HoleID * 0.99  'Keeps DeltaOD < HoleID and prevents division by zero error
                If CLOD <> DeltaOD Then
                    CLOD = DeltaOD
                    change = True
                End If
            End If
            ' Finds the radius whose tabled lateral force matches the current contact force. At a
            ' table end the OD follows that radius directly; elsewhere it moves halfway, so an OD
            ' of 8 in with an implied 7 in becomes 7.5 in.
            FindUfortotalFy(RDCL, CLnum, CLcurve, totalWCF, CLOD, HoleRadius)
            'Did the effective OD change?
            If RDCL = CLcurve(0, 0, CLnum) Or RDCL = CLcurve(9, 0, CLnum) Then
                DeltaOD = (HoleRadius - RDCL) * 2
            Else
                DeltaOD = (CLOD + (HoleRadius - RDCL) * 2) / 2
            End If
            If DeltaOD >= HoleID * 0.99 Then DeltaOD = HoleID * 0.99  'Keeps DeltaOD < HoleID and prevents division by zero error
            ' A relative OD change above maxerr flags a change; here maxerr serves as a ratio.
            If Math.Abs((DeltaOD - CLOD) / CLOD) > maxerr Then
                CLOD = DeltaOD
                change = True
            End If

            'Did the CLWCF change?
            If CLOD = 0 Then Throw err
            FindWCFandFy(RDCL, CLnum, CLcurve, TotalWcfCL, TotalFyCL)
            ' Past the largest radius, the excess of tabled contact over lateral force is added in
            ' proportion. Nodes at 300 and 100 lbf, with tabled values of 500 and 300, grow by
            ' half to 450 and 150. With no current contact, the tabled force is split evenly.
            If RDCL >= CLcurve(9, 0, CLnum) + maxerr Then
                TotalWcfCL = CLcurve(9, 1, CLnum)
                TotalFyCL = CLcurve(9, 2, CLnum)
                If totalWCF >= TotalFyCL Then
                    If TotalWcfCL > TotalFyCL Then
                        If totalWCF > 0 Then
                            DeltaCL = (TotalWcfCL - TotalFyCL) / totalWCF
                            WCF(n) = WCF(n) * (DeltaCL + 1)
                            WCF(n + 1) = WCF(n + 1) * (DeltaCL + 1)
                        Else
                            WCF(n) = TotalWcfCL / 2
                            WCF(n + 1) = TotalWcfCL / 2
                        End If
                    End If
                End If
            ElseIf totalWCF > 0 Then
                ' Otherwise both nodes are scaled so their sum equals the tabled contact force;
                ' 400 lbf against 600 tabled multiplies each by 1.5.
                DeltaCL = TotalWcfCL / totalWCF
                WCF(n) = WCF(n) * DeltaCL
                WCF(n + 1) = WCF(n + 1) * DeltaCL
            Else
                WCF(n) = TotalWcfCL / 2
                WCF(n + 1) = TotalWcfCL / 2
            End If
        End If
    End Sub

    '*******************************************************
    '  Subroutine ConstructKFinal
    '*******************************************************
    'Constructs the final banded stiffness matrix including the dynamic
    'terms and the lateral wall stiffness.

    Protected Sub ConstructKFinal(ByRef nElem As Integer, ByRef nDOF As Integer, ByRef Ktotal(,) As Double,
                                  ByRef KYZL() As Double, ByRef KYZnormal() As Double, ByRef Kdyn(,) As Double,
                                  ByRef TxTT(,,) As Double, ByRef TxTTdyn(,,,) As Double, ByRef Kcalc(,) As Double,
                                  ByRef dynamic As Integer, ByRef KGdyn(,,) As Double)

        ' Adds the dynamic stiffness and the wall springs to a copy of Ktotal. Band column nc =
        ' column − row + 11 puts the diagonal at 11, so a node's 3 by 3 diagonal block uses
        ' columns 9 to 13.
        Dim ielem As Integer, iki As Integer, iell As Integer, iklong As Integer
        Dim iip As Integer, ni As Integer, nc As Integer, kp As Integer, nip As Integer

        Kcalc = CType(Ktotal.Clone, Double(,))
        If dynamic = 1 Then
            ' Projection path: each node of each element gets Kdyn times the lateral projections
            ' in its translational block, plus Kdyn's torsion term on the torsion diagonal. An
            ' interior node receives terms from both neighbours.
            If mSkipKGdyn Then
                For ielem = 0 To nElem - 1
                    iki = 6 * ielem
                    For iell = 0 To 1
                        iklong = 6 * iell
                        For iip = 0 To 2
                            For ni = 0 To 2
                                nc = ni - iip + 11
                                For kp = 0 To 2
                                    Kcalc(iki + iklong + iip, nc) = Kcalc(iki + iklong + iip, nc) + TxTTdyn(ielem, ni, iip, kp) * Kdyn(ielem, iklong + kp)
                                Next kp
                                If iip = 0 AndAlso ni = 0 Then Kcalc(iki + iklong + iip + 3, nc) = _
                                Kcalc(iki + iklong + iip + 3, nc) + Kdyn(ielem, iklong + 3)
                            Next ni
                        Next iip
                    Next iell
                Next ielem
            Else
                ' Full path: the rotated 12 by 12 dynamic stiffness is added like an element
                ' matrix.
                For ielem = 0 To nElem - 1
                    iki = 6 * ielem
                    For ni = 0 To 11
                        For nip = 0 To 11
                            nc = nip - ni + 12 - 1
                            Kcalc(iki + ni, nc) = Kcalc(iki + ni, nc) + KGdyn(ielem, ni, nip)
                        Next nip
                    Next ni
                Next ielem
            End If
        End If
        ' Wall springs, spring factor times scale, act only laterally through TxTT. An interior
        ' node gets them from both adjoining elements, which is why CalcRC halves the scale there;
        ' end nodes get them once at full scale.
        For ielem = 0 To nElem - 1  'The x,y,z component addition is done within the tube element loop
            iki = 6 * ielem
            For iip = 0 To 2
                For ni = 0 To 2
                    nc = ni - iip + 11
                    If KYZL(ielem) > 0 Then Kcalc(iip + iki, nc) = Kcalc(iip + iki, nc) + KYZL(ielem) * KYZnormal(ielem) * TxTT(ielem, iip, ni)
                    If KYZL(ielem + 1) > 0 Then Kcalc(iip + 6 + iki, nc) = Kcalc(iip + 6 + iki, nc) + KYZL(ielem + 1) * KYZnormal(ielem + 1) * TxTT(ielem, iip, ni)
                Next ni
            Next iip
        Next ielem

    End Sub

    '*******************************************************
    '  Subroutine ConstructKInit
    '*******************************************************
    'Construct the base banded nDOF stiffness matrix

    Protected Sub ConstructKInit(ByRef nElem As Integer, ByRef nDOF As Integer, ByRef KG(,,) As Double, ByRef Ktotal(,) As Double)

        ' Scatters each element's 12 by 12 global matrix into band rows starting at 6·element, and
        ' entries at the node shared by two elements add up. Column nip − ni + 11 maps element row
        ' 0, column 11 to band column 22, and row 11, column 0 to band column 0.
        Dim ielem As Integer, iki As Integer, ni As Integer, nip As Integer, nc As Integer

        ' Starts from zeros; the ByRef argument receives a new array.
        ReDim Ktotal(nDOF - 1, 22)
        For ielem = 0 To nElem - 1
            iki = 6 * ielem
            For ni = 0 To 11
                For nip = 0 To 11
                    nc = nip - ni + 11
                    Ktotal(iki + ni, nc) = Ktotal(iki + ni, nc) + KG(ielem, ni, nip)
                Next nip
            Next ni
        Next ielem

    End Sub

    '*******************************************************
    '  Subroutine DispVeloc
    '*******************************************************
    'Uses Uloc to find the displacement and velocity at node n and then the
    'axial and tangential friction factors

    'Variables:
    '   n = node number
    '   Uloc = current displacement array
    '   dt = time step
    '   AxialSpeed = axial speed
    '   RPM = RPM per element
    '   BHARadius = BHA radius at current node n
    '   RDL = Distance between current node position and hole center
    '   Phi = direction of the lateral displacement at the node (radians)

    Protected Sub DispVeloc(ByRef n As Integer, ByRef nElem As Integer, ByRef nNodes As Integer,
                            ByRef Uloc(,,) As Double, ByRef dynamic As Integer, ByRef dt As Double,
                            ByRef AxialSpeed As Double, ByRef RPM() As Double, ByRef BHAODGeom(,) As Double,
                            ByRef BHARadius As Double, ByRef Pi As Double, ByRef Mu() As Double,
                            ByRef MuFactAx() As Double, ByRef MuFactTan() As Double, ByRef RDL As Double,
                            ByRef Phi As Double, ByRef AxiMuVelRatio As Double,
                            ByRef TanMuVelRatio As Double, ByRef it As Integer, ByRef VtMin As Double,
                            ByRef VtMax As Double)

        ' For node n, averages the displacements of the adjoining element ends, finds the lateral
        ' distance and direction from the hole axis, and splits the node's friction ratio into
        ' axial and tangential shares by the direction of sliding. Static runs take rotation speed
        ' from RPM. Dynamic runs use the twist change over dt and add axial velocity from the
        ' displacement history.
        Dim i As Integer, j As Integer
        ' Rows 0 to 3 are axial, y, z and twist; columns 1 and 2 are the previous and current time
        ' slots.
        Dim rd(3, 3) As Double
        Dim iStep As Integer
        Dim err As System.DivideByZeroException
        Dim RPMavg As Double
        Dim angdiff As Double
        Dim PhiPrev As Double
        Dim RDLprev As Double
        Dim vsx As Double
        Dim vsy As Double
        Dim VTotal As Double
        Dim cosi As Double
        Dim sini As Double

        err = New System.DivideByZeroException("Division by zero in DispVeloc: dt is 0")
        ' Static runs read only the current slot.
        If dynamic = 1 Then
            iStep = 1
        Else
            iStep = 2
        End If

        For i = 0 To 3
            For j = iStep To 2
                If n = 0 Then
                    rd(i, j) = Uloc(i, n, j)
                ElseIf n = nNodes - 1 Then
                    rd(i, j) = Uloc(6 + i, n - 1, j)
                Else
                    rd(i, j) = (Uloc(i, n, j) + Uloc(6 + i, n - 1, j)) / 2
                End If
            Next j
        Next i
        RDL = Math.Sqrt(rd(1, 2) ^ 2 + rd(2, 2) ^ 2)
        If RDL > 0 Then
            ' Direction is measured from −y toward z. A node displaced to y of −1 has direction 0,
            ' one at z of +1 has π/2, and negative z gives negative angles.
            Phi = Math.Acos(-rd(1, 2) / RDL)
            If rd(2, 2) < 0 Then Phi = -Phi
        Else
            Phi = 0
        End If
        ' At an interior node, the element with the larger OD supplies RPM and friction.
        If n = 0 Then
            RPMavg = RPM(n)
            AxiMuVelRatio = Mu(n) * MuFactAx(n)
            TanMuVelRatio = Mu(n) * MuFactTan(n)
        ElseIf n = nNodes - 1 Then
            RPMavg = RPM(n - 1)
            AxiMuVelRatio = Mu(n - 1) * MuFactAx(n - 1)
            TanMuVelRatio = Mu(n - 1) * MuFactTan(n - 1)
        ElseIf BHAODGeom(n - 1, 1) > BHAODGeom(n, 0) Then
            RPMavg = RPM(n - 1)
            AxiMuVelRatio = Mu(n - 1) * MuFactAx(n - 1)
            TanMuVelRatio = Mu(n - 1) * MuFactTan(n - 1)
        Else
            RPMavg = RPM(n)
            AxiMuVelRatio = Mu(n) * MuFactAx(n)
            TanMuVelRatio = Mu(n) * MuFactTan(n)
        End If
        ' 0.2 converts ft/min to in/s, since 12/60 is 0.2.
        vsx = AxialSpeed * 0.2
        If dynamic = 0 Then  'Using RPM for rotational vel of tool
            ' Surface speed in in/s, because RPM·π/30 is rad/s; 60 RPM on a 2 in radius gives
            ' about 12.57 in/s, negative by sign convention.
            vsy = -RPMavg * Pi / 30 * BHARadius
        Else
            vsy = -(rd(3, 2) - rd(3, 1)) / dt * BHARadius
            If dt = 0 Then Throw err
        End If
        If dynamic = 1 Then
            RDLprev = Math.Sqrt(rd(1, 1) ^ 2 + rd(2, 1) ^ 2)
            If RDLprev > 0 Then
                PhiPrev = Math.Acos(-rd(1, 1) / RDLprev)
                If rd(2, 1) < 0 Then PhiPrev = -PhiPrev
            Else
                PhiPrev = 0
            End If
            angdiff = Phi - PhiPrev
            If angdiff > Pi Then
                angdiff = -(2 * Pi - angdiff)
            ElseIf angdiff < -Pi Then
                angdiff = -(2 * Pi + angdiff)
            End If


            ' The axial displacement change over the step adds to the imposed axial speed.
            vsx = vsx + (rd(0, 2) - rd(0, 1)) / dt

            If dt = 0 Then
                Throw err
            End If
        End If
        ' Direction cosines of sliding; a node at rest slides axially by default.
        VTotal = Math.Sqrt(vsx ^ 2 + vsy ^ 2)
        If VTotal <> 0 Then
            cosi = vsx / VTotal
            sini = vsy / VTotal
        Else
            cosi = 1
            sini = 0
        End If
        ' The tangential share is zeroed at or below VtMin, kept at or above VtMax, and ramped
        ' linearly in between. With the defaults of π/8 and π/4, an |vsy| of 0.589 keeps half.
        If SkipIt Then

        ElseIf Math.Abs(vsy) <= VtMin Then
            sini = 0
        ElseIf Math.Abs(vsy) >= VtMax Then
            'nothing changes using global VtMin and VtMax
        Else
            'the VtMin/VtMax factor is applied to sini
            If VtMax <> VtMin Then sini = sini * (Math.Abs(vsy) - VtMin) / (VtMax - VtMin)
        End If
        ' Final ratios are the friction coefficient times its factor times the direction share;
        ' CalcFEA multiplies them by the contact force.
        AxiMuVelRatio = AxiMuVelRatio * cosi
        TanMuVelRatio = TanMuVelRatio * sini
    End Sub

    '*******************************************************
    '  Subroutine FDRKCalcLoc
    '*******************************************************
    'Dynamic formulation for the lateral motion in local coordinates.

    Protected Sub FDRKCalcLoc(ByRef nNodes As Integer, ByRef nElem As Integer, ByRef nDOF As Integer,
                              ByRef T(,,) As Double, ByRef Uloc(,,) As Double, ByRef dt As Double,
                              ByRef Rdyn(,) As Double, ByRef Kdyn(,) As Double, ByRef KGdyn(,,) As Double,
                              ByRef Mass() As Double, ByRef Damping(,) As Double, ByRef RotInertia() As Double)

        ' Time discretization of inertia and damping at each element end, for the axial, y, z and
        ' twist DOF. Effective stiffness is 2M/dt² + 1.5C/dt, and the load carries the history
        ' terms of a second-order backward difference. Slot 2 is the latest solution, slot 1 the
        ' one before and slot 0 the oldest; bending rotations get no inertia.
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n As Integer
        Dim C As Double
        Dim T1(11, 11) As Double
        Dim Mel As Double
        Dim err As System.DivideByZeroException
        err = New System.DivideByZeroException("Division by zero in FDRKCalcLoc: dt is 0")

        ' Rebuilt from zero each step.
        ReDim KGdyn(nElem - 1, 11, 11), Kdyn(nElem - 1, 11), Rdyn(nElem - 1, 11)
        For i = 0 To nElem - 1
            ReDim T1(11, 11)
            ' Lumped masses: the string's two ends take half their element's mass, and other
            ' element ends take a quarter of each adjoining element's mass. An interior node thus
            ' totals half of each neighbour's mass over both elements; index 3 uses rotational
            ' inertia.
            For k = 0 To 1
                For j = 0 To 3
                    'The nodal masses and damping values are input as arrays

                    If (i = 0 And k = 0) Or (i = nElem - 1 And k = 1) Then
                        Mel = Mass(i) / 2
                        If j = 3 Then Mel = RotInertia(i) / 2
                    ElseIf k = 0 Then
                        Mel = (Mass(i - 1) + Mass(i)) / 4
                        If j = 3 Then Mel = (RotInertia(i - 1) + RotInertia(i)) / 4
                    Else
                        Mel = (Mass(i + 1) + Mass(i)) / 4
                        If j = 3 Then Mel = (RotInertia(i + 1) + RotInertia(i)) / 4
                    End If
                    n = j
                    If k = 1 Then n = j + 6
                    ' Damping is stored by DOF and node.
                    C = Damping(j, i + k)
                    Rdyn(i, n) = Mel / dt ^ 2 * (5 * Uloc(n, i, 2) - 4 * Uloc(n, i, 1) + Uloc(n, i, 0)) + _
                    C / 2 / dt * (4 * Uloc(n, i, 2) - Uloc(n, i, 1))
                    Kdyn(i, n) = Mel * 2 / dt ^ 2 + 1.5 * C / dt
                    If dt = 0 Then Throw err
                Next j
            Next k

            ' Full path: T1 = Kdyn·Tᵀ, then KGdyn = T·T1, the diagonal dynamic stiffness rotated
            ' to global axes.
            If Not mSkipKGdyn Then
                For j = 0 To 11
                    For m = 0 To 11
                        T1(j, m) = T1(j, m) + Kdyn(i, j) * T(i, m, j)
                    Next m
                Next j
                For j = 0 To 11
                    For m = 0 To 11
                        For n = 0 To 11
                            KGdyn(i, j, m) = KGdyn(i, j, m) + T(i, j, n) * T1(n, m)
                        Next n
                    Next m
                Next j
            End If

        Next i
    End Sub

    '*******************************************************
    '  Subroutine FindKYZL
    '*******************************************************
    'Adjusts KYZL at each node based on the calculated Rd.
    'Rd needs to be calculated before FindKYZL is called
    'INPUTS:
    '   nNodes = number of nodes
    '   KYZL = permanent result
    '   KYZinc = current adjustment amount
    '   KYZLmin = minimum practical KYZL
    '   RDL = distance from the centerline and a specific node, calculated in a previous step
    '   LastYZ = type of last KYZ change
    '   KYZLmult = multiplier used to determine the type of KYZ change.
    '   MaxInc = Maximum nodal KYZ increase per iteration

    Protected Sub FindKYZL(ByRef it As Integer, ByRef nNodes As Integer, ByRef KYZL() As Double, ByRef KYZweight() As Double,
                           ByRef KYZinc() As Double, ByRef KYZLmin As Double, ByRef RDL() As Double, ByRef RC() As Double,
                           ByRef LastYZ() As Integer, ByRef KYZLmult As Double, ByRef MaxInc As Integer,
                           ByRef FixDOF(,) As Double, ByRef Err As Double, ByRef MaxErr As Double, ByRef LastErr As Double,
                           ByRef Kcenterline As Double, ByRef dynamic As Integer)


        ' Tunes each node's wall spring factor so its lateral distance settles at its clearance.
        ' Pass 1 sets starting values and pass 2 takes a first step. Later passes shrink the step
        ' by KYZLmult on a reversal and grow it by 0.9·KYZLmult after more than MaxInc steps in
        ' one direction. Nodes held in both lateral directions get no wall spring.
        Dim i As Integer
        Dim err2 As System.DivideByZeroException

        err2 = New System.DivideByZeroException("Division by zero in FindKYZL: KYZLmult is probably 0")

        ' A positive, or clearly negative, centerline stiffness fixes the springs after the first
        ' pass.
        If it > 1 And (Kcenterline > 0 Or Kcenterline < -0.1) Then Exit Sub

        If it = 1 Then
            ' Dynamic steps keep the springs of the previous step.
            If dynamic = 1 Then Exit Sub
            For i = 0 To nNodes - 1
                LastYZ(i) = 0
                If FixDOF(1, i) > 0 And FixDOF(2, i) > 0 Then 'Fixed in both Y and Z directions
                    KYZL(i) = 0
                    ' KYZLmin is ByRef, so this change persists in CalcFEA for the rest of the
                    ' run.
                    KYZLmin = 0.000001
                Else
                    If Kcenterline > 0 Then
                        ' With a positive centerline stiffness, every free node gets a fixed
                        ' factor of half the given value.
                        KYZL(i) = Kcenterline / 2
                    ElseIf Kcenterline < -0.1 Then
                        KYZL(i) = 0
                    Else
                        ' Starts at the sine of inclination with a step of a ninth of it, never
                        ' below KYZLmin; a vertical node starts at one step.
                        KYZL(i) = KYZweight(i)
                        KYZinc(i) = Math.Max(KYZweight(i) / 9, KYZLmin)

                        If KYZL(i) = 0 Then KYZL(i) = KYZinc(i)

                    End If
                End If
            Next
        Else
            ' While the error keeps falling after pass 2, the minimum factor shrinks with it,
            ' reaching 1e−6 once the error is below 0.001.
            If Math.Abs(Err) < Math.Abs(LastErr) And it > 2 Then
                'Adapts the KYZLmin to the current force error;
                'otherwise can precipitate convergence problems.
                If Math.Abs(Err) < 0.1 Then KYZLmin = 0.0001
                If Math.Abs(Err) < 0.01 Then KYZLmin = 0.00001
                If Math.Abs(Err) < 0.001 Then KYZLmin = 0.000001
            End If

            For i = 0 To nNodes - 1
                If FixDOF(1, i) > 0 And FixDOF(2, i) > 0 Then
                    KYZL(i) = 0
                    KYZLmin = 0.000001
                Else
                    ' And binds tighter than Or. A node is left alone when within tolerance, or
                    ' when already at the minimum and inside the hole.
                    If Math.Abs(RDL(i) - RC(i)) <= MaxErr Or KYZL(i) <= KYZLmin And RDL(i) < RC(i) Then Continue For
                    ' First adjustment: one step down if the node sits inside its clearance, one
                    ' step up if it is beyond it.
                    If it = 2 Then
                        If RDL(i) < RC(i) Then      'Decrease KYZL
                            KYZL(i) -= KYZinc(i)
                            If KYZL(i) < KYZLmin Then KYZL(i) = KYZLmin
                            LastYZ(i) = -1
                        ElseIf RDL(i) > RC(i) Then           'Increase KYZL
                            KYZL(i) += KYZinc(i)
                            LastYZ(i) = 1
                        End If
                    Else
                        ' Inside the clearance, a reversal from increasing divides the step by
                        ' KYZLmult, so 0.1 becomes 0.0625. The spring drops to 0 if it would fall
                        ' below the minimum.
                        If RDL(i) < RC(i) Then
                            'Smaller increments if new K is being tried for the second time.
                            If (LastYZ(i) > 0) Then
                                KYZinc(i) /= KYZLmult
                            End If
                            ' More than MaxInc consecutive decreases grow the step by 1.44 and
                            ' restart the count.
                            If LastYZ(i) < -MaxInc Then
                                KYZinc(i) *= KYZLmult * 0.9           'Avoid equality at MaxInc
                                LastYZ(i) = -1
                            End If
                            If (KYZinc(i) < KYZLmin) Then KYZinc(i) = KYZLmin
                            KYZL(i) -= KYZinc(i)
                            If (KYZL(i) < KYZLmin) Then KYZL(i) = 0
                            If LastYZ(i) > 0 Then
                                LastYZ(i) = -1
                            Else
                                LastYZ(i) -= 1
                            End If

                        ElseIf RDL(i) > RC(i) Then
                            'Smaller increments if new K is being tried for the second time
                            If LastYZ(i) < 0 Then
                                ' Beyond the clearance the same rules apply, mirrored.
                                KYZinc(i) /= KYZLmult
                            End If
                            If LastYZ(i) > MaxInc Then
                                KYZinc(i) *= KYZLmult * 0.9           'Avoid equality at MaxInc
                                LastYZ(i) = 1
                            End If
                            If (KYZinc(i) < KYZLmin) Then KYZinc(i) = KYZLmin
                            KYZL(i) += KYZinc(i)
                            If LastYZ(i) < 0 Then
                                LastYZ(i) = 1
                            Else
                                LastYZ(i) += 1
                            End If
                        End If

                        ' A zero KYZLmult makes the step infinite, which throws here.
                        If Double.IsInfinity(KYZinc(i)) Or Double.IsNaN(KYZinc(i)) Then
                            Throw err2
                        End If
                        ' A spring within 1% of its starting value snaps back to that value.
                        If KYZweight(i) > KYZLmin AndAlso Math.Abs(KYZL(i) - KYZweight(i)) / KYZweight(i) < 0.01 Then
                            KYZL(i) = KYZweight(i)
                        End If
                    End If
                End If
            Next i
        End If
    End Sub

    '*******************************************************
    '  Function FindRF
    '*******************************************************
    'Finds the spring force given a certain radial deflection RP
    'by interpolating the spring curve.

    Protected Function FindRF(ByRef nPts As Integer, ByRef CLtype As Integer, ByRef RP As Double, ByRef RFvsRP(,,) As Double) As Double
        ' Linear interpolation on the spring curve of type CLtype, with deflections increasing
        ' down the rows. Points at 0.1, 0.3 and 0.6 in with forces of 500, 300 and 0 lbf, and RP
        ' of 0.45, select the last segment and give 150 lbf.
        Dim RF As Double
        Dim i As Integer
        Dim j As Integer
        Dim err As System.DivideByZeroException

        err = New System.DivideByZeroException("Division by zero in FindRF: RFvsRP has 2 identical points")

        ' i is the upper point of the segment holding RP; the first segment is the default.
        i = 1                   'Second point
        If nPts >= 3 And RP > RFvsRP(1, 0, CLtype) Then
            i = 2
        End If
        If nPts >= 4 And RP > RFvsRP(2, 0, CLtype) Then
            i = 3
        End If
        If nPts >= 5 And RP > RFvsRP(3, 0, CLtype) Then
            i = 4
        End If
        j = i - 1
        ' Exact matches return the stored force.
        If RP = RFvsRP(j, 0, CLtype) Then
            RF = RFvsRP(j, 1, CLtype)
        ElseIf RP = RFvsRP(i, 0, CLtype) Then
            RF = RFvsRP(i, 1, CLtype)
        Else
            RF = RFvsRP(j, 1, CLtype) + (RFvsRP(i, 1, CLtype) - RFvsRP(j, 1, CLtype)) * (RP - RFvsRP(j, 0, CLtype)) / (RFvsRP(i, 0, CLtype) - RFvsRP(j, 0, CLtype))
            If RFvsRP(i, 0, CLtype) - RFvsRP(j, 0, CLtype) = 0 Then
                Throw err
            End If
        End If

        FindRF = RF
    End Function

    '*******************************************************
    ' FindUfortotalFy
    ' Finds the radius of the centerline of the arms from the total
    ' lateral force using the centralizer look-up table
    '*******************************************************
    Protected Sub FindUfortotalFy(ByRef u As Double, ByRef CLnum As Integer,
                                  ByRef CLcurve(,,) As Double, ByRef totalFy As Double,
                                  ByRef CLOD As Double, ByRef rh As Double)
        ' Inverse lookup on the centralizer table. It finds the row whose lateral force is nearest
        ' totalFy and its closer neighbour, then interpolates the radius between them, clamped to
        ' the table range. A flat pair returns the neighbour's radius, or, for zero force, the
        ' radius at which the current OD just touches.
        Dim Sdiff As Double
        Dim SdiffTemp As Double
        Dim JMIN As Integer
        Dim JMAX As Integer
        Dim J As Integer

        JMIN = 0
        Sdiff = Math.Abs(totalFy - CLcurve(0, 2, CLnum))
        ' Rows 0 to 8 are scanned; ties keep the earlier row.
        For J = 0 To 8
            'Find the table row closest to the total lateral force
            SdiffTemp = Math.Abs(totalFy - CLcurve(J, 2, CLnum))
            If SdiffTemp < Sdiff Then
                JMIN = J
                Sdiff = SdiffTemp

            End If
        Next

        ' Row 0 pairs with row 1; otherwise the neighbour with the closer force is used.
        If JMIN = 0 Then
            JMAX = 1
        ElseIf JMIN = 9 Then
            JMAX = 8
        Else
            If Math.Abs(totalFy - CLcurve(JMIN + 1, 2, CLnum)) < _
               Math.Abs(totalFy - CLcurve(JMIN - 1, 2, CLnum)) Then
                JMAX = JMIN + 1
            Else
                JMAX = JMIN - 1
            End If
        End If
        If Math.Abs(CLcurve(JMIN, 2, CLnum) - CLcurve(JMAX, 2, CLnum)) <= 0.0001 Then
            ' When both forces are near zero, reveal has just begun, and the radius is the
            ' clearance left by the current effective OD.
            If Math.Abs(CLcurve(JMIN, 2, CLnum)) <= 0.00001 Then
                'Onset of reveal
                u = rh - CLOD / 2
                Exit Sub
            Else
                u = CLcurve(JMAX, 0, CLnum)
            End If
        Else
            'Apply Linear interpolation to CLcurve
            u = CLcurve(JMAX, 0, CLnum) + (CLcurve(JMIN, 0, CLnum) - CLcurve(JMAX, 0, CLnum)) _
                * (totalFy - CLcurve(JMAX, 2, CLnum)) / (CLcurve(JMIN, 2, CLnum) - CLcurve(JMAX, 2, CLnum))
            'CHECK
            If u < CLcurve(0, 0, CLnum) Then
                u = CLcurve(0, 0, CLnum)
            ElseIf u > CLcurve(9, 0, CLnum) Then
                u = CLcurve(9, 0, CLnum)
            End If
        End If
    End Sub

    '*******************************************************
    ' FindWCFandFy
    ' Finds the total WCF and Fy at the point where u equals
    ' the input u.
    '*******************************************************

    Protected Sub FindWCFandFy(ByRef u As Double, ByRef CLnum As Integer,
                               ByRef CLcurve(,,) As Double, ByRef totalWCF As Double,
                               ByRef totalFy As Double)
        ' Finds the last row with a radius at or below u among rows 0 to 8, and interpolates
        ' contact and lateral force between it and the next row. Exact radius matches return the
        ' row directly. A u below the table extrapolates from rows 0 and 1, and a pair with equal
        ' radii leaves the outputs as the caller passed them.
        Dim JMAX As Integer
        Dim JMIN As Integer
        Dim J As Integer

        JMIN = -1
        For J = 0 To 8
            If u >= CLcurve(J, 0, CLnum) Then JMIN = J
        Next J
        If JMIN = -1 Then JMIN = 0
        JMAX = JMIN + 1
        If u = CLcurve(JMAX, 0, CLnum) Then
            totalWCF = CLcurve(JMAX, 1, CLnum)
            totalFy = CLcurve(JMAX, 2, CLnum)
            Exit Sub
        ElseIf u = CLcurve(JMIN, 0, CLnum) Then
            totalWCF = CLcurve(JMIN, 1, CLnum)
            totalFy = CLcurve(JMIN, 2, CLnum)
            Exit Sub
        End If

        If Math.Abs(CLcurve(JMIN, 0, CLnum) - CLcurve(JMAX, 0, CLnum)) < 0.00001 Then
            Exit Sub
        Else
            totalWCF = CLcurve(JMAX, 1, CLnum) + (CLcurve(JMIN, 1, CLnum) - CLcurve(JMAX, 1, CLnum)) _
                * (u - CLcurve(JMAX, 0, CLnum)) / (CLcurve(JMIN, 0, CLnum) - CLcurve(JMAX, 0, CLnum))
            'Find Fy
            totalFy = CLcurve(JMAX, 2, CLnum) + (CLcurve(JMIN, 2, CLnum) - CLcurve(JMAX, 2, CLnum)) _
                * (u - CLcurve(JMAX, 0, CLnum)) / (CLcurve(JMIN, 0, CLnum) - CLcurve(JMAX, 0, CLnum))
        End If

    End Sub

    '*******************************************************
    '  Subroutine KnuckleJoint
    '*******************************************************
    'Adjusts BSRF toward the knuckle joint maximum angle
    'Variables:
    '   BSRF = bending stiffness reduction factor
    '   KJhist = history of values from previous iterations

    Protected Sub KnuckleJoint(ByRef it As Integer, ByRef KJnum As Integer, ByRef BendAngle As Double,
                               ByRef MaxAngle As Double, ByRef MaxBendErr As Double, ByRef MinBSRF As Double,
                               ByRef KJhist(,) As Double, ByRef BSRF As Double, ByRef updaten As Boolean)

        ' Steers a knuckle joint's stiffness factor so its bend angle reaches MaxAngle. The first
        ' call for a joint records the angle and factor, then sets the factor to the minimum, or
        ' to 100 times it when the bend already exceeds the limit. Later calls take a secant step
        ' through the last two (angle, factor) pairs, clamped to [MinBSRF, 1]: going from (3°,
        ' 0.01) to (2°, 0.02) with a 2.5° limit gives 0.015.
        Dim BSRFSave As Double 'Storage for old BSRF

        'Set Upper and lower bounds for the BSRF
        If KJhist(KJnum, 1) = 0 Then
            ' A recorded factor of 0 counts as no history, so this start branch runs again.
            KJhist(KJnum, 0) = BendAngle
            KJhist(KJnum, 1) = BSRF
            If BendAngle < MaxAngle + MaxBendErr Then
                BSRF = MinBSRF
            Else
                BSRF = MinBSRF * 100
                ' Only the jump up sets updaten; the jump down leaves it as the caller passed it.
                updaten = True
            End If
        Else

            BSRFSave = BSRF

            ' Equal angles would divide by zero, so in that case the factor is kept.
            If (Math.Abs(BendAngle - KJhist(KJnum, 0)) >= 0.00001) Then
                BSRF = (BSRF - KJhist(KJnum, 1)) * (MaxAngle - BendAngle) / (BendAngle - KJhist(KJnum, 0)) + BSRF
            End If

            KJhist(KJnum, 0) = BendAngle
            KJhist(KJnum, 1) = BSRFSave

            If BSRF > 1 Then
                BSRF = 1
            End If

            If BSRF < MinBSRF Then
                BSRF = MinBSRF
            End If

            updaten = True
        End If
    End Sub

    '************************************************************************
    '  Subroutine Kvalues
    '************************************************************************
    'Calculates the beam-column stiffness values including the axial force.

    'Additional variables used in this subroutine:
    '    shear = include shear rigidity

    Protected Sub Kvalues(ByRef shear As Boolean, ByRef L As Double, ByRef G As Double, ByRef Ashear As Double,
                          ByRef EI As Double, ByRef Fa As Double, ByRef K11 As Double, ByRef K12 As Double,
                          ByRef K13 As Double, ByRef K14 As Double, ByRef K22 As Double, ByRef K23 As Double,
                          ByRef K24 As Double, ByRef K33 As Double, ByRef K34 As Double, ByRef K44 As Double)

        ' Beam-column stiffness for one bending plane with four end DOF, including shear
        ' flexibility through sigma and axial force through g1. Tension makes g1 negative and uses
        ' hyperbolic functions; compression makes it positive and uses trigonometric ones. With no
        ' axial force and no shear, K11, K12, K22 and K24 reduce to 12EI/L³, −6EI/L², 4EI/L and
        ' 2EI/L.
        Dim alpha As Double, beta As Double
        Dim sigma As Double
        Dim phi1 As Double, phi2 As Double, phi3 As Double, phi4 As Double
        Dim bL As Double, g1 As Double, gamma1 As Double, tau As Double
        Dim err As System.DivideByZeroException

        err = New System.DivideByZeroException("Division by zero in Kvalues: G=0, Ashear=0, EI=0, or delta=0")

        If shear Then
            ' Shear flexibility parameter EI/(G·As); it is zero when shear is excluded.
            sigma = EI / (G * Ashear)
            If G = 0 Or Ashear = 0 Then
                Throw err
            End If
        Else
            sigma = 0
        End If

        ' Fa is positive in tension. Forces under 0.01 lbf are treated as zero, which avoids
        ' dividing by a tiny g1.
        bL = -Fa
        If Math.Abs(bL) < 0.01 Then bL = 0
        g1 = bL / EI

        If EI = 0 Then
            Throw err
        End If
        ' With zero axial force, the polynomial limits of the transfer functions are used.
        If g1 = 0 Then
            phi1 = 1
            phi2 = L
            phi3 = L ^ 2 / 2
            phi4 = L ^ 3 / 6
        Else
            If g1 > 0 Then
                gamma1 = Math.Sqrt(g1)
                alpha = Math.Cos(gamma1 * L)
                beta = Math.Sin(gamma1 * L) / gamma1
            ElseIf g1 < 0 Then
                gamma1 = Math.Sqrt(-g1)
                ' Past a γL of 30, cosh is already about 5e12, so both functions are replaced by
                ' 1e14 and its ratio to γ.
                If Math.Abs(gamma1 * L) > 30 Then
                    'cosh, sinh overflow in this case
                    alpha = Math.Pow(10, 14)
                    beta = alpha / gamma1
                Else
                    alpha = Math.Cosh(gamma1 * L)
                    beta = Math.Sinh(gamma1 * L) / gamma1
                End If
            End If

            phi1 = alpha
            phi2 = beta
            phi3 = (1 - alpha) / g1
            phi4 = (L - beta) / g1
        End If

        ' Denominator shared by all coefficients; it is L⁴/12 in the zero-force, no-shear case.
        tau = phi3 ^ 2 - phi2 * (phi4 - sigma * (phi2 + g1 * phi4))

        K11 = phi2 * (phi1 + g1 * phi3) * EI / tau
        K12 = (phi3 * phi1 - phi2 * phi2) * EI / tau
        K13 = -phi2 * EI / tau
        K14 = -phi3 * EI / tau
        K22 = (-phi1 * (phi4 - sigma * (phi2 + g1 * phi4)) + phi2 * phi3) * EI / tau
        K23 = -K14
        K24 = (phi4 - sigma * (phi2 + g1 * phi4)) * EI / tau
        K33 = K11
        K34 = phi3 * (phi1 + g1 * phi3) * EI / tau
        K44 = K22
        If tau = 0 Then Throw err

    End Sub

    '*******************************************************
    '  Subroutine StraightR
    '*******************************************************
    'Initialize R values by applying all bending within an element to the element's closest node

    'Inputs:
    '      nElem = # of elements
    '      E(i) = E
    '      I(i) = I
    '      L(i) = L
    '      Theta(i) = theta
    '      Gamma(i) = gamma
    'Outputs:
    '      RLStraight(i, k) = RL values for element i

    Protected Sub StraightR(ByRef nElem As Integer, ByRef E() As Double, ByRef I() As Double, ByRef L() As Double,
                            ByRef Theta() As Double, ByRef Gamma() As Double, ByRef ElemGamma() As Double,
                            ByVal Utotal() As Double, ByRef RLStraight(,) As Double, ByRef BSRF() As Double,
                            ByRef BendAngle() As Double, ByRef BendDirection() As Double,
                            ByRef DegtoRad As Double, ByRef HingeMom() As Double)

        ' Pre-bend end moments per element: bending stiffness times the angle change across the
        ' element over its length, placed on the end rotations and negated on the start. A bent
        ' sub adds its own angle in its bend direction, and unless bending fatigue mode is on, the
        ' resultant is capped at the hinge moment. EI of 3e8 lbf·in² and 1° over 360 in give about
        ' 14,540 in·lbf.
        Dim Kprime As Double
        Dim deltaTheta As Double
        Dim deltaGamma As Double
        Dim deltaGammaEff As Double
        Dim err As System.DivideByZeroException
        Dim ie As Integer
        Dim alphas As Double, alphae As Double
        Dim gammaStart As Double
        Dim ThetaAvg As Double
        Dim GammaAvg As Double
        Dim gammas As Double
        Dim SRBending As Double

        err = New System.DivideByZeroException("Division by zero in StraightR: Length is 0")

        gammaStart = Gamma(0)   'This variable is used to detect if rotation is left or right at the first node
        alphas = -999
        alphae = -999

        ' Sized one row per element by 12 columns.
        ReDim Preserve RLStraight(nElem - 1, 11)

        For ie = 0 To nElem - 1
            Kprime = E(ie) * I(ie) * BSRF(ie)
            'Calculate the angle changes (theta and gamma) between the start of the element and the end of the element.

            CalcElementAngles(Theta(ie), Theta(ie + 1), Gamma(ie), Gamma(ie + 1), deltaTheta, deltaGamma, _
                              deltaGammaEff, ThetaAvg, GammaAvg)

            deltaTheta *= DegtoRad
            deltaGammaEff *= DegtoRad

            If alphas = -999 Then alphas = deltaTheta
            If alphae = -999 Then alphae = deltaGamma

            ' The inclination change drives DOF 11 and the effective azimuth change drives DOF 10;
            ' DOF 10 takes the sign of the end node's cos γ.
            RLStraight(ie, 11) = Kprime * deltaTheta / L(ie)
            RLStraight(ie, 10) = Kprime * deltaGammaEff / L(ie) * Math.Sign(Math.Cos(Gamma(ie + 1) * DegtoRad))
            alphas = deltaTheta
            alphae = deltaGamma

            If L(ie) = 0 Then Throw err
            ' Bend angle and direction are in degrees; the cosine of the direction goes to DOF 11
            ' and the sine to DOF 10.
            If BendAngle(ie) <> 0 Then
                SRBending = Kprime * BendAngle(ie) * DegtoRad / L(ie)
                gammas = BendDirection(ie) * DegtoRad
                RLStraight(ie, 11) = RLStraight(ie, 11) - SRBending * Math.Cos(gammas)
                RLStraight(ie, 10) = RLStraight(ie, 10) - SRBending * Math.Sin(gammas)
            End If

            'If hinge moment is exceeded then use hingemom to calc Rl
            'Default hinge moment is the maximum source material bending moment
            If Not mBendingFatigue Then
                ' Both components shrink by the same ratio, keeping the moment's direction. A
                ' resultant of 1.2e6 against a hinge moment of 1e6 scales each by about 0.833.
                SRBending = Math.Sqrt(RLStraight(ie, 10) ^ 2 + RLStraight(ie, 11) ^ 2)
                If SRBending > HingeMom(ie) AndAlso SRBending <> 0 Then
                    RLStraight(ie, 11) = RLStraight(ie, 11) * (HingeMom(ie) / SRBending)
                    RLStraight(ie, 10) = RLStraight(ie, 10) * (HingeMom(ie) / SRBending)
                End If
            End If

            ' Start-node moments are the negatives of the end-node ones, so each element is in
            ' moment balance.
            RLStraight(ie, 5) = -RLStraight(ie, 11)
            RLStraight(ie, 4) = -RLStraight(ie, 10)
        Next ie
    End Sub

    '*******************************************************
    '  Subroutine CalcStretch
    '*******************************************************
    'Finds tool string stretch in feet

    Protected Sub CalcStretch(ByVal nNodes As Integer, ByRef L() As Double,
                              ByRef A() As Double, ByRef E() As Double, ByRef Fx(,) As Double, ByRef FixDOF(,) As Double)
        ' Cumulative axial stretch from the axially fixed end, summing F·L/(A·E) per element with
        ' one end node's force. A force of 10000 lbf on 360 in, with A of 5 in² and E of 30e6 psi,
        ' adds 0.024.
        Dim i As Integer

        ReDim mStretch(nNodes - 1)

        'Stretch calc is dependent on the FixDOF
        If FixDOF(0, 0) > 0 Then
            ' A positive axial fixity at the first node starts the sum there; otherwise it starts
            ' at the last node and runs back.
            mStretch(0) = 0
            For i = 1 To nNodes - 1
                mStretch(i) = mStretch(i - 1) + Fx(0, i) * L(i - 1) / (A(i - 1) * E(i - 1))
            Next
        Else
            mStretch(nNodes - 1) = 0
            For i = nNodes - 2 To 0 Step -1
                mStretch(i) = mStretch(i + 1) + Fx(0, i) * L(i) / (A(i) * E(i))
            Next
        End If
    End Sub

    '*******************************************************
    '  Subroutine CalcWCFperFt
    '*******************************************************
    'Finds tool string lateral contact lbf/ft based on the element

    Protected Sub CalcWCFperFt(ByVal nElem As Integer, ByRef WCF() As Double, ByRef L() As Double)
        ' Spreads each node's contact force over the length it represents, half of each adjoining
        ' element, in feet. With lengths in inches that is (L1+L2)/24 ft, so 300 lbf between two
        ' 360 in elements gives 10 lbf/ft; end nodes use L/24.
        Dim nNodes As Integer
        Dim i As Integer
        Dim WCFElem() As Double     'Element WCF in lbf/ft

        nNodes = nElem + 1

        ' mWCFlbf below receives a copy, so later changes to WCF do not reach it.
        ReDim mWCFperFt(nNodes - 1), WCFElem(nElem - 1)

        'This subroutine is independent of the FixDOF
        mWCFlbf = CType(WCF.Clone, Double())

        mWCFperFt(0) = 24 * WCF(0) / L(0)

        For i = 1 To nNodes - 2
            mWCFperFt(i) = 24 * WCF(i) / (L(i - 1) + L(i))
        Next

        mWCFperFt(nNodes - 1) = 24 * WCF(nNodes - 1) / L(nElem - 1)
    End Sub

    '*******************************************************
    '  Subroutine CalcTorque
    '*******************************************************
    'Finds the torque in in*lbf and the bending moments

    Protected Sub CalcTorque(ByVal nElem As Integer, ByRef BHARadius() As Double, ByRef Rapplied(,) As Double,
                             ByRef E() As Double, ByRef G() As Double, ByRef I() As Double, ByRef J() As Double,
                             ByRef L() As Double, ByRef BSRF() As Double, ByRef Rloc(,) As Double,
                             ByRef Rloc0(,) As Double, ByRef Uloc(,,) As Double)

        ' Propagates torque upward from the last node. The last element's end carries the applied
        ' torque and each start carries its negative; the element above then gets that plus the
        ' node's tangential friction times radius. An applied 5000 in·lbf with 100 lbf friction on
        ' a 2 in radius gives 5200 in the element above. Twist accumulates as torque over GJ/L,
        ' and bending moments are then recomputed from the final node angles.
        Dim ie As Integer   'Pointer for element
        Dim K As Double     'I * E * BSRF
        Dim nNodes As Integer
        Dim deltaTheta As Double, deltaGamma As Double, deltaGammaEff As Double
        Dim ThetaAvg As Double, GammaAvg As Double


        nNodes = nElem + 1

        'This subroutine is not affected by FixDOF
        'Torque on the last node is the applied torque

        Uloc(9, nElem - 1, 2) = 0
        ' Twist is measured from zero at the last element's end, which carries the torque applied
        ' at the last node.
        Rloc(9, nElem - 1) = Rapplied(3, nNodes - 1)

        'Torque goes from bit to top
        For ie = nElem - 1 To 1 Step -1
            ' The start carries the negative of the end torque, and twist grows by torque over
            ' GJ/L.
            Rloc(3, ie) = -Rloc(9, ie)
            Uloc(3, ie, 2) = Uloc(9, ie, 2) + Rloc(3, ie) / (G(ie) * J(ie) / L(ie))
            ' Reads the tangential friction through the FtWCF property.
            Rloc(9, ie - 1) = -Rloc(3, ie) + FtWCF(ie) * BHARadius(ie)
            Uloc(9, ie - 1, 2) = Uloc(3, ie, 2)
        Next

        Rloc(3, 0) = -Rloc(9, 0)
        Uloc(3, 0, 2) = Uloc(9, 0, 2) + Rloc(3, 0) / (G(0) * J(0) / L(0))

        For ie = 0 To nElem - 1
            K = E(ie) * I(ie) * BSRF(ie)

            'Calculate the angle changes (theta and gamma) between the start of the element and the end of the element.
            CalcElementAngles(mTheta(ie), mTheta(ie + 1), mGamma(ie), mGamma(ie + 1), deltaTheta, deltaGamma, deltaGammaEff, ThetaAvg, GammaAvg)

            deltaTheta *= DegToRad
            deltaGammaEff *= DegToRad

            ' Same moment rule as StraightR, without bent subs or the hinge cap.
            Rloc(11, ie) = K * deltaTheta / L(ie)
            Rloc(10, ie) = K * deltaGammaEff / L(ie)

            Rloc(5, ie) = -Rloc(11, ie)
            Rloc(4, ie) = -Rloc(10, ie)
        Next
    End Sub

    '*******************************************************
    '  Subroutine SoftStringTFM
    '*******************************************************
    'Finds axial forces and friction forces with a soft string model
    'as the starting point of the FEA

    Public Sub SoftStringTFM(ByVal nNodes As Integer,
                             ByRef Weight() As Double, ByRef Mu() As Double,
                             ByRef MuFactAx() As Double, ByVal AxialSpeed As Double,
                             ByRef RPM() As Double, ByRef BHAODGeom(,) As Double,
                             ByRef BHARadius() As Double, ByRef Rapplied(,) As Double, ByVal UseHBL As Boolean,
                             ByVal Kcenterline As Double, ByRef HBL() As Double, ByRef RC() As Double,
                             ByRef E() As Double, ByRef I() As Double, ByRef L() As Double,
                             ByRef AddWCF() As Double, ByRef Fx(,) As Double)

        ' Soft-string torque and drag estimate. Each element's normal force comes from its lateral
        ' weight and the axial force turning through the dogleg. Axial friction is normal force
        ' times the axial share of sliding, and axial force is summed from the bottom up. Five
        ' passes refine this, each reusing the previous pass's axial forces in the dogleg term.
        ' The routine fills Fx row 0, mFaWCF and, through CalcWCFperFt, the contact force outputs.
        Const DegToRadExact As Double = Math.PI / 180

        Dim ie As Integer           'Pointer for points
        Dim DeltaTheta As Double
        Dim DeltaGamma As Double
        Dim DeltaGammaEff As Double
        Dim ThetaAvg As Double
        Dim GammaAvg As Double
        Dim RPMavg As Double
        Dim Vlocalx As Double       'Local axial velocity
        Dim Vlocaly As Double       'Local tangential velocity
        Dim Vt As Double            'Local total velocity
        Dim Vmx As Double
        Dim costheta As Double
        Dim FyTemp As Double
        Dim Fy_fw As Double
        Dim Fz_fw As Double
        Dim ForceSum As Double
        Dim Wx As Double
        Dim BuckWCFelem As Double
        Dim passNum As Integer

        ' Normal force per node, rebuilt on each pass.
        Dim RymTemp(nNodes - 1) As Double
        ReDim mFaWCF(nNodes - 1)

        ReDim Fx(1, nNodes - 1)
        Fx(0, nNodes - 1) = Rapplied(0, nNodes - 1)

        'Lateral forces acting on the bottom node
        CalcElementAngles(mTheta(nNodes - 2), mTheta(nNodes - 1), mGamma(nNodes - 2), mGamma(nNodes - 1), DeltaTheta, DeltaGamma, DeltaGammaEff, ThetaAvg, GammaAvg)

        FyTemp = Weight(nNodes - 1) * Math.Sin(ThetaAvg * DegToRadExact)
        Fy_fw = Fx(0, nNodes - 1) * 2 * Math.Sin(DeltaTheta * DegToRadExact / 2)
        Fz_fw = Fx(0, nNodes - 1) * 2 * Math.Sin(DeltaGamma * DegToRadExact / 2) * Math.Sin(ThetaAvg * DegToRadExact)

        'Calculate Fa only for the bottom node.  WCF to be added later
        ForceSum = FyTemp - Fy_fw
        RymTemp(nNodes - 1) = Math.Sqrt(ForceSum ^ 2 + Fz_fw ^ 2)

        Vmx = Mu(nNodes - 1) * MuFactAx(nNodes - 2)

        Vlocalx = AxialSpeed * 0.2
        Vlocaly = -RPM(nNodes - 2) * PI / 30 * BHARadius(nNodes - 1)

        Vt = Math.Sqrt(Vlocalx ^ 2 + Vlocaly ^ 2)
        If Vt <> 0 Then
            costheta = Vlocalx / Vt
        Else
            costheta = 0
        End If
        Vmx *= costheta

        mFaWCF(nNodes - 1) = -RymTemp(nNodes - 1) * Vmx

        For passNum = 1 To 5 ' Iterative loops

            ReDim RymTemp(nNodes - 1)

            For ie = nNodes - 2 To 0 Step -1

                'Calculate the angle changes (theta and gamma) between the start of the element and the end of the element.
                CalcElementAngles(mTheta(ie), mTheta(ie + 1), mGamma(ie), mGamma(ie + 1), DeltaTheta, DeltaGamma, DeltaGammaEff, ThetaAvg, GammaAvg)
                FyTemp = Weight(ie) * Math.Sin(ThetaAvg * DegToRadExact)

                Wx = Weight(ie) * Math.Cos(ThetaAvg * DegToRadExact)

                If ie = nNodes - 2 Then
                    Wx = (Weight(ie + 1) + Weight(ie) / 2) * Math.Cos(ThetaAvg * DegToRadExact)
                ElseIf ie = 0 Then
                    Wx = (Weight(ie) + Weight(ie + 1) / 2) * Math.Cos(ThetaAvg * DegToRadExact)
                Else
                    Wx = (Weight(ie) + Weight(ie + 1)) / 2 * Math.Cos(ThetaAvg * DegToRadExact)
                End If
                If passNum = 1 Then Fx(0, ie) = Fx(0, ie + 1) + Wx

                Fy_fw = (Fx(0, ie) + Fx(0, ie + 1)) / 2 * Math.Sin(DeltaTheta * DegToRadExact)
                Fz_fw = (Fx(0, ie) + Fx(0, ie + 1)) / 2 * Math.Sin(DeltaGamma * DegToRadExact) * Math.Sin(ThetaAvg * DegToRadExact)

                ForceSum = FyTemp - Fy_fw
                RymTemp(ie) = Math.Sqrt(ForceSum ^ 2 + Fz_fw ^ 2)

                If ie = 0 Then
                    RPMavg = RPM(ie)
                    Vmx = Mu(ie) * MuFactAx(ie)
                ElseIf ie = nNodes - 1 Then
                    RPMavg = RPM(ie - 1)
                    Vmx = Mu(ie - 1) * MuFactAx(ie - 1)
                ElseIf BHAODGeom(ie - 1, 1) > BHAODGeom(ie, 0) Then
                    RPMavg = RPM(ie - 1)
                    Vmx = Mu(ie - 1) * MuFactAx(ie - 1)
                Else
                    RPMavg = RPM(ie)
                    Vmx = Mu(ie) * MuFactAx(ie)
                End If

                Vlocalx = AxialSpeed * 0.2
                Vlocaly = -RPMavg * PI / 30 * BHARadius(ie)


                Vt = Math.Sqrt(Vlocalx ^ 2 + Vlocaly ^ 2)
                If Vt <> 0 Then
                    costheta = Vlocalx / Vt
                Else
                    costheta = 0
                End If


                Vmx *= costheta
                'Adding the Buckled Wcf contribution
                If UseHBL AndAlso Kcenterline <> 0 AndAlso (Fx(0, ie) + Fx(0, ie + 1)) / 2 < HBL(ie) Then
                    BuckWCFelem = RC(ie) * ((Fx(0, ie) + Fx(0, ie + 1)) / 2) ^ 2 / (4 * E(ie) * I(ie)) * L(ie)
                    RymTemp(ie) = Math.Max(RymTemp(ie), BuckWCFelem)
                End If
                If RymTemp(ie) > 0.1 Then
                    RymTemp(ie) = RymTemp(ie) + AddWCF(ie)
                End If

                mFaWCF(ie) = -RymTemp(ie) * Vmx

                Fx(0, ie) = Fx(0, ie + 1) + Wx + mFaWCF(ie) + Rapplied(0, ie)

            Next
        Next
        CalcWCFperFt(nNodes - 1, RymTemp, L)
    End Sub

    '*******************************************************
    '  Function BucklingLoad
    '*******************************************************
    'BucklingLoad calculates the buckling load with or without
    'Coulomb friction.

    'INPUTS:
    '   EI = bending stiffness
    '   Delr = radial clearance
    '   incl = inclination (radians)
    '   Dincl_Ds = slope of inclination along wellbore (radians/ft)
    '   Dazim_Ds = slope of azimuth along wellbore (radians/ft)
    '   Weight = effective weight
    '   percent_err = desired accuracy (%)
    '   mu = coefficient of friction
    '   sw_mu = friction stability switch (1 adds friction)
    '   BuckLoadModel = model number to be used in calculations
    '   iterations = number of iterations (negative if no convergence)
    'OUTPUT:
    '   BucklingLoad = buckling load (lbs)

    Public Function BucklingLoad(ByRef EI As Double, ByRef Delr As Double, ByRef incl As Double,
                                    ByRef Dincl_Ds As Double, ByRef Dazim_Ds As Double, ByRef Weight As Double,
                                    ByRef percent_err As Double, ByRef mu As Double, ByRef sw_mu As Integer,
                                    ByRef BuckLoadModel As Integer, ByRef iterations As Integer) As Double

        Dim CritBuckLoad_neg As Double      'critical buckling load
        Dim CritLoadPrev As Double          'critical buckling load of the previous iteration
        Dim A As Double                     'variable = Fexp * EI / radius
        Dim Fexp As Double
        Dim err_percent_loc As Double       'percent error for the critical buckling load
        Dim BuckLoadMin As Double           'minimal load value
        Dim sin_incl As Double              'the absolute value of the sine of the inclination
        Dim np As Integer                   'number of iterations to converge to the solution
        Dim K1 As Double
        Dim K2 As Double
        Dim K3 As Double

        iterations = 0
        If Weight = 0 Then
            Weight = 0.00001
        End If

        BuckLoadMin = -1.94 * (EI * Weight ^ 2) ^ (1 / 3)
        If BuckLoadModel >= 2 Then
            BuckLoadMin = BuckLoadMin / Math.Sqrt(2)
        End If
        sin_incl = Math.Abs(Math.Sin(incl))

        'For hole inclinations less than 5 degrees,
        'the directional and tortuosity curvatures have little effect on the buckling load.
        If Math.Abs(Dazim_Ds) > DegToRad And incl < 0.0872664625997165 Then
            Dazim_Ds = 0
        End If

        'If the magnitudes of the curvatures are extremely small, they have no effect on the buckling load
        If Math.Abs(Dincl_Ds) < 0.000001 Then Dincl_Ds = 0
        If Math.Abs(Dazim_Ds) < 0.000001 Then Dazim_Ds = 0

        Fexp = 4
        If BuckLoadModel <= 1 Then
            Fexp = 8
        End If
        If BuckLoadModel = 1 Or BuckLoadModel = 3 Then
            Fexp = 4 * Fexp
        End If
        A = Fexp * EI / Delr

        If Dincl_Ds = 0 And Dazim_Ds = 0 Then
            'no change in inclination or azimuth.
            CritBuckLoad_neg = -Math.Sqrt(A * Weight * Math.Abs(sin_incl))
            If CritBuckLoad_neg > BuckLoadMin Then CritBuckLoad_neg = BuckLoadMin
            If sw_mu <> 0 Then CritBuckLoad_neg = CritBuckLoad_neg * Math.Sqrt(1 + mu)
        Else
            If Dazim_Ds = 0 Then
                'hole changes inclination, but does not turn left or right
                K1 = -0.5 * A * Dincl_Ds
                K3 = K1 ^ 2 + A * Weight * sin_incl
                Dim Kconstant As Double
                Kconstant = K1 ^ 2 - A * Weight * sin_incl
                If K3 >= 0 Then
                    K2 = Math.Sqrt(K3)
                    CritBuckLoad_neg = K1 - K2
                End If
                If Dincl_Ds < 0 And Kconstant > 0 Then
                    K2 = Math.Sqrt(Kconstant)
                    CritBuckLoad_neg = -K1 - K2
                End If
                If (sw_mu <> 0) Then CritBuckLoad_neg = CritBuckLoad_neg * Math.Sqrt(1 + mu)
                If CritBuckLoad_neg > BuckLoadMin Then CritBuckLoad_neg = BuckLoadMin
            ElseIf Dincl_Ds = 0 Then
                'hole turns left or right, but does not change in inclination
                K1 = Math.Sqrt((A * Dazim_Ds * sin_incl) ^ 4 + 4 * (A * Weight * sin_incl) ^ 2) / 2
                K2 = (A * Dazim_Ds * sin_incl) ^ 2 / 2
                K3 = K2 + K1
                CritBuckLoad_neg = -Math.Sqrt(K3)
                If (sw_mu <> 0) Then CritBuckLoad_neg = CritBuckLoad_neg * Math.Sqrt(1 + mu)
                If CritBuckLoad_neg > BuckLoadMin Then CritBuckLoad_neg = BuckLoadMin
            Else
                'this section is for the most general case of 3D buckling, solved by iteration.
                Dim K2sign As Double
                CritLoadPrev = BuckLoadMin
                K2sign = -Math.Sqrt(A)
                For np = 1 To 50

                    K1 = CritLoadPrev * Dazim_Ds * sin_incl
                    K2 = -CritLoadPrev * Dincl_Ds + Weight * sin_incl
                    CritBuckLoad_neg = K2sign * Math.Sqrt(Math.Sqrt(K1 ^ 2 + K2 ^ 2))
                    err_percent_loc = Math.Abs((CritBuckLoad_neg - CritLoadPrev) / CritBuckLoad_neg * 100)
                    iterations = iterations + 1

                    If Math.Abs(err_percent_loc) < 0.1 Or Math.Abs(CritBuckLoad_neg - CritLoadPrev) <= 1 Then
                        If (sw_mu <> 0) Then CritBuckLoad_neg = CritBuckLoad_neg * Math.Sqrt(1 + mu)
                        If CritBuckLoad_neg > BuckLoadMin Then CritBuckLoad_neg = BuckLoadMin
                        Return CritBuckLoad_neg
                    End If

                    CritLoadPrev = CritBuckLoad_neg
                Next np

                'Default response when a convergent solution cannot be found.
                iterations = -iterations

                If (sw_mu <> 0) Then CritBuckLoad_neg = CritBuckLoad_neg * Math.Sqrt(1 + mu)
                If CritBuckLoad_neg > BuckLoadMin Then CritBuckLoad_neg = BuckLoadMin

            End If
        End If

        BucklingLoad = CritBuckLoad_neg
    End Function

    '*******************************************************
    '  Subroutine CalcWCFComponents
    '*******************************************************
    'WCFy and WCFz are the lateral and vertical components of the side force
    'Sign convention is Y+ up for the well and Z+ to the right for the well

    Protected Sub CalcWCFComponents(ByRef WCF As Double, ByRef Uloc(,,) As Double, ByRef nNodes As Integer,
                                    ByRef NodeIdx As Integer, ByRef WCFy As Double, ByRef WCFz As Double)
        Dim DeltaF As Double
        Dim Zeta As Double
        Dim WCFtot As Double 'Y+up and Z+right well coord sys
        If NodeIdx = 0 Then
            DeltaF = Uloc(1, NodeIdx, 2)
            Zeta = Uloc(2, NodeIdx, 2)
        ElseIf NodeIdx = nNodes - 1 Then
            DeltaF = Uloc(7, NodeIdx - 1, 2)
            Zeta = Uloc(8, NodeIdx - 1, 2)
        Else
            DeltaF = (Uloc(1, NodeIdx, 2) + Uloc(7, NodeIdx - 1, 2)) / 2
            Zeta = (Uloc(2, NodeIdx, 2) + Uloc(8, NodeIdx - 1, 2)) / 2
        End If
        WCFtot = Math.Sqrt(DeltaF ^ 2 + Zeta ^ 2)
        If WCFtot > 0 Then
            WCFy = -WCF * DeltaF / WCFtot
            WCFz = -WCF * Zeta / WCFtot
        Else
            WCFy = 0
            WCFz = 0
        End If

    End Sub

    '*******************************************************
    '  Subroutine CalcElementAngles1
    '*******************************************************
    'Calculates the change in theta and gamma between two adjacent elements
    'Input variables:
    '   Theta1, Theta2, Gamma1, Gamma2
    'Output variables:
    '   DTheta, DGamma, DGammaEff, ThetaAvg, GammaAvg

    Protected Sub CalcElementAngles1(ByVal Theta1 As Double, ByVal Theta2 As Double, ByVal Gamma1 As Double, ByVal Gamma2 As Double, _
                                        ByRef DTheta As Double, ByRef DGamma As Double, ByRef DGammaEff As Double, _
                                        ByRef ThetaAvg As Double, ByRef GammaAvg As Double)
        Dim RetTheta1 As Double
        Dim RetTheta2 As Double

        If Gamma1 = 90 Then
            RetTheta1 = Theta1
        ElseIf Gamma1 = -90 Or Gamma1 = 270 Then
            RetTheta1 = -Theta1
        Else
            RetTheta1 = Theta1 * Math.Sign(Math.Cos(Gamma1 * DegToRad))
        End If
        DGamma = Gamma2 - Gamma1
        RetTheta2 = Theta2 * Math.Sign(RetTheta1) * Math.Sign(Math.Cos(DGamma * DegToRad))
        If Math.Abs(RetTheta1) < 0.001 Then RetTheta1 = 0
        If Math.Abs(RetTheta2) < 0.001 Then RetTheta2 = 0

        DTheta = RetTheta2 - RetTheta1
        ThetaAvg = Math.Abs(RetTheta1 + RetTheta2) / 2

        If DGamma <> 0 AndAlso (Math.Abs(DGamma Mod 180) <= 0 Or Math.Abs(Math.Abs(DGamma Mod 180) - 180) <= 0) Then
            DGammaEff = 0
            GammaAvg = IIf(Theta1 >= Theta2, Gamma1, Gamma2)
        ElseIf Math.Cos(DGamma * DegToRad) < 0 Then
            DGammaEff = IIf(DGamma > 90, 180 - DGamma, -(180 + DGamma))
            GammaAvg = (Gamma1 + Gamma2) / 2
        Else
            DGammaEff = DGamma
            GammaAvg = (Gamma1 + Gamma2) / 2
        End If


        DGammaEff = DGammaEff * Math.Sin(ThetaAvg * DegToRad)
    End Sub

    Protected Sub CalcElementAngles2(ByVal Theta1 As Double, ByVal Theta2 As Double, ByVal Gamma1 As Double, ByVal Gamma2 As Double, _
                                            ByRef DTheta As Double, ByRef DGamma As Double, ByRef DGammaEff As Double, _
                                            ByRef ThetaAvg As Double, ByRef GammaAvg As Double)
        Dim RetTheta1 As Double
        Dim RetTheta2 As Double

        'Calculate the change in gamma, but limit it to 180 degrees
        DGamma = Gamma2 - Gamma1
        If DGamma > 180 Then
            DGamma = DGamma - 360
        ElseIf DGamma < -180 Then
            DGamma = DGamma + 360
        End If

        'Use Theta as given in all cases except when the behind loop case is present.
        RetTheta1 = Theta1
        RetTheta2 = Theta2
        DTheta = RetTheta2 - RetTheta1
        ThetaAvg = Math.Abs(RetTheta1 + RetTheta2) / 2

        If DGamma <> 0 AndAlso (Math.Abs(DGamma Mod 180) <= 0 Or _
            Math.Abs(Math.Abs(DGamma Mod 180) - 180) <= 0) Then
            DTheta = RetTheta2 + RetTheta1
            ThetaAvg = Math.Abs(RetTheta1 - RetTheta2) / 2
            DGammaEff = 0
            GammaAvg = Gamma1
        ElseIf Math.Cos(DGamma * DegToRad) < 0 Then
            DGammaEff = IIf(DGamma > 90, 180 - DGamma, -(180 + DGamma))
            GammaAvg = (Gamma1 + Gamma2) / 2
        Else
            DGammaEff = DGamma
            GammaAvg = (Gamma1 + Gamma2) / 2
        End If


        DGammaEff = DGammaEff * Math.Sin(ThetaAvg * DegToRad)
    End Sub

    Protected Sub CalcElementAngles3(ByVal Theta1 As Double, ByVal Theta2 As Double, ByVal Gamma1 As Double, ByVal Gamma2 As Double, _
                                        ByRef DTheta As Double, ByRef DGamma As Double, ByRef DGammaEff As Double, _
                                        ByRef ThetaAvg As Double, ByRef GammaAvg As Double)
        'Calculate the change in gamma, but limit it to 180 degrees
        Dim RetGamma As Double = Gamma1
        Dim gamma2temp As Double = Gamma2
        If gamma2temp - RetGamma > 180 Then
            gamma2temp = gamma2temp - 360
        End If
        If gamma2temp - RetGamma < -180 Then
            gamma2temp = gamma2temp + 360
        End If
        DGamma = gamma2temp - RetGamma

        Dim RetTheta As Double = Theta1
        Dim Theta2Temp As Double = Theta2

        DTheta = Theta2Temp - RetTheta

        ThetaAvg = Math.Abs(RetTheta + Theta2Temp) / 2
        ' The theta value does not change in a behind loop condition
        '   instead, gamma becomes the complement to 180 degrees of the original
        '   gamma value.

        If Math.Abs(DGamma) > 1 AndAlso (Math.Abs(DGamma Mod 180) <= 0 Or _
            Math.Abs(Math.Abs(DGamma Mod 180) - 180) <= 0) Then
            DTheta = Theta2Temp + RetTheta
            ThetaAvg = Math.Abs(RetTheta - Theta2Temp) / 2
            DGammaEff = 0
            GammaAvg = RetGamma
        ElseIf Math.Cos(DGamma * DegToRad) < 0 Then
            DTheta = Theta2Temp + RetTheta
            ThetaAvg = Math.Abs(RetTheta - Theta2Temp) / 2
            DGammaEff = DGamma
            GammaAvg = (RetGamma + gamma2temp) / 2
        Else
            DGammaEff = DGamma
            GammaAvg = (RetGamma + gamma2temp) / 2
        End If

        DGammaEff = DGammaEff * Math.Sin(ThetaAvg * DegToRad)
    End Sub

    Protected Sub CalcElementAngles(ByVal Theta1 As Double, ByVal Theta2 As Double, ByVal Gamma1 As Double, ByVal Gamma2 As Double, _
                                        ByRef DTheta As Double, ByRef DGamma As Double, ByRef DGammaEff As Double, _
                                        ByRef ThetaAvg As Double, ByRef GammaAvg As Double)
        'Calculate the change in gamma, but limit it to 180 degrees
        Dim gamma2temp As Double
        gamma2temp = Gamma2
        Dim gamma1temp As Double = Gamma1
        If gamma2temp - gamma1temp >= 180 Then
            gamma2temp = gamma2temp - 360
        End If
        If gamma2temp - gamma1temp <= -180 Then
            gamma2temp = gamma2temp + 360
        End If
        DGamma = gamma2temp - gamma1temp

        DTheta = (Theta2 * Math.Sign(Math.Cos(DGamma * DegToRad)) - Theta1) * Math.Sign(Math.Cos(gamma1temp * DegToRad))
        ThetaAvg = Math.Abs(Theta2 * Math.Sign(Math.Cos(DGamma * DegToRad)) + Theta1) / 2
        GammaAvg = (gamma1temp + gamma2temp) / 2
        If Math.Abs(Math.Abs(DGamma) - 180) < 0.001 Then DGamma = 0
        DGammaEff = DGamma * Math.Sin(ThetaAvg * DegToRad)
    End Sub

    Private Function CalcCapstanWCF(ByVal Depth1 As Double, ByVal Depth2 As Double, ByVal AxialForce1 As Double, _
                                   ByVal AxialForce2 As Double, ByVal PipeOD As Double, ByVal HoleDataRowCnt As Integer, _
                                   ByVal HoleData(,) As Double, ByVal TortDataRowCnt As Integer, ByVal TortDepthFrom() As Double, _
                                   ByVal TortDepthTo() As Double, ByVal TortPeriod() As Double, ByVal TortAmplitude() As Double) As Double

        Dim i As Integer, dL As Double, Depth As Double, AxialForce As Double, HoleID As Double, wcfElem As Double
        Dim Theta As Double, lambda As Double, adjAmplitude As Double
        Dim holeClear As Double 'Clearance between the ID of the hole and the OD of the pipe that the tortuosity can occur in
        Dim TortWCF As Double      'WCF for this segment

        On Error GoTo L1

        CalcCapstanWCF = 0
        Depth = (Depth1 + Depth2) / 2
        AxialForce = (AxialForce1 + AxialForce2) / 2

        If HoleDataRowCnt <= 0 Or TortDataRowCnt <= 0 Then
            Exit Function
        End If

        'If the pipe goes outside of the specified hole data then exit function
        If Depth1 < 0 Or Depth2 > HoleData(HoleDataRowCnt - 1, 0) Then
            Exit Function
        End If

        'Find the ID of the hole at the mid point of the element
        HoleInfo(HoleDataRowCnt, Depth, DegToRad, HoleData, HoleID, Theta, Theta, Theta, Theta)

        TortWCF = 0
        For i = 0 To TortDataRowCnt - 1
            If Depth1 < TortDepthTo(i) And Depth2 > TortDepthFrom(i) Then
                dL = Math.Min(Depth2, TortDepthTo(i)) - Math.Max(Depth1, TortDepthFrom(i)) 'Length of element affected by the tortuosity
                lambda = TortPeriod(i) * 12 'wavelength (in)
                holeClear = (HoleID - PipeOD) / 2
                If AxialForce >= -2 Then
                    'For tension loads the tortuosity amplitude is reduced by the clearance
                    adjAmplitude = TortAmplitude(i) - holeClear
                Else
                    'For compression loads the tortuosity amplitude is increased by the clearance
                    adjAmplitude = TortAmplitude(i) + holeClear
                End If
                If adjAmplitude < 0 Then adjAmplitude = 0

                wcfElem = 4 * PI ^ 2 * adjAmplitude / (4 * PI ^ 2 * adjAmplitude ^ 2 + lambda ^ 2) 'wcf in lbs/in
                wcfElem = wcfElem * 12        'wcf in lbs/ft
                TortWCF = TortWCF + wcfElem * Math.Abs(AxialForce) * dL
            End If
        Next
        CalcCapstanWCF = TortWCF

L1:
    End Function

    '********************************************************************
    'Functions used to redimension 2D and 3D arrays with preservation
    '********************************************************************
    Private Sub MyRedim2(ByRef ArIn(,) As Double, ByVal d1 As Integer, ByVal d2 As Integer, ByVal Preserve As Boolean)
        Dim rowsize As Integer, colsize As Integer
        Dim temparray(d1, d2) As Double
        If Preserve = True AndAlso ArIn IsNot Nothing Then
            rowsize = UBound(ArIn, 1) + 1 ' finds the dimensions of the input array using ubound
            colsize = UBound(ArIn, 2) + 1
            Array.Copy(ArIn, 0, temparray, 0, rowsize * colsize)
        End If
        ArIn = CType(temparray.Clone, Double(,)) 'replaces the input array with the new array
    End Sub

    Private Sub MyRedim3(ByRef ArIn(,,) As Double, ByVal d1 As Integer, ByVal d2 As Integer, ByVal d3 As Integer, ByVal Preserve As Boolean)
        Dim rowsize As Integer, colsize As Integer, depsize As Integer
        Dim temparray(d1, d2, d3) As Double
        If Preserve = True AndAlso Not ArIn Is Nothing Then
            rowsize = UBound(ArIn, 1) + 1 ' finds the dimensions of the input array using ubound
            colsize = UBound(ArIn, 2) + 1
            depsize = UBound(ArIn, 3) + 1
            Array.Copy(ArIn, 0, temparray, 0, rowsize * colsize * depsize)
        End If
        ArIn = CType(temparray.Clone, Double(,,))
    End Sub
    '********************************************************************

#End Region

End Class
