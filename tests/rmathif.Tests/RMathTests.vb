' Tests the rmathif RMath fitter for one-to-one, two-state, affinity and reverse (concentration)
' models. Kinetic curves are built on a fixed time grid and filled by SimulateCurves from known
' parameters. The same list is then fitted from starting values away from the truth, and the
' results are checked within a few percent. A fit runs on its own, so RunFit waits on a
' ManualResetEvent that either the Finished or the Aborted handler sets. Other tests check that
' FitPrepare accepts a shorter blank curve and rejects a four-point curve, and that FitStop ends a
' fit through Finished.
Imports System.Threading
Imports rmathif
Imports Xunit

Public Class RMathTests

    ''' <summary>
    ''' Set by either handler, which lets RunFit wait for whichever event comes. It is never reset,
    ''' so each test runs one fit.
    ''' </summary>
    Private _done As New ManualResetEvent(False)
    Private _finished As Boolean
    Private _aborted As Boolean

    ''' <summary>
    ''' Records only that Finished fired. Whether the fit converged and the message are ignored.
    ''' </summary>
    Private Sub OnFinished(ByVal converged As Boolean, ByVal msg As String)
        _finished = True
        _done.Set()
    End Sub

    Private Sub OnAborted(ByVal msg As String)
        _aborted = True
        _done.Set()
    End Sub

    ''' <summary>
    ''' One kinetic curve in seconds: baseline, association at conc from 60 s, dissociation
    ''' from 600 s to 1200 s, one point every 10 s.
    ''' </summary>
    Private Shared Function KineticCurve(ByVal id As String, ByVal conc As Double) As CurveXYC
        Dim crv As New CurveXYC
        crv.id = id
        ' Gives 121 points from 0 to 1200 s. The third value is the concentration, nonzero for 60
        ' <= t < 600. The y value starts at 0 for the simulation to fill.
        For t As Integer = 0 To 1200 Step 10
            crv.Add(t, 0.0, If(t >= 60 AndAlso t < 600, conc, 0.0))
        Next
        Return crv
    End Function

    ' An argument scaled as Kinetics.ScaleFitArguments does (value = fitVariable * scale); Constant
    ' and Local arguments need one value per curve (n).
    Private Shared Function Arg(ByVal name As String, ByVal type As FitArgument.FitArgumentType, ByVal value As Double, Optional ByVal n As Integer = 1) As FitArgument
        Dim v(n - 1) As Double
        For i As Integer = 0 To n - 1
            ' Each value becomes fitVariable 1 with scale equal to the value. For example, ka 1e5
            ' becomes 1 * 1e5, while 0 becomes fitVariable 0 with scale 1, so fitVariable * scale
            ' always gives back the value.
            v(i) = If(value = 0, 0.0, 1.0)
        Next
        Return New FitArgument(name, type, v, False, If(value = 0, 1.0, value))
    End Function

    Private Shared Function Value(ByVal args() As FitArgument, ByVal name As String) As Double
        For Each a In args
            ' Reads only the first per-curve value of the first argument with the matching name.
            ' An absent name throws ArgumentException carrying that name.
            If a.name = name Then Return a.fitVariable(0) * a.scale
        Next
        Throw New ArgumentException(name)
    End Function

    ''' <summary>
    ''' Simulates one-to-one curves at ka 1e5, kd 1e-3, Bmax 100 for the given concentrations.
    ''' </summary>
    Private Shared Function SimulatedOneToOne(ByVal ParamArray concs() As Double) As ArrayList
        Dim curves As New ArrayList
        For i As Integer = 0 To concs.Length - 1
            curves.Add(KineticCurve("c" & i, concs(i)))
        Next
        Dim sim As New RMath("test")
        ' BI is Constant with one zero per curve, hence concs.Length values.
        Dim args() As FitArgument = {Arg("ka", FitArgument.FitArgumentType.Global, 100000.0), _
            Arg("kd", FitArgument.FitArgumentType.Global, 0.001), _
            Arg("Bmax", FitArgument.FitArgumentType.Global, 100.0), _
            Arg("BI", FitArgument.FitArgumentType.Constant, 0.0, concs.Length)}
        Assert.True(sim.SimulateCurves(args, curves, RMath.targetfcn.KineticsOneOne))
        Return curves
    End Function

    Private Function RunFit(ByVal rm As RMath, ByVal args() As FitArgument, ByVal curves As ArrayList, ByVal target As RMath.targetfcn, ByVal stopAtOnce As Boolean) As FitArgument()
        AddHandler rm.Finished, AddressOf OnFinished
        AddHandler rm.Aborted, AddressOf OnAborted
        ' A false return from FitPrepare fails the test before FitStart is called.
        Assert.True(rm.FitPrepare(args, curves, target, "RU"))
        rm.FitStart()
        ' With stopAtOnce, FitStop follows FitStart immediately, which tests stopping a fit that
        ' has just begun.
        If stopAtOnce Then rm.FitStop()
        ' The fit gets at most 120000 ms (2 minutes) to raise Finished or Aborted.
        Assert.True(_done.WaitOne(120000))
        Return rm.FinalFitArguments
    End Function

    <Fact>
    Public Sub OneToOneFitRecoversSimulatedRates()
        ' Concentrations of 10, 30 and 100 nM. The starts are ka at half its true value, kd at
        ' double, and Bmax at 80 instead of 100.
        Dim curves = SimulatedOneToOne(0.00000001, 0.00000003, 0.0000001)
        Dim rm As New RMath("test")
        Dim args() As FitArgument = {Arg("ka", FitArgument.FitArgumentType.Global, 50000.0), _
            Arg("kd", FitArgument.FitArgumentType.Global, 0.002), _
            Arg("Bmax", FitArgument.FitArgumentType.Global, 80.0), _
            Arg("BI", FitArgument.FitArgumentType.Constant, 0.0, 3)}
        Dim result = RunFit(rm, args, curves, RMath.targetfcn.KineticsOneOne, False)
        Assert.True(_finished)
        ' Each recovered value must lie within ±3% of its simulated value.
        Assert.InRange(Value(result, "ka"), 97000.0, 103000.0)
        Assert.InRange(Value(result, "kd"), 0.00097, 0.00103)
        Assert.InRange(Value(result, "Bmax"), 97.0, 103.0)
        ' result(0) is expected to be ka, the first argument passed, carrying its unit.
        Assert.Equal("1/(M*s)", result(0).unit)
        ' One display curve is expected per fitted curve.
        Assert.Equal(curves.Count, rm.GetDisplayCurves.Count)
    End Sub

    <Fact>
    Public Sub TwoStateFitRecoversSimulatedRates()
        Dim curves As New ArrayList From {KineticCurve("c0", 0.00000001), KineticCurve("c1", 0.0000001)}
        Dim twoState = Function(ka1 As Double, kd1 As Double, ka2 As Double, kd2 As Double) New FitArgument() { _
            Arg("ka1", FitArgument.FitArgumentType.Global, ka1), Arg("kd1", FitArgument.FitArgumentType.Global, kd1), _
            Arg("ka2", FitArgument.FitArgumentType.Global, ka2), Arg("kd2", FitArgument.FitArgumentType.Global, kd2), _
            Arg("Bmax", FitArgument.FitArgumentType.Constant, 100.0, 2), Arg("BI", FitArgument.FitArgumentType.Constant, 0.0, 2)}
        Assert.True(New RMath("test").SimulateCurves(twoState(100000.0, 0.001, 0.001, 0.0001), curves, RMath.targetfcn.KineticsOneOneMB))
        ' All four rates start at 70% of the simulated values, and only ka1 and kd1 are checked,
        ' within ±5%.
        Dim result = RunFit(New RMath("test"), twoState(70000.0, 0.0007, 0.0007, 0.00007), curves, RMath.targetfcn.KineticsOneOneMB, False)
        Assert.True(_finished)
        Assert.InRange(Value(result, "ka1"), 95000.0, 105000.0)
        Assert.InRange(Value(result, "kd1"), 0.0009, 0.0011)
    End Sub

    <Fact>
    Public Sub AffinityFitRecoversKD()
        Dim crv As New CurveXYC
        For Each c In New Double() {0.000000001, 0.000000003, 0.00000001, 0.00000003, 0.0000001, 0.0000003}
            ' Steady-state binding with KD 10 nM and Bmax 100. For example, c = 1e-8 gives 100 *
            ' 1e-8 / 2e-8 = 50.
            crv.Add(c, 100.0 * c / (c + 0.00000001))
        Next
        Dim curves As New ArrayList From {crv}
        ' The fit starts at three times the true KD and at Bmax 70.
        Dim args() As FitArgument = {Arg("KD", FitArgument.FitArgumentType.Global, 0.00000003), _
            Arg("Bmax", FitArgument.FitArgumentType.Global, 70.0)}
        Dim result = RunFit(New RMath("test"), args, curves, RMath.targetfcn.Affinity, False)
        Assert.True(_finished)
        Assert.InRange(Value(result, "KD"), 0.0000000097, 0.0000000103)
    End Sub

    <Fact>
    Public Sub ReverseFitRecoversConcentration()
        Dim curves = SimulatedOneToOne(0.00000001)
        ' Only conc is fitted, starting at half the true 10 nM. The rates, Bmax and BI are held at
        ' the simulated values.
        Dim args() As FitArgument = {Arg("conc", FitArgument.FitArgumentType.Global, 0.000000005), _
            Arg("kd", FitArgument.FitArgumentType.Constant, 0.001), _
            Arg("Bmax", FitArgument.FitArgumentType.Constant, 100.0), _
            Arg("BI", FitArgument.FitArgumentType.Constant, 0.0), _
            Arg("ka", FitArgument.FitArgumentType.Constant, 100000.0)}
        Dim result = RunFit(New RMath("test"), args, curves, RMath.targetfcn.ReverseKineticsOneOne, False)
        Assert.True(_finished)
        Assert.InRange(Value(result, "conc"), 0.0000000097, 0.0000000103)
    End Sub

    <Fact>
    Public Sub ReverseFitWithStartTimeEndsWithFinished()
        Dim curves = SimulatedOneToOne(0.00000001)
        Dim args() As FitArgument = {Arg("conc", FitArgument.FitArgumentType.Global, 0.000000005), _
            Arg("kd", FitArgument.FitArgumentType.Constant, 0.001), _
            Arg("Bmax", FitArgument.FitArgumentType.Constant, 100.0), _
            Arg("BI", FitArgument.FitArgumentType.Constant, 0.0), _
            Arg("ka", FitArgument.FitArgumentType.Constant, 100000.0)}
        ' Same setup as the plain reverse fit, with the flexible-start-time target. The fit must
        ' end through Finished and still recover conc within ±3%.
        Dim result = RunFit(New RMath("test"), args, curves, RMath.targetfcn.ReverseKineticsOneOneFlexT, False)
        Assert.True(_finished)
        Assert.InRange(Value(result, "conc"), 0.0000000097, 0.0000000103)
    End Sub

    <Fact>
    Public Sub ShorterZeroConcentrationCurveIsPrepared()
        Dim curves = SimulatedOneToOne(0.00000001)
        Dim blank As New CurveXYC
        blank.id = "blank"
        ' The blank curve has 51 points to 500 s, against 121 for the simulated curve, and has
        ' zero concentration throughout.
        For t As Integer = 0 To 500 Step 10
            blank.Add(t, 0.0, 0.0)
        Next
        curves.Add(blank)
        Dim args() As FitArgument = {Arg("ka", FitArgument.FitArgumentType.Global, 50000.0), _
            Arg("kd", FitArgument.FitArgumentType.Global, 0.002), _
            Arg("Bmax", FitArgument.FitArgumentType.Global, 80.0), _
            Arg("BI", FitArgument.FitArgumentType.Constant, 0.0, 2)}
        ' Only the preparation is checked, and it must return True with the two curves of unequal
        ' length.
        Assert.True(New RMath("test").FitPrepare(args, curves, RMath.targetfcn.KineticsOneOne, "RU"))
    End Sub

    <Fact>
    Public Sub TooFewPointsIsRefused()
        Dim crv As New CurveXYC
        For t As Integer = 0 To 3
            ' Four points, t = 0 to 3.
            crv.Add(t, t, 0.00000001)
        Next
        Dim args() As FitArgument = {Arg("KD", FitArgument.FitArgumentType.Global, 0.00000001), _
            Arg("Bmax", FitArgument.FitArgumentType.Global, 100.0)}
        Dim ex = Assert.Throws(Of RMathException)(Function() New RMath("test").FitPrepare(args, New ArrayList From {crv}, RMath.targetfcn.Affinity, "RU"))
        Assert.Equal(RMathException.ExceptionType.InitiationFailed, ex.Type)
        ' The refusal comes as InitiationFailed, with TooShortCurve as its inner exception.
        Assert.Equal(RMathException.ExceptionType.TooShortCurve, DirectCast(ex.InnerException, RMathException).Type)
    End Sub

    <Fact>
    Public Sub FitStopEndsFitWithFinished()
        Dim curves = SimulatedOneToOne(0.00000003)
        Dim args() As FitArgument = {Arg("ka", FitArgument.FitArgumentType.Global, 50000.0), _
            Arg("kd", FitArgument.FitArgumentType.Global, 0.002), _
            Arg("Bmax", FitArgument.FitArgumentType.Global, 80.0), _
            Arg("BI", FitArgument.FitArgumentType.Constant, 0.0)}
        ' The fit is stopped at once. A stop must still end through Finished, never through
        ' Aborted.
        RunFit(New RMath("test"), args, curves, RMath.targetfcn.KineticsOneOne, True)
        Assert.True(_finished)
        Assert.False(_aborted)
    End Sub

End Class
