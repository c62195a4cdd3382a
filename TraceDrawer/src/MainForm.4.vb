#Region "Imports"

Imports rmathnet
Imports ZedGraph

#End Region

Partial Friend Class MainForm : Inherits Form : Implements IMainGUI


#Region "GroupBox"
#Region "Curve Extents"

#End Region

#Region "Curve Scale"

#End Region

#Region "Appearance"

#End Region

#Region "Normalize Panel"

#End Region

#End Region

#Region "TabPage"
#End Region

#Region "Toolbars"
#End Region

#Region "GroupBox"


#Region "Curve Split GroupBox"
#End Region


#End Region

End Class
