Imports System.Configuration
Imports System.Xml
Public Class DefaultFitParameterSectionHandler
    Implements IConfigurationSectionHandler
    ''' <summary>
    ''' Builds a Hashtable keyed by each user element's name. Each value is a Hashtable mapping a
    ''' child element's name to its DefaultFitParameter. The parent argument is not consulted.
    ''' </summary>
    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
        Dim nodeName As String
        Dim result As New System.Collections.Hashtable()
        Dim userNode As XmlNode
        Dim fitNode As XmlNode
        Dim defFP As DefaultFitParameter
        Dim defFitCollect As New Collections.Hashtable
        'Iterate through the user children of the root node

        For Each userNode In section.ChildNodes
            nodeName = userNode.Name
            ' XML comments between user elements are skipped by their node name.
            If Not nodeName.Equals("#comment") Then
                ' A user name that appears more than once merges into the table created for its
                ' first occurrence.
                If result.ContainsKey(nodeName) Then
                    defFitCollect = result.Item(nodeName)
                Else
                    defFitCollect = New Collections.Hashtable
                    result.Add(nodeName, defFitCollect)
                End If
                'Iterate through the child nodes for each user
                For Each fitNode In userNode.ChildNodes
                    'Read the value, scope and allowNeg attributes and key off the node name
                    Try

                        ' A missing attribute, an unrecognised scope name, a non-Boolean allowNeg
                        ' value or a parameter name repeated within one user throws. The empty
                        ' Catch then drops just that entry, keeping the first one added.
                        defFP = New DefaultFitParameter(fitNode.Attributes("value").Value, CType(System.Enum.Parse(GetType(rmathif.FitArgument.FitArgumentType), fitNode.Attributes("scope").Value), rmathif.FitArgument.FitArgumentType), Boolean.Parse(fitNode.Attributes("allowNeg").Value))
                        defFitCollect.Add(fitNode.Name, defFP)

                    Catch
                    End Try
                Next
            End If
        Next
        'Return the resulting structure   
        Return (result)
    End Function

End Class
