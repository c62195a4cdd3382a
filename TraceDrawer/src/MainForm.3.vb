Imports System.IO, System.Runtime.Serialization.Formatters.Binary, System.Text
Imports System.Runtime.Serialization.Formatters.Soap

Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

    Private WithEvents _openFileDialog As System.Windows.Forms.OpenFileDialog
    ''' <summary>
    ''' _chart and _openFileDialog are Private, unlike the Friend fields around them. Only
    ''' MainForm's own partial parts can reach them, while other types in the assembly can reach the
    ''' Friend controls directly.
    ''' </summary>
    Private WithEvents _chart As ZedGraph.ZedGraphControl

End Class
