' Test helper: answers the modal windows (message boxes, dialogs) that a test's action opens,
' so that no test waits on a window nothing closes.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Ui
    ''' <summary>
    ''' Runs action on this thread; each modal window that opens meanwhile is handed to the next
    ''' answer, in order. A window beyond the answers is closed. Returns, in order, each window's
    ''' caption, a message box's as "caption: message".
    ''' </summary>
    Public Function Answer(action As Action, ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim pending As New Queue(Of Action(Of Form))(answers)
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim captions As New List(Of String)
        Dim timer As New Timer With {.Interval = 150}
        AddHandler timer.Tick,
            Sub()
                For Each f In Application.OpenForms.Cast(Of Form).ToList()
                    If seen.Contains(f) OrElse Not f.Visible OrElse Not f.Modal Then Continue For
                    seen.Add(f)
                    captions.Add(If(IsMessageBox(f), f.Text & ": " & CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)), f.Text))
                    If pending.Count > 0 Then pending.Dequeue()(f) Else f.Close()
                Next
            End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return captions
    End Function

    ''' <summary>
    ''' Closes the window with result r: a message box directly (Mono's message box buttons carry
    ''' no reliable DialogResult), another window by clicking its button for r when it has one.
    ''' </summary>
    Public Function Press(r As DialogResult) As Action(Of Form)
        Return Sub(f)
                   Dim b = All(f).OfType(Of Button).FirstOrDefault(Function(x) x.DialogResult = r)
                   If b IsNot Nothing AndAlso Not IsMessageBox(f) Then b.PerformClick() Else f.DialogResult = r
               End Sub
    End Function

    Public Function IsMessageBox(f As Form) As Boolean
        Return f.GetType().Name = "MessageBoxForm"
    End Function

    ''' <summary>Clicks the button named name on the window.</summary>
    Public Function Click(name As String) As Action(Of Form)
        Return Sub(f) Find(Of Button)(f, name).PerformClick()
    End Function

    ''' <summary>The control named name on f, at any depth.</summary>
    Public Function Find(Of T As Control)(f As Control, name As String) As T
        Return All(f).OfType(Of T).First(Function(c) c.Name = name)
    End Function

    Public Iterator Function All(c As Control) As IEnumerable(Of Control)
        For Each child As Control In c.Controls
            Yield child
            For Each d In All(child)
                Yield d
            Next
        Next
    End Function
End Module
