Imports TraceDrawer.LicenseCheck

''' <summary>
''' Holds one template instance per available evaluation tool, in display order, plus a menu item
''' for each tool shown in the GUI. Templates are looked up by Name or ClassName, and callers get
''' fresh instances built from the template's ClassName, never the template itself.
''' </summary>
Public Class EvaluationToolHandler

    ''' <summary>
    ''' Template tools: SummaryTool at index 0, then the others in the order set by
    ''' IEvalToolComparer.
    ''' </summary>
    Private _items As New ArrayList
    ''' <summary>
    ''' Built once by CreateMenuItems at the end of the constructor, in the same order as _items.
    ''' </summary>
    Private _menuItems As New ArrayList

    Public Sub New(ByVal companyIds As List(Of CompanyIdentification))
        ' In factory mode both optional tools are added and companyIds is never read.
        If [Global]._factoryMode Then
            _items.Add(New InteractionMapTool)
            _items.Add(New ReversedKinetics)
        Else
            Dim cid As CompanyIdentification
            ' Each listed identification is handled separately, so an entry listed twice adds its
            ' tool twice. A value outside the listed cases throws and aborts construction, leaving
            ' no handler.
            For Each cid In companyIds
                Select Case cid
                    Case CompanyIdentification.Braverix
                        'do nothing
                    Case CompanyIdentification.TaldaVex
                        'do nothing
                    Case CompanyIdentification.InteractionMap
                        _items.Add(New InteractionMapTool)
                    Case CompanyIdentification.Gartelor
                        'do nothing
                    Case CompanyIdentification.Jalsanix
                        'do nothing
                    Case CompanyIdentification.TAB
                        'do nothing
                    Case CompanyIdentification.XPR36
                        'do nothing
                    Case CompanyIdentification.ralretro
                        'do nothing
                    Case CompanyIdentification.LFC
                        'do nothing
                    Case CompanyIdentification.ReversedKinetics
                        _items.Add(New ReversedKinetics)
                    Case CompanyIdentification.Garvanor
                        'do nothing
                    Case Else
                        Throw New Exception("Unknown company identification")
                End Select
            Next
        End If
        ' These three tools are present for every partner and in factory mode alike.
        _items.Add(New Affinity)
        _items.Add(New Kinetics)
        _items.Add(New KineticsCompetition)
        _items.Sort(New IEvalToolComparer)

        ' Inserted after sorting so the summary tool stays first whatever the comparer decides.
        _items.Insert(0, New SummaryTool)

        ' Runs last so the menu follows the final sorted order, summary first.
        CreateMenuItems()
    End Sub

    ''' <summary>
    ''' Returns the live list; adding or removing entries here does not rebuild MenuItems.
    ''' </summary>
    Public ReadOnly Property Items() As ArrayList
        Get
            Return _items
        End Get
    End Property

    ''' <summary>
    ''' Looks up a template by Name with a case-sensitive match; returns Nothing when no tool has
    ''' that name.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As IEvaluationTool
        Get
            Return FindItem(name)
        End Get
    End Property

    Public ReadOnly Property MenuItems() As ArrayList
        Get
            Return _menuItems
        End Get
    End Property

    Public ReadOnly Property Contains(ByVal name As String) As Boolean
        Get
            Return (FindItem(name) IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property ContainsType(ByVal type As String) As Boolean
        Get
            Return (FindItemType(type) IsNot Nothing)
        End Get
    End Property

    Public Function CreateEvaluationToolByName(ByVal toolDisplayName As String) As IEvaluationTool
        Dim item As IEvaluationTool = FindItem(toolDisplayName)
        ' Replaces the template with a new instance created from its ClassName in the executing
        ' assembly, so each call returns a separate object and the template in _items stays
        ' untouched.
        item = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(Reflection.Assembly.GetExecutingAssembly.FullName, item.GetType().FullName)

        ' For example, "Kinetics" gives the prefix "Kinetics.EvalItem", from which the run
        ' collection derives a unique file name; the display name is made unique from the new
        ' instance's Name.
        Dim tPrefix As String = toolDisplayName & ".EvalItem"
        Dim name As String = item.Name
        item.Initiate([Global]._runCollection.GetUniqueEvalItemFilename(tPrefix), _
            [Global]._runCollection.GetUniqueDisplayname(name))
        Return item
    End Function

    Public Function CreateEvaluationToolByType(ByVal toolType As String) As IEvaluationTool
        Dim item As IEvaluationTool = FindItemType(toolType)
        If item IsNot Nothing Then
            ' Unlike CreateEvaluationToolByName, the new instance is not initiated here; an
            ' unknown type returns Nothing rather than throwing.
            item = AppDomain.CurrentDomain.CreateInstanceAndUnwrap(Reflection.Assembly.GetExecutingAssembly.FullName, item.GetType().FullName)
        End If
        Return item
    End Function

    Private Sub CreateMenuItems()
        For Each item As IEvaluationTool In _items
            If item.ShowInGUI Then
                ' Only the caption is set; no click handler is attached here.
                Dim menuItem As New MenuItem(item.Name)
                _menuItems.Add(menuItem)
            End If
        Next
    End Sub

    Private Function FindItem(ByVal name As String) As IEvaluationTool
        For Each item As IEvaluationTool In _items
            ' First match wins; String.Equals compares ordinally and is case-sensitive.
            If item.Name.Equals(name) Then Return item
        Next
        Return Nothing
    End Function

    Private Function FindItemType(ByVal type As String) As IEvaluationTool
        For Each item As IEvaluationTool In _items
            If item.ClassName.Equals(type) Then Return item
        Next
        Return Nothing
    End Function

End Class
