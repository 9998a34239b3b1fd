' Does the spreadsheet macro's part: sets up a coiled-tubing string bent over a reel, runs
' CTBendFatigue and prints one row per element.
Module Program

    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on Bend_ResCurvaturesUpdated attaches to
    ''' whichever instance Main assigns here.
    ''' </summary>
    Private WithEvents Bend As CTBendFatigue

    Sub Main()
        Const nElem As Integer = 10
        ' Lengths are in inches, so ten 12 in elements make a 10 ft string; Po is never filled and
        ' stays zero.
        Dim L(nElem - 1), OD(nElem - 1), ID(nElem - 1), Mass(nElem - 1), Wb(nElem - 1) As Double
        Dim E(nElem - 1), Sy(nElem - 1), Pi(nElem - 1), Po(nElem - 1) As Double
        Dim NodeDepth(,) As Double = Nothing
        ' Six rows by nElem + 1 node columns, and only the first node's six entries are set to 1
        ' below.
        Dim FixDOF(5, nElem) As Double
        Dim ErrCode As Short
        Dim i As Integer

        For i = 0 To nElem - 1
            L(i) = 12 : OD(i) = 2.0 : ID(i) = 1.75 : Mass(i) = 0.16 : Wb(i) = 0.14
            E(i) = 30000000.0 : Sy(i) = 80000 : Pi(i) = 3000
        Next
        For i = 0 To 5
            FixDOF(i, 0) = 1
        Next
        ' Depth (ft), hole ID (in), friction, Theta (deg), Gamma (deg)
        Dim HoleData(,) As Double = {{0, 2.2, 0.3, 0, 0}, {5, 2.2, 0.3, 60, 0}, {10, 2.2, 0.3, 120, 0}}

        Bend = New CTBendFatigue
        Bend.RadiusOfReel_inch = 48
        Bend.SetupFEA(nElem, L, OD, ID, Mass, Wb, E, Sy, Pi, Po, NodeDepth)
        Bend.SetFEAInfo(0, 0.01, 1000, 50, 3, FixDOF)
        Bend.SetHoleData(3, HoleData)
        Bend.SetFOE(-2000)
        Bend.SetIniCurvature(0)

        ' Bend_ResCurvaturesUpdated prints its line once per pass before this returns, and ErrCode
        ' comes back through the third argument.
        Dim Result As Boolean = Bend.Calculate(0.1, 20, ErrCode)
        Console.WriteLine("Calculate: {0}  ErrCode: {1}", Result, ErrCode)
        Console.WriteLine("Elem      Top   Bottom  TopTheta  Curv/ft  Moment  HingeMom  ResCurv/ft")
        ' Each output array is indexed by element, from 0 to nElem − 1, matching the loop below.
        Dim Top() As Double = Bend.Top, Bottom() As Double = Bend.Bottom, TopTheta() As Double = Bend.TopTheta
        Dim C() As Double = Bend.CurCurvature_per_ft, M() As Double = Bend.Moment_ft_lb
        Dim Mh() As Double = Bend.HingeMoment_ft_lb, ResC() As Double = Bend.ResCurvature_per_ft
        For i = 0 To nElem - 1
            Console.WriteLine("{0,4} {1,8:F2} {2,8:F2} {3,9:F3} {4,8:F4} {5,7:F0} {6,9:F0} {7,11:F5}",
                              i, Top(i), Bottom(i), TopTheta(i), C(i), M(i), Mh(i), ResC(i))
        Next
    End Sub

    Private Sub Bend_ResCurvaturesUpdated() Handles Bend.ResCurvaturesUpdated
        Console.WriteLine("Pass {0}: UpdateVal {1:G4}", Bend.IterationCnt, Bend.UpdateVal)
    End Sub

End Module
