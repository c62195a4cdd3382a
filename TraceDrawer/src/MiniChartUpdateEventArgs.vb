#Region "Imports"
Imports System
#End Region

''' <summary>
''' Carries one flag to chart-update handlers; FirstRun is set once by the constructor and cannot
''' change afterward.
''' </summary>
Public Class MiniChartUpdateEventArgs

#Region "Fields"
	Private _firstRun As Boolean
#End Region

#Region "Constructors"
	Public Sub New(ByVal firstRun As Boolean)
		_firstRun = firstRun
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property FirstRun() As Boolean
		Get
			Return _firstRun
		End Get
	End Property
#End Region

End Class
