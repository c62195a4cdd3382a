' Builds one interaction map export in memory, then checks that the XML it produces reads back
' with the same data, and that a root whose checkSum attribute was changed is refused with a
' ChecksumError.
Imports System.Xml
Imports rmathif
Imports Xunit

Public Class InteractionMapExportDataTests

    ''' <summary>
    ''' The map is 2 by 3: two rows for the two ka values and three columns for the three kd values.
    ''' So ImapData(1, 2) is its last cell, 6.
    ''' </summary>
    Private Shared Function Export() As XmlDocument
        Dim crv As New CurveXYC
        crv.id = "A"
        crv.Add(0.0, 1.5, 0.00000001)
        crv.Add(10.0, 2.5, 0.00000001)
        Dim data As New InteractionMapExportData("test")
        data.Description = "map"
        data.ka = New Double() {10000.0, 100000.0}
        data.kd = New Double() {0.0001, 0.001, 0.01}
        data.ImapData = New Double(,) {{1, 2, 3}, {4, 5, 6}}
        data.Curves = New CurveXYC() {crv}
        data.AddSourceProperty("A", "Ligand", "L1")
        Return data.GetXML()
    End Function

    <Fact>
    Public Sub ExportIsReadBack()
        Dim data As New InteractionMapExportData(Export())
        Assert.Equal("map", data.Description)
        Assert.Equal(New Double() {0.0001, 0.001, 0.01}, data.kd)
        Assert.Equal(6.0, data.ImapData(1, 2))
        Assert.Equal(New Double() {1.5, 2.5}, data.Curves(0).y)
        Assert.Equal("L1", data.SourceProperty("A", "Ligand"))
    End Sub

    <Fact>
    Public Sub ChangedChecksumIsRefused()
        Dim xml = Export()
        Dim root = xml.DocumentElement
        ' Adding one to the stored number breaks the match. The throw comes from the constructor,
        ' so ToString only makes the lambda a statement.
        root.SetAttribute("checkSum", (Integer.Parse(root.GetAttribute("checkSum")) + 1).ToString())
        Dim ex = Assert.Throws(Of InteractionMapExportException)(Sub() Call New InteractionMapExportData(xml).ToString())
        Assert.Equal(InteractionMapExportException.IMapExceptionType.ChecksumError, ex.Type)
    End Sub

End Class
