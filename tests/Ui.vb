Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the user while a modal window runs: a WinForms timer tries the current step on each tick
''' until it answers True, then goes on to the next. Message box texts are kept in Messages.
''' </summary>
Friend Class Ui
    Public ReadOnly Messages As New List(Of String)
    ' The types of every window seen open.
    Public ReadOnly Seen As New HashSet(Of String)
    Private ReadOnly Steps As New Queue(Of Func(Of Boolean))

    Public Shared Function Forms() As List(Of Form)
        Return Application.OpenForms.Cast(Of Form)().ToList()
    End Function

    Private Shared Function Find(typeName As String) As Form
        Return Forms().FirstOrDefault(Function(f) f.GetType().Name = typeName)
    End Function

    Public Shared Function Grid(form As Form, name As String) As DataGridView
        Return DirectCast(form.Controls.Find(name, True)(0), DataGridView)
    End Function

    ' Column 1 of a grid, as shown.
    Public Shared Function Names(form As Form, grid As String) As String()
        Return Ui.Grid(form, grid).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(0).Value)).ToArray()
    End Function

    ' Runs show (which opens a modal window) while the steps play; fails when they are not all
    ' done within 30 seconds.
    Public Sub Run(show As Action, ParamArray steps() As Func(Of Boolean))
        For Each s In steps
            Me.Steps.Enqueue(s)
        Next
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim started = DateTime.Now
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   Forms().ForEach(Sub(f) Seen.Add(f.GetType().Name))
                                   If Me.Steps.Count = 0 Then
                                       Answer(Nothing)()   ' a message box no step waits for
                                   ElseIf Me.Steps.Peek()() Then
                                       Me.Steps.Dequeue()
                                   End If
                                   If (DateTime.Now - started).TotalSeconds > 30 Then Forms().ForEach(Sub(f) f.Close())
                               End Sub
            t.Start()
            show()
        End Using
        Assert.Empty(Me.Steps)
    End Sub

    ' Types each new name into column 2 of the row shown with the name before it (indent trimmed).
    Public Function Enter(form As Form, grid As String, ParamArray pairs() As String) As Func(Of Boolean)
        Return Act(Sub()
                       For i = 0 To pairs.Length - 1 Step 2
                           Dim shown = pairs(i)
                           Ui.Grid(form, grid).Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Value).Trim() = shown).Cells(1).Value = pairs(i + 1)
                       Next
                   End Sub)
    End Function

    Public Function Tab(form As Form, index As Integer) As Func(Of Boolean)
        Return Act(Sub() DirectCast(form.Controls.Find("TabControl1", True)(0), TabControl).SelectedIndex = index)
    End Function

    ' A step that does a at once.
    Public Function Act(a As Action) As Func(Of Boolean)
        Return Function()
                   a()
                   Return True
               End Function
    End Function

    ' Clicks a button of the form once the current event has returned, after giving the form the
    ' X input focus as a window manager does when the user clicks into it (Handle is its X window).
    Public Function Press(form As Form, button As String) As Func(Of Boolean)
        Return Function()
                   Process.Start("xdotool", "windowfocus --sync " & form.Handle.ToString()).WaitForExit()
                   Dim b = DirectCast(form.Controls.Find(button, True)(0), Button)
                   form.BeginInvoke(New MethodInvoker(AddressOf b.PerformClick))
                   Return True
               End Function
    End Function

    ' Waits for a message box, keeps its text and clicks the button (Nothing: closes it).
    Public Function Answer(Optional button As String = "OK") As Func(Of Boolean)
        Return Function()
                   Dim box = Find("MessageBoxForm")
                   If box Is Nothing OrElse Not box.Visible Then Return False
                   Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                   If button Is Nothing Then
                       box.Close()
                   Else
                       box.Controls.OfType(Of Button)().First(Function(b) b.Text = button).PerformClick()
                   End If
                   Return True
               End Function
    End Function

    ' Waits for a file dialog and answers it with path (Nothing: cancels it).
    Public Function Choose(path As String) As Func(Of Boolean)
        Return Function()
                   Dim dialog = Find("DialogForm")
                   If dialog Is Nothing OrElse Not dialog.Visible Then Return False
                   If path Is Nothing Then
                       dialog.Close()
                       Return True
                   End If
                   Dim label = dialog.Controls.OfType(Of Label)().First(Function(l) l.Text = "File name:")
                   dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.Top = label.Top).Text = path
                   dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
                   Return True
               End Function
    End Function

    ' A stand-in SolidWorks 32 whose active document is a part as the tests know it: Origin
    ' before the planes, a folder, Sketch1 (D1, D2) under Boss-Extrude1 (D1, showing D1@Sketch1),
    ' Sketch2 (D1) and a copy Sketch1<2> under Cut-Extrude1 (D1).
    Public Shared Function SampleApp() As SldWorks
        Dim part As New PartDoc("Part1")
        part.AddFeature("Origin", "OriginProfileFeature")
        For Each plane In {"Front Plane", "Top Plane", "Right Plane"}
            part.AddFeature(plane, "RefPlane")
        Next
        part.AddFeature("Folder1", "FtrFolder")
        Dim sketch1 = part.AddFeature("Sketch1", "ProfileFeature")
        Dim d1 = sketch1.AddDimension("D1")
        sketch1.AddDimension("D2")
        Dim boss = part.AddFeature("Boss-Extrude1", "Extrusion")
        boss.AddSubFeature(sketch1)
        boss.AddDimension("D1")
        boss.ShowDimension(d1)
        Dim sketch2 = part.AddFeature("Sketch2", "ProfileFeature")
        sketch2.AddDimension("D1")
        Dim cut = part.AddFeature("Cut-Extrude1", "Cut")
        cut.AddSubFeature(sketch2)
        cut.AddSubFeature(part.AddFeature("Sketch1<2>", "ProfileFeature", topLevel:=False))
        cut.AddDimension("D1")
        Return New SldWorks("32.0.0") With {.ActiveDoc = part}
    End Function
End Class
