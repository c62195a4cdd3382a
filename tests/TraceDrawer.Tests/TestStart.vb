Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' The tests share Global's state and one X display, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts TraceDrawer behind the licence check (with the state a Gartelor key leaves) in a temporary
''' folder, and works its menus and buttons while a timer answers the modal dialogs they open.
''' </summary>
Public MustInherit Class TestStart
    Implements IDisposable

    Protected ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Protected ReadOnly _sample As String = Path.Combine(AppContext.BaseDirectory, "data", "project.ltv")
    Protected ReadOnly _messages As New List(Of String)
    Friend _form As MainForm

    Public Sub New()
        Directory.CreateDirectory(_dir)
        ' Session state and preferences live in the application-data folder: keep them in _dir.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _dir)
        ' The file dialogs start on the desktop folder, which must exist.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", _dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _form IsNot Nothing Then _form.Dispose()
        [Global]._factoryMode = False
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>The state Global.main leaves once the companies' keys have passed the check.</summary>
    Protected Shared Sub Licensed(ParamArray ids() As LicenseCheck.CompanyIdentification)
        [Global]._companyIds.Clear()
        [Global]._companyIds.AddRange(ids)
        [Global]._preferences = New Preferences(False)
        [Global]._runCollection = Nothing
        FindAllOpenAndEvaluateItems()
    End Sub

    Protected Sub Start(ParamArray ids() As LicenseCheck.CompanyIdentification)
        Start(Nothing, ids)
    End Sub

    ''' <summary>What Global.main does once the licence check has passed (Gartelor's key and ids).</summary>
    Protected Sub Start(file As String, ParamArray ids() As LicenseCheck.CompanyIdentification)
        Licensed({LicenseCheck.CompanyIdentification.Gartelor}.Concat(ids).ToArray())
        If _form IsNot Nothing Then _form.Dispose()
        _form = New MainForm(Screen.PrimaryScreen)
        _form.Show()
        ' Without a session the working folder is "C:\"; Mono's file dialog needs one that exists.
        If [Global]._workingDirectory = "C:\" Then [Global]._workingDirectory = _dir
        If file IsNot Nothing Then _form.LoadFile(file)
    End Sub

    ''' <summary>Clicks the menu item, tool strip item or button (or runs the action), answering as Answer does.</summary>
    Protected Sub Click(item As Object, ParamArray answers() As Object)
        If TypeOf item Is Action Then
            Answer(DirectCast(item, Action), answers)
        ElseIf TypeOf item Is ToolStripItem Then
            Answer(AddressOf DirectCast(item, ToolStripItem).PerformClick, answers)
        ElseIf TypeOf item Is MenuItem Then
            Answer(AddressOf DirectCast(item, MenuItem).PerformClick, answers)
        Else
            Answer(AddressOf DirectCast(item, Button).PerformClick, answers)
        End If
    End Sub

    ''' <summary>
    ''' Does the action. Each modal dialog it opens takes the next answer: a file dialog gets the
    ''' path typed in (or "Cancel"), a message box has its text kept in _messages and the named
    ''' button clicked, an Action gets the dialog. Without answers left, "Cancel" (the first button
    ''' where there is none).
    ''' </summary>
    Protected Sub Answer(action As Action, ParamArray answers() As Object)
        Dim queue As New Queue(Of Object)(answers)
        Dim answered As Form = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                If dialog Is answered Then Return
                answered = dialog
                If dialog Is Nothing Then Return
                Dim answer As Object = If(queue.Count > 0, queue.Dequeue(), "Cancel")
                Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                If text IsNot Nothing Then _messages.Add(CStr(text.GetValue(dialog)))
                ' Answered after the tick, so a dialog that the answer opens gets ticks of its own.
                dialog.BeginInvoke(New MethodInvoker(Sub() Reply(dialog, answer)))
            End Sub
        timer.Start()
        action()
        timer.Dispose()
    End Sub

    Private Shared Sub Reply(dialog As Form, answer As Object)
        If TypeOf answer Is Action(Of Form) Then
            DirectCast(answer, Action(Of Form))(dialog)
            Return
        End If
        Dim buttons = dialog.Controls.OfType(Of Button)()
        Dim fileName As ComboBox = dialog.Controls.OfType(Of ComboBox).FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
        If fileName IsNot Nothing AndAlso CStr(answer) <> "Cancel" Then
            fileName.Text = CStr(answer)
            buttons.First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
        Else
            If Not buttons.Any(Function(b) b.Text = CStr(answer)) Then answer = buttons.First().Text
            buttons.First(Function(b) b.Text = CStr(answer)).PerformClick()
        End If
    End Sub

    ''' <summary>The window that Mono's native layer holds as the control's parent (where it shows).</summary>
    Protected Shared Function NativeParent(control As Control) As IntPtr
        Return CType(Type.GetType("System.Windows.Forms.XplatUI, System.Windows.Forms").GetMethod("GetParent", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {control.Handle, False}), IntPtr)
    End Function

    Protected Shared Function Field(Of T)(owner As Object, name As String) As T
        Return DirectCast(owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(owner), T)
    End Function

    ''' <summary>Tools › Add evaluation… with the tool chosen on the run; returns the new item.</summary>
    Protected Function AddEvaluation(tool As String, run As Run) As Run
        Click(_form._addEvaluationMenuItem,
              New Action(Of Form)(Sub(d)
                                      Dim dialog As AddEvaluationForm = DirectCast(d, AddEvaluationForm)
                                      dialog._evalItemComboBox.SelectedItem = tool
                                      Dim tree As TreeView = dialog._dataTreeView
                                      tree.SelectedNode = tree.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Tag Is run)
                                      dialog._okButton.PerformClick()
                                  End Sub))
        Assert.True(TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool, String.Join(vbLf, _messages))
        Return [Global]._runCollection.CurrentRun
    End Function
End Class
