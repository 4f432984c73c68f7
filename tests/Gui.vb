Imports System.Runtime.InteropServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's windows in the tests as its user does: the main window through
''' ApplicationEx.Run as frmMain.Main starts it, dialogs through ShowDialog. A timer on the same
''' message loop answers the dialogs that open (the reminder with OK unless a test says otherwise)
''' and runs the test's steps once the window is ready.
''' </summary>
Friend Module Gui
    Private Const ALL As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private ReadOnly m_answers As New List(Of Func(Of Form, Boolean))
    Private ReadOnly m_later As New List(Of Action)
    ''' <summary>Type names of the dialogs that opened, and the texts of the message boxes.</summary>
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Messages As New List(Of String)

    Public ReadOnly Property ConfigFile As String
        Get
            Return Path.Combine([Const].STARTUP_PATH, "CALConvert.config")
        End Get
    End Property

    ''' <summary>The next dialog for which answer returns True is answered by it.</summary>
    Public Sub Answer(ByVal answer As Func(Of Form, Boolean))
        m_answers.Add(answer)
    End Sub

    ''' <summary>The next message box is answered with the button of this text.</summary>
    Public Sub AnswerMessage(ByVal button As String)
        Answer(Function(f) ClickButton(f, button, f.GetType().Name = "MessageBoxForm"))
    End Sub

    ''' <summary>Runs the action on the next tick, as from a modal menu or dialog now open.</summary>
    Public Sub Later(ByVal action As Action)
        m_later.Add(action)
    End Sub

    ''' <summary>
    ''' Starts the program as its user does, with no settings or licence file unless kept, runs the
    ''' steps once its categories are loaded and then closes it, which writes CALConvert.config.
    ''' </summary>
    Public Sub RunMain(ByVal steps As Action(Of frmMain), Optional ByVal keepFiles As Boolean = False)
        If Not keepFiles Then
            File.Delete(ConfigFile)
            File.Delete([Const].REG_FILE)
        End If
        BFR = 0
        Options = New Settings.Options
        OnGuiThread(Sub()
                        Dim main As New frmMain
                        RunHere(main, Function() main.mnuItems.Enabled, Sub() steps(main), Sub() OpenNETCF.Windows.Forms.ApplicationEx.Run(main))
                    End Sub)
    End Sub

    ''' <summary>Makes a dialog and shows it modally, runs the steps once it is shown, then closes it.</summary>
    Public Function RunDialog(Of T As Form)(ByVal create As Func(Of T), ByVal steps As Action(Of T)) As T
        Dim dialog As T = Nothing
        OnGuiThread(Sub()
                        dialog = create()
                        RunHere(dialog, Function() dialog.Visible, Sub() steps(dialog), Sub() dialog.ShowDialog())
                    End Sub)
        Return dialog
    End Function

    Private ReadOnly m_jobs As New Concurrent.BlockingCollection(Of Action)
    Private m_guiThread As Threading.Thread

    ''' <summary>
    ''' Does the work on the one thread that all windows of the tests use, as a program's windows
    ''' all live on its main thread.
    ''' </summary>
    Private Sub OnGuiThread(ByVal work As Action)
        If m_guiThread Is Nothing Then
            m_guiThread = New Threading.Thread(Sub()
                                                   For Each job As Action In m_jobs.GetConsumingEnumerable()
                                                       job()
                                                   Next
                                               End Sub) With {.IsBackground = True}
            m_guiThread.SetApartmentState(Threading.ApartmentState.STA)
            m_guiThread.Start()
        End If
        Dim failure As Exception = Nothing
        Dim done As New Threading.ManualResetEvent(False)
        m_jobs.Add(Sub()
                       Try
                           work()
                       Catch ex As Exception
                           failure = ex
                       Finally
                           done.Set()
                       End Try
                   End Sub)
        done.WaitOne()
        If failure IsNot Nothing Then Throw failure
    End Sub

    Private m_failure As Exception
    Private m_watch As Stopwatch

    Private Sub RunHere(ByVal form As Form, ByVal ready As Func(Of Boolean), ByVal steps As Action, ByVal show As Action)
        Dim started As Boolean = False
        m_failure = Nothing
        m_watch = Stopwatch.StartNew()
        Seen.Clear()
        Messages.Clear()
        Dim onError As Threading.ThreadExceptionEventHandler = Sub(s, e) Fail(e.Exception)
        AddHandler Application.ThreadException, onError
        ' A timer does not tick again while its own tick runs, so the steps have a timer of their
        ' own and every answer another, to answer what the steps or the answer open modally.
        Dim stepper As New Timer With {.Interval = 50}
        AddHandler stepper.Tick,
            Sub()
                If started OrElse Not form.IsHandleCreated OrElse Not ready() Then Return
                started = True
                Try
                    steps()
                Catch ex As Exception
                    Fail(ex)
                End Try
                If Not form.IsDisposed Then form.Close()
            End Sub
        stepper.Start()
        Using Answering(form)
            show()
        End Using
        stepper.Dispose()
        RemoveHandler Application.ThreadException, onError
        m_answers.Clear()
        m_later.Clear()
        If m_failure IsNot Nothing Then Throw New Exception("Failed: " & m_failure.Message, m_failure)
        Assert.True(started, "the window never became ready")
    End Sub

    Private Sub Fail(ByVal ex As Exception)
        If m_failure Is Nothing Then m_failure = ex
    End Sub

    Private Function Answering(ByVal main As Form) As Timer
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Try
                    If m_watch.Elapsed.TotalSeconds > 60 Then Throw New TimeoutException("the steps did not finish")
                    Dim actions As New List(Of Action)(m_later)
                    m_later.Clear()
                    For Each f As Form In New ArrayList(Application.OpenForms)
                        If f Is main OrElse Not f.Visible OrElse Seen.Contains(f.GetHashCode().ToString()) Then Continue For
                        actions.Add(Sub() AnswerDialog(f))
                    Next
                    For Each a As Action In actions
                        Using Answering(main)
                            a()
                        End Using
                    Next
                Catch ex As Exception
                    Fail(ex)
                    For Each f As Form In New ArrayList(Application.OpenForms)
                        f.Close()
                    Next
                End Try
            End Sub
        timer.Start()
        Return timer
    End Function

    Private Sub AnswerDialog(ByVal f As Form)
        Seen.Add(f.GetHashCode().ToString())
        Seen.Add(f.GetType().Name)
        If f.GetType().Name = "MessageBoxForm" Then Messages.Add(Field(Of String)(f, "msgbox_text"))
        Dim answer As Func(Of Form, Boolean) = m_answers.Find(Function(a) a(f))
        If answer IsNot Nothing Then
            m_answers.Remove(answer)
        ElseIf TypeOf f Is frmNag Then
            DirectCast(f, frmNag).btnPlay.PerformClick()
        End If
    End Sub

    ''' <summary>Clicks the button of that text on the form, where isTheForm holds.</summary>
    Public Function ClickButton(ByVal f As Form, ByVal text As String, ByVal isTheForm As Boolean) As Boolean
        If Not isTheForm Then Return False
        For Each c As Control In f.Controls
            If TypeOf c Is System.Windows.Forms.Button AndAlso c.Text.Replace("&", "") = text Then
                DirectCast(c, System.Windows.Forms.Button).PerformClick()
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>A field of the object, private or not; a WithEvents field is a property.</summary>
    Public Function Field(Of T)(ByVal o As Object, ByVal name As String) As T
        Dim type As Type = o.GetType()
        Do
            Dim fi As FieldInfo = type.GetField(name, ALL)
            If fi IsNot Nothing Then Return CType(fi.GetValue(o), T)
            Dim pi As PropertyInfo = type.GetProperty(name, ALL Or BindingFlags.DeclaredOnly)
            If pi IsNot Nothing Then Return CType(pi.GetValue(o), T)
            type = type.BaseType
        Loop
    End Function

    ''' <summary>Calls a method of the object, private or protected, by its name.</summary>
    Public Function Invoke(ByVal o As Object, ByVal name As String, ParamArray ByVal args() As Object) As Object
        Dim type As Type = o.GetType()
        Do
            For Each m As MethodInfo In type.GetMethods(ALL Or BindingFlags.DeclaredOnly)
                If m.Name = name AndAlso m.GetParameters().Length = args.Length Then Return m.Invoke(o, args)
            Next
            type = type.BaseType
        Loop
    End Function

    ''' <summary>Ends a context menu shown modally, as a tap outside it does.</summary>
    Public Sub CloseMenu(ByVal menu As Menu)
        Dim tracker As Object = GetType(Menu).GetField("tracker", ALL).GetValue(menu)
        tracker.GetType().GetMethod("Deactivate", ALL, Nothing, Type.EmptyTypes, Nothing).Invoke(tracker, Nothing)
    End Sub

    <DllImport("libc")> Private Function dup(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function dup2(ByVal fd As Integer, ByVal fd2 As Integer) As Integer
    End Function

    ''' <summary>What the native stand-ins print on standard output while the action runs.</summary>
    Public Function NativeOutput(ByVal action As Action) As String
        Dim file As String = Path.GetTempFileName()
        Dim saved As Integer = dup(1)
        Using stream As New FileStream(file, FileMode.Create)
            dup2(stream.SafeFileHandle.DangerousGetHandle().ToInt32(), 1)
            Try
                action()
            Finally
                dup2(saved, 1)
            End Try
        End Using
        Return IO.File.ReadAllText(file)
    End Function

    ''' <summary>Taps the keypad button that sends this function, as the stylus does.</summary>
    Public Sub Tap(ByVal main As frmMain, ByVal [function] As String)
        For Each b As CALConvert.Button In Field(Of ButtonCollection)(main, "m_buttons")
            If b.Function = [function] Then
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, b.X + 2, b.Y + 2, 0)
                Invoke(main, "OnMouseDown", e)
                Invoke(main, "OnMouseUp", e)
                Return
            End If
        Next
        Throw New ArgumentException("no button sends " & [function])
    End Sub

    ''' <summary>Types the text into the display and presses Enter.</summary>
    Public Sub Evaluate(ByVal main As frmMain, ByVal expression As String)
        Dim display As TextBox = Field(Of TextBox)(main, "m_tbxDisplay")
        display.Focus()
        display.Text = expression
        display.SelectionStart = display.TextLength
        Invoke(display, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    Public Function Result(ByVal main As frmMain) As String
        Return Field(Of InfoBar)(main, "m_infoBar").Text
    End Function

End Module
