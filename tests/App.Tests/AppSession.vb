Imports System.Collections.Concurrent
Imports System.Threading
Imports MELDAREL.velneVia.L4ToGrpc

''' <summary>
''' Runs the program the way it starts itself, through its My application framework (its startup
''' form and its Startup event), on a UI thread, and lets a test act on its windows from outside.
''' </summary>
Public NotInheritable Class AppSession
    Implements IDisposable

    ''' <summary>
    ''' Mono binds WinForms' synchronization context to the first UI thread of the process, so
    ''' every session runs on this one thread, one after the other.
    ''' </summary>
    Private Shared ReadOnly _sessions As New BlockingCollection(Of AppSession)
    Private Shared ReadOnly _uiThread As Thread = StartUiThread()
    Private ReadOnly _ended As New ManualResetEventSlim(False)
    Private ReadOnly _earlier As New List(Of MainForm)
    Public ReadOnly Property MainWindow As MainForm
    Public Property RunError As Exception

    Private Sub New()
        _earlier.AddRange(Application.OpenForms.OfType(Of MainForm)())
        _sessions.Add(Me)
        ' Until the window is shown, Mono's Invoke from another thread runs the work on that thread.
        MainWindow = WaitFor(Function() Application.OpenForms.OfType(Of MainForm)().FirstOrDefault(Function(f) Not _earlier.Contains(f) AndAlso f.InvokeRequired), 60)
    End Sub

    Public Shared Function Start() As AppSession
        Return New AppSession()
    End Function

    Private Shared Function StartUiThread() As Thread
        Dim thread As New Thread(Sub()
                                     For Each session In _sessions.GetConsumingEnumerable()
                                         session.RunProgram()
                                     Next
                                 End Sub) With {.IsBackground = True}
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return thread
    End Function

    Private Sub RunProgram()
        Try
            Dim program = Activator.CreateInstance(GetType(MainForm).Assembly.GetType("My.MyApplication"), nonPublic:=True)
            CallByName(program, "Run", CallType.Method, New Object() {New String() {}})
        Catch ex As Exception
            RunError = ex
        Finally
            _ended.Set()
        End Try
    End Sub

    Public ReadOnly Property Ended As Boolean
        Get
            Return _ended.IsSet
        End Get
    End Property

    ''' <summary>
    ''' Runs on the program's UI thread and waits for the result.
    ''' </summary>
    Public Function OnUi(Of T)(work As Func(Of T)) As T
        Return DirectCast(MainWindow.Invoke(work), T)
    End Function

    Public Sub OnUi(work As Action)
        MainWindow.Invoke(work)
    End Sub

    ''' <summary>
    ''' Queues work on the UI thread without waiting, for actions that open a modal box.
    ''' </summary>
    Public Sub Post(work As Action)
        MainWindow.BeginInvoke(work)
    End Sub

    Public Shared Function WaitFor(Of T As Class)(probe As Func(Of T), seconds As Integer) As T
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        Do
            Dim found As T = Nothing
            Try
                found = probe()
            Catch
            End Try
            If found IsNot Nothing Then Return found
            If DateTime.UtcNow > deadline Then Throw New TimeoutException("The program did not reach the expected state.")
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        WaitFor(Function() If(OnUi(condition), "", Nothing), seconds)
    End Sub

    ''' <summary>
    ''' The open message box (a modal form other than the main window), or Nothing.
    ''' </summary>
    Public Function MessageBoxForm() As Form
        Return OnUi(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot MainWindow AndAlso f.Modal))
    End Function

    ''' <summary>
    ''' Waits for a message box and answers it with the given button: the program's own box, or
    ''' the plain box it falls back to where its own cannot be built (under Mono). Returns the
    ''' caption and the texts of the box's controls.
    ''' </summary>
    Public Function Answer(button As DialogResult, Optional seconds As Integer = 30) As String
        Dim names As New Dictionary(Of DialogResult, String()) From {
            {DialogResult.OK, {Localization.StringTable.GetText73(), "OK"}},
            {DialogResult.No, {Localization.StringTable.GetText74(), "No"}},
            {DialogResult.Yes, {Localization.StringTable.GetText75(), "Yes"}}}
        Dim box = WaitFor(Function() MessageBoxForm(), seconds)
        Return OnUi(Function()
                        ' The plain box draws its text itself and keeps it in a field of its own.
                        Dim fields = box.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(box)))
                        Dim message = box.Text & " " & String.Join(" ", AllControls(box).Select(Function(c) c.Text).Concat(fields))
                        AllControls(box).OfType(Of Button)().First(Function(b) names(button).Contains(b.Text.Replace("&", ""))).PerformClick()
                        Return message
                    End Function)
    End Function

    ''' <summary>
    ''' Answers every box that is open or opens within a second.
    ''' </summary>
    Public Sub AnswerAll()
        Do
            Dim box As Form = Nothing
            For Each wait In Enumerable.Range(0, 10)
                box = MessageBoxForm()
                If box IsNot Nothing Then Exit For
                Thread.Sleep(100)
            Next
            If box Is Nothing Then Return
            OnUi(Sub() AllControls(box).OfType(Of Button)().First().PerformClick())
        Loop
    End Sub

    ''' <summary>
    ''' Raises one of a control's events the way Windows Forms does, through its On… method.
    ''' </summary>
    Public Sub Raise(control As Control, onMethod As String, args As EventArgs)
        OnUi(Sub() control.GetType().GetMethod(onMethod, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public, Nothing, {args.GetType()}, Nothing).Invoke(control, {args}))
    End Sub

    Public Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each child As Control In parent.Controls
            Yield child
            For Each grandChild In AllControls(child)
                Yield grandChild
            Next
        Next
    End Function

    ''' <summary>
    ''' Closes the window and answers Yes, so the program releases its resources and ends; a box a
    ''' failed test left open is answered first, and a program that does not end is made to.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Ended Then Return
        Try
            AnswerAll()
            Post(Sub() MainWindow.Close())
            Answer(DialogResult.Yes, 10)
        Catch
        End Try
        If _ended.Wait(TimeSpan.FromSeconds(30)) Then Return
        Try
            OnUi(Sub() Application.Exit())
        Catch
        End Try
        _ended.Wait(TimeSpan.FromSeconds(30))
    End Sub
End Class
