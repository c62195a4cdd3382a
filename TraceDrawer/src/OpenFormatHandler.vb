Imports System.Collections.Generic
Imports System.IO

Public Class OpenFormatHandler
    ''' <summary>
    ''' Readers this site may open, in insertion order; that order decides which reader wins an
    ''' extension lookup.
    ''' </summary>
    Private _formats As ArrayList

    Public Sub New(ByVal companyIds As List(Of LicenseCheck.CompanyIdentification))
        'Include all formats
        _formats = New ArrayList
        If _factoryMode Then
            _formats.Add(New IBraverixFormat)
            _formats.Add(New ITaldaVexFormat)
            _formats.Add(New IImapFormat)
            _formats.Add(New ILFCFormat)
            _formats.Add(New IRVIFormats)
            _formats.Add(New IOldGARVOLIXFormats)
            _formats.Add(New IGarvanorFormat)
            _formats.Add(New IIxsaNiaFormat)
            _formats.Add(New Ixpr36)
            ' Every reader is loaded here, so export is enabled without checking any company.
            _allowIMExport = True
        Else
            _allowIMExport = False
            ' Each licensed company adds only its own readers; a company listed twice adds its
            ' readers twice.
            For Each id As LicenseCheck.CompanyIdentification In companyIds
                Select Case id
                    Case LicenseCheck.CompanyIdentification.Braverix : _formats.Add(New IBraverixFormat)
                    Case LicenseCheck.CompanyIdentification.TaldaVex : _formats.Add(New ITaldaVexFormat)
                    ' Only the InteractionMap licence enables export outside this branch.
                    Case LicenseCheck.CompanyIdentification.InteractionMap : _formats.Add(New IImapFormat) : _allowIMExport = True
                    Case LicenseCheck.CompanyIdentification.LFC : _formats.Add(New ILFCFormat)
                    ' One licence brings in both the current and the older reader.
                    Case LicenseCheck.CompanyIdentification.Gartelor : _formats.Add(New IRVIFormats) : _formats.Add(New IOldGARVOLIXFormats)
                    Case LicenseCheck.CompanyIdentification.Garvanor : _formats.Add(New IGarvanorFormat)
                    Case LicenseCheck.CompanyIdentification.Jalsanix : _formats.Add(New IIxsaNiaFormat)
                    ' TAB and ReversedKinetics are accepted but add no reader, while an unlisted
                    ' value stops construction with an exception.
                    Case LicenseCheck.CompanyIdentification.TAB
                    Case LicenseCheck.CompanyIdentification.XPR36 : _formats.Add(New Ixpr36)
                    Case LicenseCheck.CompanyIdentification.ralretro : Throw New Exception("No open format for ralretro")
                    Case LicenseCheck.CompanyIdentification.ReversedKinetics
                    Case Else : Throw New Exception("Unknown company identification")
                End Select
            Next
        End If
        ' The generic readers are added only when at least one company id is given, in either
        ' mode, so an empty list leaves them out.
        If companyIds.Count > 0 Then
            _formats.Add(New ITabSeparatedFormat)
            _formats.Add(New ISimulatedFormat)
        End If
    End Sub

    Public ReadOnly Property FormatFilter() As String
        Get
            Dim Filter As String = Nothing
            ' Readers hidden from the dialog are skipped here but can still be found by the
            ' extension lookup.
            For Each format As IOpenFormat In _formats
                If format.ShowInOpenDialog Then
                    Filter += format.FileFormats + "|"
                End If
            Next
            ' With only the Braverix reader shown, the result is "Braverix A100/200 file
            ' (*.att)|*.att|All files (*.*)|*.*".
            Filter += "All files (*.*)|*.*"
            Return Filter
        End Get
    End Property

    Default Public ReadOnly Property IOpenFormatItem(ByVal extension As String) As IOpenFormat
        Get
            For Each format As IOpenFormat In _formats
                ' This is a substring test over the whole filter text, so ".att" matches the
                ' Braverix entry, and the first reader containing the text is returned.
                If extension <> "" AndAlso format.FileFormats.ToLower.IndexOf(extension.ToLower) <> -1 Then
                    Return format
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Function ValidExtension(ByVal filename As String) As Boolean
        Return (Me(Path.GetExtension(filename)) IsNot Nothing)

    End Function

    Public Function OpenFile(ByVal parent As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As ArrayList
        ' Expects an extension that ValidExtension accepts, because the lookup returns Nothing for
        ' an unknown one.
        Dim format As IOpenFormat = Me(Path.GetExtension(filename))
        Return format.OpenFile(parent, filename, maximizeDialog)

    End Function
End Class
