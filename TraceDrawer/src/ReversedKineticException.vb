Imports System
''' -----------------------------------------------------------------------------
''' Class:      ReversedKineticException
''' -----------------------------------------------------------------------------
''' <para>Specific Exception class for the Kinetic class and its children.</para>
''' -----------------------------------------------------------------------------
Public Class ReversedKineticException
	Inherits Exception

#Region " Constructors "
	''' -----------------------------------------------------------------------------
	''' <overloads>Overloads Sub New</overloads>
	''' <summary>Redirects to proper base class constructor and stores the exception type.</summary>
	''' <param name="exceptionType" type="ReversedKineticException.KineticExceptionType"><para>The type of the exception.</para></param>
	''' -----------------------------------------------------------------------------
	Public Sub New(ByVal exceptionType As ReversedKineticException.KineticExceptionType)
		' The message is just the enum member's name, so KineticExceptionType.FitFailed yields the
		' message "FitFailed". Callers that need detail should use an overload that takes a
		' message.
		MyBase.New(exceptionType.ToString)
		' Every constructor stores the kind after the base call, so Type always matches the name
		' at the start of Message. Catch blocks can branch on Type instead of parsing text.
		_type = exceptionType
	End Sub

	''' -----------------------------------------------------------------------------
	''' <overloads>Overloads Sub New</overloads>
	''' <summary>Redirects to proper base class constructor and stores the exception type.</summary>
	''' <param name="exceptionType" type="ReversedKineticException.KineticExceptionType"><para>The type of the exception.</para></param>
	''' <param name="message" type="String"><para>Error message.</para></param>
	''' -----------------------------------------------------------------------------
	Public Sub New(ByVal exceptionType As ReversedKineticException.KineticExceptionType, ByVal message As String)
		' The caller's text goes after the type name with " : " between them. UnknownFitModel with
		' "spline" becomes "UnknownFitModel : spline", so the kind always comes first in logs.
		MyBase.New(exceptionType.ToString + " : " + message)
		' The kind is stored separately from the message, so code that tests Type is unaffected by
		' the free-form text.
		_type = exceptionType
	End Sub

	''' -----------------------------------------------------------------------------
	''' <overloads>Overloads Sub New</overloads>
	''' <summary>Redirects to proper base class constructor and stores the exception type.</summary>
	''' <param name="exceptionType" type="ReversedKineticException.KineticExceptionType"><para>The type of the exception.</para></param>
	''' <param name="innerException" type="Exception"><para>Inner exception.</para></param>
	''' -----------------------------------------------------------------------------
	Public Sub New(ByVal exceptionType As ReversedKineticException.KineticExceptionType, ByVal innerException As Exception)
		' The wrapped exception is passed to the base class, so it is kept as InnerException while
		' the message stays just the kind's name. The original failure, for example one underneath
		' FitFailed, stays reachable.
		MyBase.New(exceptionType.ToString, innerException)
		_type = exceptionType
	End Sub

	''' -----------------------------------------------------------------------------
	''' <overloads>Overloads Sub New</overloads>
	''' <summary>Redirects to proper base class constructor and stores the exception type.</summary>
	''' <param name="exceptionType" type="ReversedKineticException.KineticExceptionType"><para>The type of the exception.</para></param>
	''' <param name="message" type="String"><para>Error message.</para></param>
	''' <param name="innerException" type="Exception"><para>Inner exception.</para></param>
	''' -----------------------------------------------------------------------------
	Public Sub New(ByVal exceptionType As ReversedKineticException.KineticExceptionType, ByVal message As String, ByVal innerException As Exception)
		' This overload combines both forms: the prefixed message as in the two-argument text
		' overload, and the cause kept as InnerException.
		MyBase.New(exceptionType.ToString + " : " + message, innerException)
		_type = exceptionType
	End Sub

#End Region

	'*** Declarations
	''' -----------------------------------------------------------------------------
	''' Enum:  ReversedKineticException.KineticExceptionType
	''' -----------------------------------------------------------------------------
	''' <summary>Kinetic exception type enumeration.</summary>
	''' -----------------------------------------------------------------------------
	Public Enum KineticExceptionType
		''' <summary>
		''' Explicit values pin each member's number, so integer comparisons or stored values stay
		''' the same even if members are reordered.
		''' </summary>
		FitArgumentsMissing = 0
		UnknownFitModel = 1
		FitFailed = 2
		ConcentrationChangeOutsideCurve = 3
		OneConcentrationChangePerTimePointAllowed = 4
	End Enum


	'*** Properties - Public
	''' -----------------------------------------------------------------------------
	''' Property:   ReversedKineticException.Type
	''' -----------------------------------------------------------------------------
	Public ReadOnly Property Type() As KineticExceptionType
		Get
			' The value is read-only and is assigned only in the constructors, so it cannot change
			' after the exception is created.
			Return _type
		End Get
	End Property

	'*** Private properties
	Private _type As KineticExceptionType


End Class
