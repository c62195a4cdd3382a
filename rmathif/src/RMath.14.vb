Imports rmathmc

Partial Public Class RMath

    ''' <summary>
    ''' The string given to New; no rule checks it.
    ''' </summary>
    Private _licenseKey As String
    ''' <summary>
    ''' Worker thread started by FitStart; FitAbort aborts it.
    ''' </summary>
    Private _fitThread As Threading.Thread

    ''' <summary>
    ''' Equation types passed to setIntegrationProperties, numbered as odeSolveOnce selects its
    ''' models: 4 one-to-one, 18 one-to-one with conformational change, 20 one-to-two with ratios.
    ''' </summary>
    Public Enum SimsRkck45_type
        Divalent_OO = 4
        Bivalent_OOMB = 18
        Divalent_OT = 20
    End Enum

    ''' <summary>
    ''' Raised on the worker thread instead of Finished when the fit ended with _abortMsg set, by
    ''' FitAbort or by an exception.
    ''' </summary>
    Public Event Aborted As AbortedEventHandler

    ''' <summary>
    ''' Creates the lock object, the working lists and an ODE solver, so GetUndefinedValue works
    ''' before any FitPrepare. The solver keys are the ones InteractionMapTool passes.
    ''' </summary>
    Public Sub New(ByVal licenseKey As String)
        _licenseKey = licenseKey
        _lockObject = New Object
        _odeS = New odeSolver(14348904, 1073741820, 21523356)
        _isUndefined = _odeS.getUndefinedValue()
        _fitProgress = New ArrayList
        _displayCrvs = New ArrayList
        _outCrvs = New ArrayList
    End Sub

    ''' <summary>
    ''' Prepares a fit with "s" as the x-axis unit.
    ''' </summary>
    Public Function FitPrepare(ByVal args() As FitArgument, ByVal curves As ArrayList, ByVal target As targetfcn, ByVal signalUnit As String) As Boolean
        Return FitPrepare(args, curves, target, signalUnit, "s")
    End Function

    ''' <summary>
    ''' Starts over with a fresh solver (odeSolver only appends curves) and empty lists, then
    ''' validates arguments and curves through initiateFit. Any failure is thrown as an
    ''' InitiationFailed RMathException holding the original exception.
    ''' </summary>
    Public Function FitPrepare(ByVal args() As FitArgument, ByVal curves As ArrayList, ByVal target As targetfcn, ByVal signalUnit As String, ByVal xUnit As String) As Boolean
        Try
            _fitFunction = target
            _signalUnit = signalUnit
            _xaxisUnit = xUnit
            _odeS = New odeSolver(14348904, 1073741820, 21523356)
            _isUndefined = _odeS.getUndefinedValue()
            _fitProgress = New ArrayList
            _displayCrvs = New ArrayList
            _outCrvs = New ArrayList
            Return initiateFit(args, curves)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.InitiationFailed, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs FitAsync on a worker thread and returns at once; the caller waits for Finished or
    ''' Aborted.
    ''' </summary>
    Public Sub FitStart()
        _fitStart = Now
        _doAbort = False
        _abortMsg = ""
        _bestCHI2soFar = Double.MaxValue
        _fitThread = New Threading.Thread(AddressOf FitThread)
        _fitThread.IsBackground = True
        _fitThread.Start()
    End Sub

    Private Sub FitThread()
        Try
            FitAsync()
        Catch ex As Threading.ThreadAbortException
            ' FitAsync has already recorded "Aborted by user"; the abort ends here.
            Threading.Thread.ResetAbort()
        End Try
        If _abortMsg <> "" Then RaiseEvent Aborted(_abortMsg)
    End Sub

    ''' <summary>
    ''' Ends the fit after the current iteration; the results so far come with Finished.
    ''' </summary>
    Public Sub FitStop()
        _doAbort = True
    End Sub

    ''' <summary>
    ''' Aborts the worker thread; Aborted is raised and no results are kept.
    ''' </summary>
    Public Sub FitAbort()
        _fitThread.Abort()
    End Sub

    Public Function GetDisplayCurves() As ArrayList
        SyncLock _lockObject
            Return _displayCrvs
        End SyncLock
    End Function

    ''' <summary>
    ''' The arguments with fitted values, error measures and units, after Finished.
    ''' </summary>
    Public ReadOnly Property FinalFitArguments() As FitArgument()
        Get
            Return _myFitArg
        End Get
    End Property

    ''' <summary>
    ''' Reduced chi2: the best sum of squares per degree of freedom.
    ''' </summary>
    Public Function GetCHI2() As Double
        Return _bestSsqr / _df
    End Function

    ''' <summary>
    ''' The y value that marks an undefined point (-1.234E+56).
    ''' </summary>
    Public Function GetUndefinedValue() As Double
        Return _odeS.getUndefinedValue()
    End Function

    Public ReadOnly Property FitFunction() As targetfcn
        Get
            Return _fitFunction
        End Get
    End Property

    ''' <summary>
    ''' Replaces the entries of curves by model curves computed at the arguments' values, with a
    ''' fresh solver. Any failure is thrown as a SimulationFailed RMathException.
    ''' </summary>
    Public Function SimulateCurves(ByVal args() As FitArgument, ByVal curves As ArrayList, ByVal target As targetfcn) As Boolean
        Try
            _fitFunction = target
            _odeS = New odeSolver(14348904, 1073741820, 21523356)
            _isUndefined = _odeS.getUndefinedValue()
            Return CalculateCurves(args, curves)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.SimulationFailed, ex)
        End Try
    End Function

End Class
