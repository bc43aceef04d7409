' One test a job of shared/JOBS.md, each through Canvas as Canvas.Main starts it.
Imports System.IO
Imports System.Drawing.Text
Imports System.Threading

''' <summary>
''' Each test builds a Harness, which writes settings.cfg from its defaults plus the test's lines
''' and shows the Canvas. Disposing the Harness closes the Canvas and ends its workers, so every
''' check must stay inside the Using.
''' </summary>
Public Class CanvasTests

    <Fact>
    Public Sub CorruptSettingsShowTheirMessageAndClose()
        ' The harness's 50 ms timer closes each message box while it is open and notes its text.
        ' By the time the constructor has caught the Canvas closing itself, Messages holds the
        ' boxes in the order they appeared.
        Using h As New Harness("a line without an equals sign")
            Assert.Equal({"Settings.cfg file is missing or corrupt."}, h.Messages)
            Assert.True(h.Canvas.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub MissingFilesShowTheirMessagesAndClose()
        ' The expected paths are built with Beside, the base folder and the name joined without a
        ' separator, because that is how the program forms them.
        Using h As New Harness("UsePaintingMode=True", "TextFile=none.txt", "Layer=none.png")
            Assert.Equal({"Text file " & Harness.Beside("none.txt") & " does not exist",
                          "Image layer " & Harness.Beside("none.png") & " does not exist",
                          "Valid image layers required with paint mode enabled"}, h.Messages)
            Assert.True(h.Canvas.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub NotesLightTheirLaneForATenthOfASecondThenPreheatUntilClosed()
        Using h As New Harness()
            ' The array is read once and then polled. The test relies on the Canvas writing into
            ' this same array, so SpinUntil sees the worker's later changes.
            Dim dmx() As Byte = h.Field("dmx")
            h.Play(36, 0)
            h.Play(38, 90)
            Assert.True(SpinWait.SpinUntil(Function() dmx(11) = 255, 5000))
            Dim litAt As DateTime = DateTime.Now
            ' A note with no velocity is no hit.
            Assert.NotEqual(255, dmx(10))
            ' With Preheat=0.2 the lane falls back to 0.2 × 255 = 51, not to 0.
            Assert.True(SpinWait.SpinUntil(Function() dmx(11) = 51, 5000))
            Assert.InRange((DateTime.Now - litAt).TotalMilliseconds, 90, 1000)
            h.Canvas.Close()
            ' The lights start dark, and closing closes the output.
            Dim lines() As String = h.Output.ToString().Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Contains("DMX", lines)
            Assert.Contains("DMX closed", lines)
        End Using
    End Sub

    <Fact>
    Public Sub TheHintShowsFirstThenAHitFlashesItsLaneForOneFrame()
        Using h As New Harness("UseDemoMode=True")
            Assert.True(h.WaitFor(Function() Harness.Lit(h.Picture("builtImage")).Count > 0))
            ' The hint goes after 100 frames of 30 ms or more.
            Assert.True(h.WaitFor(Function() Harness.Lit(h.Picture("builtImage")).Count = 0, 20))
            h.Hit(42)
            Assert.True(SpinWait.SpinUntil(Function() Not h.Field("bHitC"), 5000))
            Dim flash As List(Of Point) = Harness.Lit(h.Picture("builtImage"))
            Assert.NotEmpty(flash)
            Assert.All(flash, Sub(p) Assert.InRange(p.X, 120, 179))
            Assert.True(h.WaitFor(Function() Harness.Lit(h.Picture("builtImage")).Count = 0))
        End Using
    End Sub

    <Fact>
    Public Sub DemoModeOnlyFlashesUntilTheTriggerStartsTheDeadZone()
        File.WriteAllText(Harness.Beside("words.txt"), "one two")
        Using h As New Harness("UseDemoMode=True", "UseTextMode=True", "TextFile=words.txt", "DeadZoneTime=3")
            ' In demo mode this hit only flashes a lane: section stays 0 and no circles are made.
            ' The hit on 49, the MidiAdvancementTrigger, then lets the next hit move to section 1
            ' with no word shown yet.
            h.Hit(36)
            Assert.Equal(0, h.Field("section"))
            Assert.Equal(0, h.Field("midiHits").Count)
            h.Hit(49)
            h.Hit(36)
            Assert.Equal(1, h.Field("section"))
            Assert.Equal(-1, h.Field("textIndex"))
        End Using
    End Sub

    <Fact>
    Public Sub TextModeShowsAWordAHitAtTheLargestSizeThatFitsThenCircles()
        File.WriteAllText(Harness.Beside("words.txt"), "I am")
        Using h As New Harness("UseTextMode=True", "TextFile=words.txt", "DeadZoneTime=3", "OutputWidth=400", "OutputHeight=486")
            h.Hit(36)
            h.Hit(38)
            Assert.Equal(0, h.Field("textIndex"))
            ' "I" fits at 300, the first size measured, so it is drawn at 300.
            Dim expected As New Bitmap(400, 486)
            Using g As Graphics = Graphics.FromImage(expected)
                g.TextRenderingHint = TextRenderingHint.AntiAlias
                Dim centred As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap}
                g.DrawString("I", New Font("DejaVu Sans", 300), Brushes.White, New Rectangle(0, 20, 400, 486), centred)
            End Using
            Dim top As Int32 = Harness.Lit(expected).Min(Function(p) p.Y)
            ' DefaultIfEmpty makes an empty picture give Point(0, 0), so Min does not throw and
            ' the check simply keeps waiting.
            Assert.True(h.WaitFor(Function() Math.Abs(Harness.Lit(h.Picture("builtImage")).DefaultIfEmpty().Min(Function(p) p.Y) - top) <= 2))
            Assert.True(h.WaitFor(Function() Not h.Field("bDeadZone")))
            h.Hit(36)
            Assert.Equal(1, h.Field("textIndex"))
            Assert.True(h.WaitFor(Function() Not h.Field("bDeadZone")))
            h.Hit(36)
            Assert.Equal(2, h.Field("section"))
        End Using
    End Sub

    <Fact>
    Public Sub CirclesFlyFromTheirLaneAndStayInThePicture()
        Using h As New Harness()
            ' Note 46 is lane D, x from 180 to 239. A negated spawnOffset.X of each circle lies
            ' there, and CirclesPerHit=3 allows one to three circles.
            h.Hit(46)
            ' The field is held as Object and bound late, so Count is read again on each call and
            ' follows the live list.
            Dim hits As Object = h.Field("midiHits")
            Assert.InRange(CInt(hits.Count), 1, 3)
            For i As Int32 = 0 To hits.Count - 1
                Assert.InRange(CInt(-hits(i).spawnOffset.X), 180, 239)
            Next
            ' Once every circle has flown out, the merged picture must keep some lit marks.
            Assert.True(h.WaitFor(Function() hits.Count = 0))
            Assert.NotEmpty(Harness.Lit(h.Picture("mergedImage")))
        End Using
    End Sub

    <Fact>
    Public Sub PaintingPaintsEachLayersBrightPointsInTheirColoursThenStops()
        ' Grid 10 samples the centres (5, 5), (15, 5), ... of each 10 pixel square.
        Dim first As New Bitmap(40, 20)
        first.SetPixel(5, 5, Color.FromArgb(255, 200, 0))
        first.SetPixel(15, 5, Color.FromArgb(100, 100, 100))
        first.SetPixel(25, 15, Color.FromArgb(0, 200, 255))
        first.Save(Harness.Beside("first.png"))
        Dim second As New Bitmap(40, 20)
        second.SetPixel(35, 5, Color.FromArgb(200, 200, 200))
        second.Save(Harness.Beside("second.png"))
        ' Velocity 40 is given on every hit. Three sampled points pass the threshold across both
        ' layers: (5, 5), (25, 15) and (35, 5). The first hit's two circles and the second hit's
        ' one use them all, so the third hit adds none.
        Using h As New Harness("UsePaintingMode=True", "CirclesPerHit=2", "Layer=first.png", "Layer=second.png")
            Dim hits As Object = h.Field("midiHits")
            h.Hit(36, 40)
            Assert.Equal(2, hits.Count)
            h.Hit(38, 40)
            Assert.Equal(3, hits.Count)
            h.Hit(42, 40)
            Assert.Equal(3, hits.Count)
            Assert.True(h.WaitFor(Function() hits.Count = 0))
            Dim painted As Bitmap = h.Picture("mergedImage")
            Assert.Equal(Color.FromArgb(255, 200, 0).ToArgb(), painted.GetPixel(5, 5).ToArgb())
            Assert.Equal(Color.FromArgb(0, 200, 255).ToArgb(), painted.GetPixel(25, 15).ToArgb())
            Assert.Equal(Color.FromArgb(200, 200, 200).ToArgb(), painted.GetPixel(35, 5).ToArgb())
            ' A point no brighter than BrightnessThreshold is not painted.
            Assert.Equal(0, painted.GetPixel(15, 5).A)
        End Using
    End Sub

    <Fact>
    Public Sub AutoBuildMakesHitsByItself()
        Using h As New Harness("AutoBuild=True")
            Assert.True(h.WaitFor(Function() Harness.Lit(h.Picture("mergedImage")).Count > 0))
        End Using
    End Sub

    <Fact>
    Public Sub MouseClicksMakeHitsOnlyWhenGenerateMouseHitsIsOn()
        For Each setting As Boolean In {False, True}
            Using h As New Harness("GenerateMouseHits=" & setting)
                ' OnMouseDown is protected, so it is invoked through reflection with a left click
                ' at (5, 5). Each setting gets its own Harness.
                GetType(Form).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(h.Canvas, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                Assert.Equal(setting, h.Field("midiHits").Count > 0)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub TheWindowShowsTheBuiltPicture()
        ' A test's lines come after the defaults and win, so this MonitorOutput=True overrides the
        ' default False.
        Using h As New Harness("MonitorOutput=True")
            Dim window As New Bitmap(h.Canvas.Width, h.Canvas.Height)
            ' WaitFor pumps the window's messages between tries, which lets the form paint before
            ' DrawToBitmap copies it.
            Assert.True(h.WaitFor(Function()
                                      h.Canvas.DrawToBitmap(window, New Rectangle(Point.Empty, window.Size))
                                      Return Harness.Lit(window).Count > 0
                                  End Function))
        End Using
    End Sub

    <Fact>
    Public Sub TheDeckLinkCardGetsTheBuiltPicture()
        ' The file is deleted first so that one left by an earlier run cannot pass the wait.
        File.Delete("decklink.png")
        Using h As New Harness("DecklinkOutput=True", "OutputWidth=720", "OutputHeight=486")
            Assert.True(h.WaitFor(Function() File.Exists("decklink.png")))
            Dim built As Bitmap = h.Picture("builtImage")
            Dim frame As Bitmap = Nothing
            Assert.True(h.WaitFor(Function()
                                      Try
                                          ' A copy, so a file still being written fails here.
                                          frame = New Bitmap(New Bitmap(New MemoryStream(File.ReadAllBytes("decklink.png"))))
                                      Catch ex As ArgumentException
                                      End Try
                                      Return frame IsNot Nothing
                                  End Function))
            ' The hint stands still for its first 100 frames, so both hold it.
            Assert.Equal(Harness.Lit(built), Harness.Lit(frame))
            Assert.NotEmpty(Harness.Lit(frame))
        End Using
    End Sub
End Class
