Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs the program's forms on one UI thread with a message loop. A modal form that opens while
''' an action runs (a MessageBox or a dialog) is handed to the next answer; its text is recorded.
''' </summary>
Public Module Ui

    Private ReadOnly started As New ManualResetEventSlim()
    Private marshal As Form
    Private uiThread As Thread

    Private Sub EnsureThread()
        ' a new UI thread when Application.Exit (closing the dashboard) ended the last one
        If uiThread IsNot Nothing AndAlso uiThread.IsAlive Then Return
        started.Reset()
        Dim t As New Thread(Sub()
                                marshal = New Form()
                                Dim h = marshal.Handle
                                ' Mono posts every await continuation to one control made on the first UI thread
                                GetType(WindowsFormsSynchronizationContext).GetField("invoke_control", BindingFlags.NonPublic Or BindingFlags.Static)?.SetValue(Nothing, marshal)
                                started.Set()
                                Application.Run()
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        uiThread = t
        t.Start()
        started.Wait()
    End Sub

    ''' <summary>Runs f on the UI thread and waits at most 60 seconds for it.</summary>
    Public Function OnUi(Of T)(f As Func(Of T)) As T
        EnsureThread()
        Dim result As T
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEventSlim()
        marshal.BeginInvoke(New Action(Sub()
                                           Try
                                               result = f()
                                           Catch ex As Exception
                                               failure = ex
                                           Finally
                                               done.Set()
                                           End Try
                                       End Sub))
        If Not done.Wait(60000) Then Throw New TimeoutException("UI action did not end")
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
        Return result
    End Function

    Public Sub OnUi(a As Action)
        OnUi(Function()
                 a()
                 Return True
             End Function)
    End Sub

    ''' <summary>
    ''' Runs the action on the UI thread; each modal form it opens gets the next answer. A form
    ''' that opens when no answer is left is closed and recorded as "unexpected: ...".
    ''' Returns the texts of the forms, in order (a MessageBox's message, else the form's title).
    ''' </summary>
    Public Function Drive(action As Action, ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim texts As New List(Of String)
        Dim queue As New Queue(Of Action(Of Form))(answers)
        OnUi(Sub()
                 Dim before = Application.OpenForms.Cast(Of Form)().ToList()
                 Dim known As New HashSet(Of Form)(before)
                 Dim timers As New List(Of System.Windows.Forms.Timer)
                 Watch(queue, texts, known, timers)
                 Try
                     action()
                     ' answers still waiting are for forms that an async handler opens later
                     Dim until = DateTime.Now.AddSeconds(30)
                     While queue.Count > 0 AndAlso DateTime.Now < until
                         Application.DoEvents()
                         Thread.Sleep(20)
                     End While
                 Finally
                     timers.ForEach(Sub(t) t.Dispose())
                 End Try
             End Sub)
        Return texts
    End Function

    ' One timer per form: Mono does not fire a timer again while its own Tick still runs
    Private Sub Watch(queue As Queue(Of Action(Of Form)), texts As List(Of String), known As HashSet(Of Form), timers As List(Of System.Windows.Forms.Timer))
        Dim t As New System.Windows.Forms.Timer() With {.Interval = 50}
        timers.Add(t)
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible AndAlso x.Modal AndAlso Not known.Contains(x))
                               If f Is Nothing Then Return
                               t.Stop()
                               known.Add(f)
                               Watch(queue, texts, known, timers)
                               If queue.Count = 0 Then
                                   texts.Add("unexpected: " & TextOf(f))
                                   f.Close()
                               Else
                                   texts.Add(TextOf(f))
                                   queue.Dequeue()(f)
                               End If
                           End Sub
        t.Start()
    End Sub

    Public Function TextOf(f As Form) As String
        Dim field = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(field IsNot Nothing, CStr(field.GetValue(f)), f.Text)
    End Function

    ''' <summary>Answers a MessageBox (or any form) by clicking the button with this text.</summary>
    Public Function Press(buttonText As String) As Action(Of Form)
        Return Sub(f) Click(f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = buttonText))
    End Function

    Public ReadOnly Ok As Action(Of Form) = Press("OK")
    Public ReadOnly Yes As Action(Of Form) = Press("Yes")
    Public ReadOnly No As Action(Of Form) = Press("No")
    Public ReadOnly CloseIt As Action(Of Form) = Sub(f) f.Close()

    Public Sub Click(b As Button)
        b.PerformClick()
    End Sub

    ''' <summary>Logs in as admin / 1234 through a new login window; returns the dashboard it opens.</summary>
    Public Function LoggedIn() As ValtaTra.FrmDashboard
        Drive(Sub()
                  Dim login As New ValtaTra.FrmLogin()
                  login.Show()
                  SetText(login, "txtUser", "admin")
                  SetText(login, "txtPass", "1234")
                  ClickOn(login, "btnLogin")
              End Sub)
        Return OnUi(Function() Application.OpenForms.OfType(Of ValtaTra.FrmDashboard)().Last())
    End Function

    Public Function MenuButton(dash As ValtaTra.FrmDashboard, key As String) As Button
        Return Field(Of FlowLayoutPanel)(dash, "pnlMenu").Controls.OfType(Of Button)().Single(Function(b) CStr(b.Tag) = key)
    End Function

    ''' <summary>
    ''' Clicks the dashboard's menu button and returns the screen that it shows modally; what the
    ''' test does next runs inside that screen's modal loop.
    ''' </summary>
    Public Function Open(Of T As Form)(dash As ValtaTra.FrmDashboard, key As String) As T
        EnsureThread()
        marshal.BeginInvoke(New Action(Sub() MenuButton(dash, key).PerformClick()))
        Dim screen As T = Nothing
        Assert.True(WaitFor(Function()
                                screen = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso f.Modal)
                                Return screen IsNot Nothing
                            End Function), key & " opened no " & GetType(T).Name)
        Return screen
    End Function

    ''' <summary>Logs in, opens the screen from the dashboard's button, runs the body on it and quits.</summary>
    Public Sub OnScreen(Of T As Form)(key As String, body As Action(Of T))
        Dim dash = LoggedIn()
        Try
            body(Open(Of T)(dash, key))
        Finally
            Quit(dash)
        End Try
    End Sub

    ''' <summary>Closes the open screens, then the dashboard, which ends the program's message loop.</summary>
    Public Sub Quit(dash As ValtaTra.FrmDashboard)
        If dash Is Nothing Then Return
        OnUi(Sub() Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.Close()))
        OnUi(Sub() dash.Close())
        uiThread.Join(10000)
    End Sub

    ''' <summary>Selects the first grid row whose cell in the column holds the value.</summary>
    Public Sub SelectRow(grid As DataGridView, column As String, value As Object)
        Dim row = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) Equals(Convert.ToString(r.Cells(column).Value), Convert.ToString(value)))
        grid.ClearSelection()
        grid.CurrentCell = row.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        row.Selected = True
    End Sub

    Public Function Column(grid As DataGridView, name As String) As List(Of String)
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(name).Value)).ToList()
    End Function

    '--- the program's private members ---------------------------------------

    Public Function Field(Of T)(owner As Object, name As String) As T
        Dim type = owner.GetType()
        Do
            Dim fi = type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)
            If fi IsNot Nothing Then Return CType(fi.GetValue(owner), T)
            type = type.BaseType
        Loop
    End Function

    Public Sub ClickOn(owner As Object, buttonField As String)
        Click(Field(Of Button)(owner, buttonField))
    End Sub

    Public Sub SetText(owner As Object, fieldName As String, value As String)
        Field(Of Control)(owner, fieldName).Text = value
    End Sub

    Private ReadOnly Program As Assembly = GetType(ValtaTra.FrmLogin).Assembly

    ''' <summary>A shared member of one of the program's modules (ModuleGenel, ModuleLanguage).</summary>
    Public Property Shared_(moduleName As String, name As String) As Object
        Get
            Return Program.GetType("ValtaTra." & moduleName).GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        End Get
        Set(value As Object)
            Program.GetType("ValtaTra." & moduleName).GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
        End Set
    End Property

    ''' <summary>Calls a shared function of one of the program's modules.</summary>
    Public Function CallShared(moduleName As String, name As String, ParamArray args As Object()) As Object
        Return Program.GetType("ValtaTra." & moduleName).GetMethod(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
    End Function

    ''' <summary>A form's default instance, as My.Forms gives it to the program.</summary>
    Public Function DefaultInstance(Of T)() As T
        Dim forms = Program.GetType("ValtaTra.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return CType(forms.GetType().GetProperty(GetType(T).Name).GetValue(forms), T)
    End Function

    ''' <summary>Waits until the condition, read on the UI thread, holds (at most 20 seconds).</summary>
    Public Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For i = 1 To 200
            If OnUi(condition) Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

End Module
