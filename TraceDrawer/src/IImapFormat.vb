Imports System.Collections

''' <summary>
''' Open-format entry for *.imp interaction-map files; it refuses a file that is already loaded and
''' otherwise passes it to OpenInteractionMap.
''' </summary>
Public Class IImapFormat
    Implements IOpenFormat

    Public Function OpenFile(ByVal parentForm As System.Windows.Forms.Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As System.Collections.ArrayList Implements IOpenFormat.OpenFile
        Dim mapOpener As New OpenInteractionMap
        Dim openedItems As New ArrayList

        ' Duplicate check over the shared run collection: for each loaded map tool, the ID of its
        ' first source run is compared with the path being opened.
        For Each existingRun As Run In _runCollection
            If TypeOf existingRun Is InteractionMapTool Then
                Dim sourceRun As Run = CType(CType(existingRun, Overlay).SourceRuns(0), Run)
                If sourceRun.ID.Equals(filename) Then
                    MsgBox("The Interaction Map item has already been added." & ControlChars.Lf & _
                   "It can be found by the name """ & sourceRun.DisplayName & """", MsgBoxStyle.Information, "TraceDrawer")
                    ' An empty list tells the caller nothing was opened; the user has already been
                    ' told the name of the existing item.
                    Return New ArrayList
                End If
            End If
        Next

        mapOpener = New OpenInteractionMap
        ' The list gets one element even when OpenFile returns Nothing after a failure or for a
        ' file with no curves.
        openedItems.Add(mapOpener.OpenFile(parentForm, filename))

        Return openedItems

    End Function

    Public ReadOnly Property ShowInOpenDialog() As Boolean Implements IOpenFormat.ShowInOpenDialog
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CompanyLicenseCode() As String Implements IOpenFormat.CompanyLicenseCode
        Get
            Return "LTV-H"
        End Get
    End Property

    Public ReadOnly Property SystemLogo() As System.Drawing.Bitmap Implements IOpenFormat.SystemLogo
        Get
            Return GetBitmap(Me, "imap.bmp")
        End Get
    End Property

    Public ReadOnly Property FileFormats() As String Implements IOpenFormat.FileFormats
        Get
            Return "Interaction map file (*.imp)|*.imp"
        End Get
    End Property

End Class
