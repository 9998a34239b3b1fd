' Computes a plastic hinge moment for a hollow circular section at yield stress Sy, optionally
' with internal and external pressure, axial force and torque, and registers the assembly for COM
' through an installer. CalcHingeMom builds the full plastic moment from area-weighted yield
' stresses (CalcAvgYieldSa, which integrates CalcYieldSa). It then subtracts CalcMn, the moment
' lost once CalcH has bisected CalcFa for the neutral-axis offset h that balances the axial force.
' The partial-circle helpers return band area and centroid as odd functions of h. The installer
' fills its path fields in GetPaths before each RegAsm call.
Option Compare Text
Option Explicit On

Public Class HingeMoment

    ''' <summary>
    ''' Worked case: ro=2, ri=1, Sy=1 and no loads gives Sa=1 and a -Sy average of -1. CalcH returns
    ''' 0, so Mn is 0, and the result is (1+1)*(3π/2)*(28/(9π)) = 28/3, which is 4/3*(ro^3-ri^3)*Sy.
    ''' The /12 on each term and the final *12 cancel.
    ''' </summary>
    Public Shared Function CalcHingeMom(ByVal ro As Double, ByVal ri As Double,
                                        ByVal Sy As Double, Optional ByVal pi As Double = 0,
                                        Optional ByVal po As Double = 0,
                                        Optional ByVal AxialForce As Double = 0,
                                        Optional ByVal Torque As Double = 0) As Double
        Dim Sa As Double
        Dim HingeMom As Double
        Dim YcHCirc As Double
        Dim MYieldAtIndYieldSa As Double
        Dim MminusYldAtIndYieldSa As Double
        Dim MnforHingeFormula As Double
        Dim MaStandard As Double


        '-----Moment by Collapse Method-----------
        MaStandard = Math.PI / 2 * (ro ^ 2 - ri ^ 2)

        ' Passing h=ro makes both circles whole half disks, so YcHCirc is the half-annulus
        ' centroid, 28/(9π)≈0.99 for ro=2, ri=1.
        YcHCirc = CalcIncompHalfCircleYc2(ro, ro, ri)
        Sa = CalcAvgYieldSa(ro, ri, pi, po, Sy, Torque)
        MYieldAtIndYieldSa = Sa * MaStandard * YcHCirc / 12
        ' The -Sy average is normally negative, so subtracting this term adds the compressive
        ' half's moment to the tensile half's.
        MminusYldAtIndYieldSa = CalcAvgYieldSa(ro, ri, pi, po, -Sy, Torque) * MaStandard * YcHCirc / 12


        ' Mn is zero when CalcH returns 0, because the centroid helper returns 0 at h=0.
        MnforHingeFormula = CalcMn(ro, ri, AxialForce, Torque, pi, po, Sy)

        HingeMom = MYieldAtIndYieldSa - MminusYldAtIndYieldSa - MnforHingeFormula
        Return HingeMom * 12
    End Function

    Private Shared Function CalcIncompHalfCircleYc1(ByVal h As Double, ByVal r As Double) As Double
        Dim Ao As Double

        Ao = CalcIncompHalfCircleA(h, r)

        ' At h=0 the area is zero, so 0 is returned instead of dividing by it.
        If h <> 0 Then
            If Math.Abs(h) < r Then
                ' First moment of the strip from 0 to h over its area; for negative h the moment
                ' stays positive while Ao turns negative, so the centroid mirrors below the
                ' centre.
                CalcIncompHalfCircleYc1 = 2 / 3 * (r ^ 3 - (r ^ 2 - h ^ 2) ^ 1.5) / Ao
            Else
                ' Once |h| reaches r the strip is a whole half disk, whose centroid is 4r/(3π),
                ' signed by h.
                CalcIncompHalfCircleYc1 = Math.Sign(h) * 4 * r / 3 / Math.PI
            End If
        Else
            CalcIncompHalfCircleYc1 = 0
        End If
    End Function


    Private Shared Function CalcIncompHalfCircleYc2(ByVal h As Double, ByVal ro As Double, ByVal ri As Double) As Double
        Dim Ao As Double
        Dim Ai As Double
        Dim YcO As Double
        Dim YcI As Double


        Ao = CalcIncompHalfCircleA(h, ro)
        Ai = CalcIncompHalfCircleA(h, ri)

        YcO = CalcIncompHalfCircleYc1(h, ro)
        YcI = CalcIncompHalfCircleYc1(h, ri)

        If h <> 0 Then
            ' Composite centroid of the outer strip minus the inner one; for h between ri and ro
            ' the inner term is already a whole half disk.
            CalcIncompHalfCircleYc2 = (Ao * YcO - Ai * YcI) / (Ao - Ai)
        Else
            CalcIncompHalfCircleYc2 = 0
        End If
    End Function

    Private Shared Function CalcIncompHalfCircleA(ByVal h As Double, ByVal r As Double) As Double

        ' Strip area between the centre line and offset h, the integral of 2*sqrt(r^2-y^2); h=r
        ' gives fi=π/2 and πr^2/2, matching the else branch, and negative h gives a negative area.
        If Math.Abs(h) < r Then
            Dim fi As Double
            fi = Math.Asin(h / r)
            CalcIncompHalfCircleA = fi * r ^ 2 + r * h * Math.Cos(fi)
        Else
            CalcIncompHalfCircleA = Math.Sign(h) * Math.PI / 2 * r ^ 2
        End If
    End Function

    Private Shared Function CalcH(ByVal ro As Double, ByVal ri As Double,
                           ByVal AxialForce As Double, ByVal Torque As Double,
                           ByVal pi As Double, ByVal po As Double, ByVal Sy As Double) As Double
        Dim TargetForce As Double
        Dim Fa As Double
        Dim YieldAxialForcePos As Double
        Dim YieldAxialForceNeg As Double
        Dim EstYieldAreaForce As Double
        Dim h1 As Double
        Dim h2 As Double
        Dim h3 As Double

        Dim SaAtGivenPI As Double
        Dim SaAtNegativeGivenPI As Double

        SaAtGivenPI = CalcAvgYieldSa(ro, ri, pi, po, Sy, Torque)
        SaAtNegativeGivenPI = CalcAvgYieldSa(ro, ri, pi, po, -Sy, Torque)
        ' This is CalcFa at h=0, the axial force when the axis passes through the centre.
        YieldAxialForcePos = Math.PI / 2 * (ro ^ 2 - ri ^ 2) * (SaAtGivenPI + SaAtNegativeGivenPI)

        ' If AxialForce already matches within 0.0001, the block is skipped and h3 keeps its
        ' default 0.
        If Math.Abs(YieldAxialForcePos - AxialForce) > 0.0001 Then
            ' The target is clamped just inside the full-section limits, so a root lies strictly
            ' between -ro and ro.
            EstYieldAreaForce = Math.PI * (ro ^ 2 - ri ^ 2) * SaAtGivenPI * 0.999999
            YieldAxialForceNeg = Math.PI * (ro ^ 2 - ri ^ 2) * SaAtNegativeGivenPI * 0.999999
            If AxialForce > EstYieldAreaForce Then
                TargetForce = EstYieldAreaForce
            ElseIf AxialForce < YieldAxialForceNeg Then
                TargetForce = YieldAxialForceNeg
            Else
                TargetForce = AxialForce
            End If

            ' CalcFa falls as h rises, from the whole annulus at the +Sy average (h=-ro) to the
            ' whole annulus at the -Sy average (h=ro), so these ends bracket the target.
            h1 = ro
            Fa = CalcFa(h1, ro, ri, Torque, pi, po, Sy) - TargetForce
            If Math.Abs(Fa) < 0.0001 Then
                h3 = h1
                GoTo ExitLine
            End If
            h2 = -ro
            Fa = CalcFa(h2, ro, ri, Torque, pi, po, Sy) - TargetForce
            If Math.Abs(Fa) < 0.0001 Then
                h3 = h2
                GoTo ExitLine
            End If
            ' The tolerance is an absolute force of 0.0001, not relative to the section.
            Do While Math.Abs(Fa) > 0.0001
                h3 = (h1 + h2) / 2
                Fa = CalcFa(h3, ro, ri, Torque, pi, po, Sy) - TargetForce
                ' A positive residual means the root lies at larger h, so the -ro end moves up; a
                ' negative one moves the ro end down.
                If Fa > 0 Then
                    h2 = h3
                ElseIf Fa < 0 Then
                    h1 = h3
                Else
                    GoTo ExitLine
                End If
            Loop
        End If
ExitLine:
        CalcH = h3
    End Function


    ''' <summary>
    ''' Simpson's rule over 10 strips of Sa(r)*r, sampled at each strip's inner edge, middle and
    ''' outer edge with weights 1,4,1 times Dr/6. Scaling by 2/(ro^2-ri^2) turns the sum into the
    ''' area-weighted mean, since dA is proportional to r dr. With no pressure or torque every
    ''' sample is Sy, and the mean is exactly Sy.
    ''' </summary>
    Private Shared Function CalcAvgYieldSa(ByVal ro As Double, ByVal ri As Double,
                                              ByVal pi As Double, ByVal po As Double,
                                              ByVal Sy As Double, ByVal Torque As Double) As Double
        Dim rm As Double
        Dim im As Integer
        Dim jm As Double
        Dim km As Double
        Dim Dr As Double
        Const Ns As Integer = 10

        Dr = (ro - ri) / Ns

        For im = 1 To Ns
            rm = ri + (im - 1) * Dr
            jm = rm + Dr / 2
            km = jm + Dr / 2
            ' The function name is the accumulator and starts at 0.
            CalcAvgYieldSa = CalcAvgYieldSa + (CalcYieldSa(rm, ro, ri, pi, po, Sy, Torque) * rm +
            4 * CalcYieldSa(jm, ro, ri, pi, po, Sy, Torque) * jm +
            CalcYieldSa(km, ro, ri, pi, po, Sy, Torque) * km) *
            Dr / 6
        Next

        ' ro equal to ri makes this divisor zero.
        CalcAvgYieldSa = CalcAvgYieldSa * 2 / (ro ^ 2 - ri ^ 2)
    End Function

    Private Shared Function CalcYieldSa(
                    ByVal r As Double, ByVal ro As Double, ByVal ri As Double,
                   ByVal pi As Double, ByVal po As Double, ByVal Sy As Double,
                   ByVal Torque As Double) As Double

        Dim torqueStress As Double
        Dim InsideSqr As Double
        Dim J As Double
        Dim C0 As Double
        Dim C1 As Double

        ' These are the Lamé thick-wall constants: radial stress is C0-C1/r^2 and hoop stress is
        ' C0+C1/r^2.
        C0 = (pi * ri ^ 2 - po * ro ^ 2) / (ro ^ 2 - ri ^ 2)
        C1 = (pi - po) * ri ^ 2 * ro ^ 2 / (ro ^ 2 - ri ^ 2)

        J = Math.PI / 2 * (ro ^ 4 - ri ^ 4)
        torqueStress = Torque / J * r

        ' Von Mises with axial stress σ reduces to (σ-C0)^2 + 3(C1/r^2)^2 + 3τ^2 = Sy^2, so σ = C0
        ' ± the root of this quantity.
        InsideSqr = Sy ^ 2 - 3 * (torqueStress ^ 2 + (C1 / r ^ 2) ^ 2)
        If InsideSqr >= 0 Then
            ' The sign of Sy picks the tensile or the compressive root.
            CalcYieldSa = C0 + Math.Sign(Sy) * Math.Sqrt(InsideSqr)
        Else
            ' Nothing assigned to a Double is 0, so a point that shear and pressure alone push
            ' past yield adds 0 to the average.
            CalcYieldSa = Nothing
        End If

    End Function

    Private Shared Function CalcFa(ByVal h As Double, ByVal ro As Double, ByVal ri As Double,
                                   ByVal Torque As Double, ByVal pi As Double,
                            ByVal po As Double, ByVal Sy As Double) As Double
        Dim Ao As Double
        Dim Ai As Double
        Dim SaPos As Double
        Dim SaNeg As Double

        Ao = CalcIncompHalfCircleA(h, ro)
        Ai = CalcIncompHalfCircleA(h, ri)

        SaPos = CalcAvgYieldSa(ro, ri, pi, po, Sy, Torque)
        SaNeg = CalcAvgYieldSa(ro, ri, pi, po, -Sy, Torque)

        ' The area past the line at offset h carries the +Sy average and the rest carries the -Sy
        ' average. At h=ro this leaves the whole annulus at SaNeg, and at h=-ro the whole annulus
        ' at SaPos.
        CalcFa = Math.PI / 2 * (ro ^ 2 - ri ^ 2) * (SaPos + SaNeg) - (SaPos - SaNeg) * (Ao - Ai)
    End Function

    Private Shared Function CalcMn(ByVal ro As Double, ByVal ri As Double,
        ByVal AxialForce As Double, ByVal Torque As Double,
        ByVal pi As Double, ByVal po As Double, ByVal Sy As Double) As Double
        Dim Ao As Double
        Dim Ai As Double
        Dim h As Double
        Dim SaPos As Double
        Dim SaNeg As Double
        Dim YcHCirc As Double

        h = CalcH(ro, ri, AxialForce, Torque, pi, po, Sy)
        Ao = CalcIncompHalfCircleA(h, ro)
        Ai = CalcIncompHalfCircleA(h, ri)

        YcHCirc = CalcIncompHalfCircleYc2(h, ro, ri)
        SaPos = CalcAvgYieldSa(ro, ri, pi, po, Sy, Torque)
        SaNeg = CalcAvgYieldSa(ro, ri, pi, po, -Sy, Torque)
        ' The moment of the strip between the centre line and h at stress difference SaPos-SaNeg,
        ' scaled by /12 like the terms in CalcHingeMom.
        CalcMn = (SaPos - SaNeg) * (Ao - Ai) * YcHCirc / 12
    End Function
End Class


''' <summary>
''' RunInstaller(True) lets installer tooling find this class and call Install and Uninstall.
''' </summary>
<System.ComponentModel.RunInstaller(True)>
Public Class InstallerClass
    Inherits System.Configuration.Install.Installer


    ''' <summary>
    ''' Filled by GetPaths, which Install and Uninstall each call before building the RegAsm command
    ''' line.
    ''' </summary>
    Private RegAsmPath As String
    Private asmbly As System.Reflection.Assembly
    Private AssemblyPath As String

#Region " Component Designer generated code "

    'Overrides the Dispose method in order to clean up the
    'designer's components.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Required for the designer
    Private components As System.ComponentModel.IContainer
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region


    Public Sub New()
        MyBase.New()

        'This call is needed by the Component Designer.
        InitializeComponent()

    End Sub

    'Override install command
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        ' The base install runs first, and registration follows it.
        MyBase.Install(stateSaver)

        ' Get Paths
        GetPaths()
        ' Shell runs RegAsm hidden (style 0), and the 1 converts to True so it waits for
        ' RegAsm to exit.
        ' Register DLL
        Shell("""" & RegAsmPath & """ /tlb """ & AssemblyPath & """", 0, 1)

    End Sub

    ''' <summary>
    ''' Strips the last folder from the system directory. For C:\Windows\System32, the last
    ''' backslash is at 11, LastPosition ends at 12, and Left keeps "C:\Windows\" with its trailing
    ''' backslash.
    ''' </summary>
    Private Sub GetPaths()

        Dim Position As Integer
        Dim LastPosition As Integer
        Dim SystemDir As String
        Dim WindowsDir As String

        SystemDir = System.Environment.SystemDirectory
        Position = InStr(1, SystemDir, "\")
        Do While Not (Position = 0)
            LastPosition = Position + 1
            Position = InStr(LastPosition, SystemDir, "\")
        Loop
        WindowsDir = Left(SystemDir, LastPosition - 1)

        ' The framework folder is fixed in the code, not looked up.
        RegAsmPath = WindowsDir & "Microsoft.NET\Framework\v2.0.50727\RegAsm.exe"
        asmbly = System.Reflection.Assembly.GetExecutingAssembly()
        AssemblyPath = asmbly.Location

    End Sub

    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' With no saved state, a message is shown and no unregistration runs.
        If savedState Is Nothing Then
            MsgBox("Error during uninstalling " + System.Reflection.Assembly.GetExecutingAssembly().FullName, MsgBoxStyle.Information, "Assembly Uninstall")
        Else
            MyBase.Uninstall(savedState)

            GetPaths()
            ' Unregister DLL
            Shell("""" & RegAsmPath & """ /unregister """ & AssemblyPath & """", 0, 1)
        End If
    End Sub


End Class
