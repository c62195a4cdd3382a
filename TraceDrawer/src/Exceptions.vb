''' <summary>
''' RunCollection exception class
''' </summary>
Public Class RunCollectionException
    Inherits Exception

    ''' <summary>
    ''' Exception types
    ''' </summary>
    Public Enum RunCollectionExceptionType
        ''' <summary>
        ''' Each member's name becomes the leading text of the exception message, so renaming a
        ''' member changes the Message that callers see or log.
        ''' </summary>
        RunIsNothing
        OverlayIsNothing
        OverlayIsNotOfTypeOverlay
        UnknownFileFormat
        FailedToOpenFile
        FailedToSaveFile
        RunNameExists
        UnknownDataType
        ForbiddenToDuplicateRun
        ForbiddenToDuplicateFinalizedItems
        ForbiddenToDuplicateSummary
    End Enum

    ''' <summary>
    ''' Set once by whichever constructor runs and never changed, so Type always matches the type
    ''' name at the start of Message.
    ''' </summary>
    Private _type As RunCollectionExceptionType

    Public Sub New(ByVal exceptionType As RunCollectionExceptionType)
        MyBase.New(exceptionType.ToString)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As RunCollectionExceptionType, ByVal message As String)
        ' Message takes the form type, space, colon, space, text: RunNameExists with "Run 2" gives
        ' "RunNameExists : Run 2".
        MyBase.New(exceptionType.ToString + " : " + message)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As RunCollectionExceptionType, ByVal innerException As Exception)
        ' Without extra text, Message is just the type name, and the cause stays reachable through
        ' InnerException.
        MyBase.New(exceptionType.ToString, innerException)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As RunCollectionExceptionType, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString + " : " + message, innerException)
        _type = exceptionType
    End Sub

    Public ReadOnly Property Type() As RunCollectionExceptionType
        Get
            Return _type
        End Get
    End Property
End Class

''' <summary>
''' Run exception class
''' </summary>
Public Class RunException
    Inherits Exception
    ''' <summary>
    ''' Same scheme as RunCollectionException: the member name prefixes the message and is kept for
    ''' the Type property.
    ''' </summary>
    Public Enum RunExceptionType
        FailedToCreateRun
        FailedToParseXML
        FailedToCloneRun
        CurveIntervalNotFound
        UnknownProperty
        CurveNotFound
        CurveAlreadyExists
        CurveAddNotAllowed
        XAxisUnitUnmatched
        RunExists
        FailedToCloneOverlay
    End Enum

    Private _type As RunExceptionType

    Public Sub New(ByVal exceptionType As RunExceptionType)
        MyBase.New(exceptionType.ToString)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As RunExceptionType, ByVal message As String)
        MyBase.New(exceptionType.ToString + " : " + message)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As RunExceptionType, ByVal innerException As Exception)
        MyBase.New(exceptionType.ToString, innerException)
        _type = exceptionType
    End Sub

    Public Sub New(ByVal exceptionType As RunExceptionType, ByVal message As String, ByVal innerException As Exception)
        ' FailedToCloneRun with "X" and a caught exception gives Message "FailedToCloneRun : X"
        ' and keeps that exception as InnerException.
        MyBase.New(exceptionType.ToString + " : " + message, innerException)
        _type = exceptionType
    End Sub

    ''' <summary>
    ''' Lets a handler branch on the reason without parsing the Message text.
    ''' </summary>
    Public ReadOnly Property Type() As RunExceptionType
        Get
            Return _type
        End Get
    End Property
End Class
