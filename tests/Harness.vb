' Starts Canvas as Canvas.Main does, on a settings.cfg that the test writes beside the program,
' with standard input and output of the test's own, and reads what the program shows.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection

Public Class Harness
    Implements IDisposable

    ' Settings that every test starts from; a test's own lines come after them and win.
    Const Defaults As String = "# test settings
MonitorOutput=False
OutputWidth=240
OutputHeight=160
MidiInputA=36
MidiInputB=38
MidiInputC=42
MidiInputD=46
MidiAdvancementTrigger=49
DMXOutputA=10
DMXOutputB=11
DMXOutputC=12
DMXOutputD=13
Preheat=0.2
FontName=DejaVu Sans
GridSize=10
BrightnessThreshold=100
CircleSizeModifier=1
CirclesPerHit=3"

    Public ReadOnly Canvas As Canvas
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Output As New StringWriter
    ReadOnly keys As New Keyboard
    ReadOnly closer As New Timer With {.Interval = 50}
    ReadOnly workers As New List(Of Threading.Thread)

    Public Sub New(ByVal ParamArray settings() As String)
        File.WriteAllText(Beside("settings.cfg"), Defaults.Replace(vbLf, vbCrLf) & vbCrLf & String.Join(vbCrLf, settings))
        Console.SetIn(keys)
        Console.SetOut(Output)
        AddHandler closer.Tick, AddressOf CloseMessages
        closer.Start()
        Canvas = New Canvas
        Watch("buildGraphicsWorker")
        Watch("clearDMXWorker")
        Try
            Canvas.Show()
        Catch ex As ObjectDisposedException
            ' The program closed itself while loading.
        End Try
    End Sub

    ' Where the program looks for a file of that name: App_Path() and the name, which under the
    ' test runner, whose base folder has no closing separator, is a file name beside that folder.
    Public Shared Function Beside(ByVal name As String) As String
        Return AppDomain.CurrentDomain.BaseDirectory & name
    End Function

    ' Plays a note to the MIDI stand-in, as a line on standard input.
    Public Sub Play(ByVal note As Int32, ByVal velocity As Int32)
        keys.Lines.Add(note & " " & velocity)
    End Sub

    Public Sub Hit(ByVal note As Int32, Optional ByVal velocity As Int32 = 100)
        Canvas.RecieveMidi(0, 0, CByte(note), CByte(velocity), 0)
    End Sub

    Public Function Field(ByVal name As String) As Object
        Return GetType(Canvas).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Canvas)
    End Function

    ' A copy of one of the Canvas's bitmaps, taken under the lock that the render loop holds.
    Public Function Picture(ByVal name As String) As Bitmap
        Dim image As Bitmap = Field(name)
        SyncLock Field("builtImage")
            Return image.Clone()
        End SyncLock
    End Function

    ' Runs the window's messages until the condition holds or the seconds pass.
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Double = 5) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        Return True
    End Function

    ' The points of a picture whose colour is brighter than half, with alpha over black.
    Public Shared Function Lit(ByVal image As Bitmap) As List(Of Point)
        Dim points As New List(Of Point)
        For y As Int32 = 0 To image.Height - 1
            For x As Int32 = 0 To image.Width - 1
                Dim c As Color = image.GetPixel(x, y)
                If c.A > 128 AndAlso c.R + CInt(c.G) + c.B > 384 Then points.Add(New Point(x, y))
            Next
        Next
        Return points
    End Function

    Private Sub CloseMessages(ByVal sender As Object, ByVal e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If box.GetType().Name = "MessageBoxForm" Then
                Messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                box.Close()
            End If
        Next
    End Sub

    ' The render worker loops until the process ends, each worker on a thread of the pool, which
    ' Mono widens by one thread in half a second; the test notes their threads to end them with
    ' its Canvas.
    ' Mono's BackgroundWorker keeps its DoWork handlers in a field of that name.
    Private Sub Watch(ByVal name As String)
        Dim worker As Object = GetType(Canvas).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Canvas)
        Dim handlers As FieldInfo = GetType(ComponentModel.BackgroundWorker).GetField("DoWork", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim work As ComponentModel.DoWorkEventHandler = handlers.GetValue(worker)
        handlers.SetValue(worker, New ComponentModel.DoWorkEventHandler(Sub(sender, e)
                                                                            SyncLock workers
                                                                                workers.Add(Threading.Thread.CurrentThread)
                                                                            End SyncLock
                                                                            Try
                                                                                work(sender, e)
                                                                            Finally
                                                                                ' A worker that ends by itself goes back to the pool.
                                                                                SyncLock workers
                                                                                    workers.Remove(Threading.Thread.CurrentThread)
                                                                                End SyncLock
                                                                            End Try
                                                                        End Sub))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closer.Dispose()
        If Not Canvas.IsDisposed Then Canvas.Close()
        SyncLock workers
            workers.ForEach(Sub(worker) worker.Abort())
        End SyncLock
        keys.Lines.CompleteAdding()
    End Sub

    ' Standard input that the test feeds line by line; it ends when the test does.
    Private Class Keyboard
        Inherits TextReader
        Public ReadOnly Lines As New BlockingCollection(Of String)

        Public Overrides Function ReadLine() As String
            Dim line As String = Nothing
            Lines.TryTake(line, Threading.Timeout.Infinite)
            Return line
        End Function
    End Class
End Class
