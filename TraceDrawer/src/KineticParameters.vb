Imports System.IO, System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' The store is loaded from the per-user application-data file when constructed. Remove saves at
''' once, but changes made through ValueDictionary are written only when Save is called.
''' </summary>
Public Class KineticParameters
    Private Const _FILENAME As String = "reversedKinetics.data"

    <System.Serializable()> _
    Public Structure parameterStruct
        Public ka1 As Double
        Public ka2 As Double
        Public kd1 As Double
        Public kd2 As Double
        Public bMax1 As Double
        Public bMax2 As Double
    End Structure

    ''' <summary>
    ''' Keys are set names; Load always assigns this, either from the file or as a new empty
    ''' dictionary.
    ''' </summary>
    Private _sets As Generic.Dictionary(Of String, parameterStruct)

    Public Sub New()
        Me.Load()
    End Sub

    Public ReadOnly Property ValueDictionary() As Generic.Dictionary(Of String, parameterStruct)
        Get
            Return _sets
        End Get
    End Property

    ''' <summary>
    ''' Returns False and leaves paramSet untouched when the name is absent, so callers must check
    ''' the result before using the set.
    ''' </summary>
    Public Function GetSet(ByVal name As String, ByRef paramSet As parameterStruct) As Boolean
        If Not _sets.ContainsKey(name) Then
            Return False
        End If

        paramSet = _sets(name)
        Return True
    End Function

    Public Sub Save()
        Try
            Dim sWriteFolder As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Gartelor Instruments AB\TraceDrawer")
            IO.Directory.CreateDirectory(sWriteFolder)
            sWriteFolder = IO.Path.Combine(sWriteFolder, _FILENAME)
            ' FileMode.Create overwrites any earlier file, so the file always holds the whole
            ' current dictionary.
            Using strm As New FileStream(sWriteFolder, FileMode.Create, FileAccess.ReadWrite)
                Dim bw As New BinaryFormatter
                bw.Serialize(strm, _sets)
            End Using

        Catch ex As Exception
            ' Failures go to OnException instead of reaching the caller, so a failed save leaves
            ' the in-memory sets unchanged.
            OnException(ex)
        End Try
    End Sub

    Public Function Remove(ByVal name As String) As Boolean
        If _sets.ContainsKey(name) Then
            _sets.Remove(name)
            ' The removal is written to disk at once, and any unsaved edits are written with it.
            Save()
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub Load()
        Dim sWriteFolder As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Gartelor Instruments AB\TraceDrawer")
        sWriteFolder = IO.Path.Combine(sWriteFolder, _FILENAME)
        ' Without a saved file the store starts empty; the folder is created only by Save.
        If (Not File.Exists(sWriteFolder)) Then
            _sets = New Generic.Dictionary(Of String, parameterStruct)
            Exit Sub
        End If


        ' Read or format errors are not caught here, so they propagate out of the constructor.
        Using strm As New FileStream(sWriteFolder, FileMode.Open)
            Dim bw As New BinaryFormatter
            _sets = DirectCast(bw.Deserialize(strm), Generic.Dictionary(Of String, parameterStruct))
        End Using
    End Sub
End Class
