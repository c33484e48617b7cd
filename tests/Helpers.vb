Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' One UI thread with a running message loop for every test, so the windows' Async handlers
''' continue on it as they do in the program.
''' </summary>
Friend Module Ui
    Private ReadOnly _context As SynchronizationContext = StartUiThread()

    Private Function StartUiThread() As SynchronizationContext
        Dim ready As New ManualResetEventSlim()
        Dim ctx As SynchronizationContext = Nothing
        Dim t As New Thread(Sub()
                                ctx = New WindowsFormsSynchronizationContext()
                                SynchronizationContext.SetSynchronizationContext(ctx)
                                ready.Set()
                                Application.Run(New ApplicationContext())
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ready.Wait()
        Return ctx
    End Function

    ''' <summary>Runs body on the UI thread and waits for it to finish.</summary>
    Public Sub Run(body As Func(Of Task))
        Dim done As New TaskCompletionSource(Of Object)()
        _context.Post(Async Sub(state)
                          Try
                              Await body()
                              done.SetResult(Nothing)
                          Catch ex As Exception
                              done.SetException(ex)
                          End Try
                      End Sub, Nothing)
        If Not done.Task.Wait(TimeSpan.FromSeconds(120)) Then Throw New TimeoutException("The UI work did not finish.")
    End Sub

    ''' <summary>Lets the message loop run until the condition holds.</summary>
    Public Async Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Task
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > until Then Throw New TimeoutException("The condition did not hold in time.")
            Await Task.Delay(20)
        End While
    End Function

    Public Async Function Settle() As Task
        For i = 1 To 5
            Await Task.Delay(20)
        Next
    End Function
End Module

''' <summary>Private members of the windows, reached as their own code reaches them.</summary>
Friend Module Priv
    Private Const All As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    Private Function FindMethod(t As Type, name As String, args As Object()) As MethodInfo
        While t IsNot Nothing
            Dim m = t.GetMethods(All Or BindingFlags.DeclaredOnly).FirstOrDefault(
                Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length AndAlso
                    x.GetParameters().Zip(args, Function(p, a) a Is Nothing OrElse p.ParameterType.IsInstanceOfType(a)).All(Function(ok) ok))
            If m IsNot Nothing Then Return m
            t = t.BaseType
        End While
        Throw New MissingMethodException(name)
    End Function

    Public Function CallOn(target As Object, name As String, ParamArray args As Object()) As Object
        Dim t = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Try
            Return FindMethod(t, name, args).Invoke(If(TypeOf target Is Type, Nothing, target), args)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    Public Function CallAsync(target As Object, name As String, ParamArray args As Object()) As Task
        Return DirectCast(CallOn(target, name, args), Task)
    End Function

    Private Function FindField(t As Type, name As String) As FieldInfo
        While t IsNot Nothing
            ' A WithEvents field is kept under the name with a leading underscore.
            Dim f = If(t.GetField(name, All Or BindingFlags.DeclaredOnly), t.GetField("_" & name, All Or BindingFlags.DeclaredOnly))
            If f IsNot Nothing Then Return f
            t = t.BaseType
        End While
        Throw New MissingFieldException(name)
    End Function

    Public Function GetF(Of T)(target As Object, name As String) As T
        Return DirectCast(FindField(target.GetType(), name).GetValue(target), T)
    End Function

    Public Sub SetF(target As Object, name As String, value As Object)
        FindField(target.GetType(), name).SetValue(target, value)
    End Sub

    ''' <summary>Clicks a bar item as a user's click does.</summary>
    Public Sub Click(item As DevComponents.DotNetBar.BaseItem)
        CallOn(item, "RaiseClick")
    End Sub

    ''' <summary>Moves the mouse over the strip's item with the given text, presses and releases it.</summary>
    Public Function ClickStrip(strip As ToolStrip, text As String) As ToolStripItem
        Dim item = strip.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = text)
        Dim x = item.Bounds.X + item.Bounds.Width \ 2, y = item.Bounds.Y + item.Bounds.Height \ 2
        For Each handler In {"OnMouseMove", "OnMouseDown", "OnMouseUp"}
            CallOn(strip, handler, New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        Next
        Return item
    End Function
End Module

''' <summary>
''' A folder tree on disk: nested folders several deep, a folder holding files only, one holding
''' folders only, files of several extensions and an empty folder.
''' </summary>
Friend Class TestTree
    Implements IDisposable
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "da_" & Guid.NewGuid().ToString("N").Substring(0, 8))

    Public Sub New()
        Write("top.txt", 100)
        Write("Docs/a.txt", 3000)
        Write("Docs/b.pdf", 5000)
        Write("Docs/readme", 700)
        Write("Media/Photos/p1.jpg", 40000)
        Write("Media/Photos/2024/p2.jpg", 60000)
        Write("Media/Video/v.mp4", 90000)
        Write("Deep/L1/L2/L3/deep.bin", 2048)
        Directory.CreateDirectory(P("Empty"))
    End Sub

    Public Function P(relative As String) As String
        Return Path.Combine(Root, relative.Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    Public Sub Write(relative As String, size As Integer)
        Directory.CreateDirectory(Path.GetDirectoryName(P(relative)))
        File.WriteAllBytes(P(relative), New Byte(size - 1) {})
    End Sub

    ''' <summary>Bytes of all files at and below a folder, read from disk.</summary>
    Public Shared Function TrueSize(folder As String) As Long
        Return New DirectoryInfo(folder).GetFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub
End Class
