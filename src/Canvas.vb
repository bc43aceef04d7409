' Turns drum hits into light and video. Each note-on from the MIDI input, the AutoFill timer or a
' mouse click sets a lane's DMX channel to full and feeds a frame that a background worker
' rebuilds at least 30 ms apart. RecieveMidi sets a per-lane flag and the full level under the dmx
' lock. clearDMXWorker then drops the channels back to the preheat level once a hit's 100 ms has
' passed. The render worker draws into builtImage under its lock and sends it to a DeckLink card,
' the window or both; midiHits is shared with RecieveMidi through that same lock. The show moves
' through three values of section: wait for the advancement trigger, show one word of the text
' file per hit, then fly circles that settle onto mergedImage at random points or at the bright
' points of the Layer images.
Imports CarlsMidiTools
Imports DeckLinkAPI
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Drawing.Imaging

Partial Public Class Canvas
#Region "Local Variables"
    Dim decklinkOutput As Boolean
    Dim monitorOutput As Boolean
    Dim outputWidth As Int32
    Dim outputHeight As Int32
    ''' <summary>
    ''' MIDI note numbers for lanes A to D. RecieveMidi compares an incoming note with them in
    ''' order, so if two lanes share a note only the first one responds.
    ''' </summary>
    Dim midiInputA As Int32
    Dim midiInputB As Int32
    Dim midiInputC As Int32
    Dim midiInputD As Int32
    ''' <summary>
    ''' Note that moves section 0 on; mouse buttons other than left also send it.
    ''' </summary>
    Dim midiAdvancementTrigger As Int32
    ''' <summary>
    ''' Indexes into dmx for lanes A to D, so each must be 0 to 511.
    ''' </summary>
    Dim dmxOutputA As Int32
    Dim dmxOutputB As Int32
    Dim dmxOutputC As Int32
    Dim dmxOutputD As Int32
    Dim preHeat As Double
    Dim useDemoMode As Boolean
    Dim useTextMode As Boolean
    Dim textFile As String
    Dim fontName As String
    ''' <summary>
    ''' Number of render frames for which section 1 ignores hits after a word advances;
    ''' buildGraphicsWorker counts it down.
    ''' </summary>
    Dim deadZoneTime As Int32
    Dim usePaintingMode As Boolean
    ''' <summary>
    ''' Spacing in pixels between sampled points in analyzeImage.
    ''' </summary>
    Dim gridSize As Int32
    ''' <summary>
    ''' A sampled pixel's mean RGB must exceed this for it to become a point.
    ''' </summary>
    Dim brightnessThreshold As Int32
    Dim circleSizeModifier As Double
    Dim circlesPerHit As Int32 = 10
    Dim autoBuild As Boolean
    Dim generateMouseHits As Boolean
    ''' <summary>
    ''' Device names listed by Instrument; Canvas_Load opens the one at index 1.
    ''' </summary>
    Dim insts As String() = Instrument.OutDeviceNames
    Public WithEvents Inst As Instrument = New Instrument
    ''' <summary>
    ''' Words of the text file, split on single spaces; section 1 shows one word per hit.
    ''' </summary>
    Dim buildText() As String
#End Region
#Region "Decklink Varables"
    ''' <summary>
    ''' Set by InitDecklinkOutput, which also takes the frame size from the chosen display mode.
    ''' </summary>
    Dim m_decklinkOutput As IDeckLinkOutput = Nothing
    Dim m_videoFrameGDI As IDeckLinkMutableVideoFrame = Nothing
    Dim m_frameWidth As Integer = 0
    Dim m_frameHeight As Integer = 0
#End Region
#Region "Global Variables"
    ''' <summary>
    ''' Circles still moving to their end point. RecieveMidi adds them, the render loop advances
    ''' them and cullCircles removes them, all under the builtImage lock.
    ''' </summary>
    Dim midiHits As New List(Of hitData)
    ''' <summary>
    ''' One point list per Layer line, in file order; imageIndex and currentLine are the cursor that
    ''' handleMidi advances through them.
    ''' </summary>
    Dim imagePoints As New List(Of List(Of imageData))
    Dim imageIndex As Int32
    ''' <summary>
    ''' Set by each hit so that clearDMXWorker holds full brightness through one 100 ms sleep.
    ''' </summary>
    Dim bWait As Boolean
    ''' <summary>
    ''' One DMX universe of 512 channels. The array is also the lock that guards bWait and the
    ''' channel levels.
    ''' </summary>
    Dim dmx(511) As Byte
    ''' <summary>
    ''' Frame drawn on each render pass, and also the lock object for midiHits. LoadSettings
    ''' replaces it when OutputWidth and OutputHeight are both positive.
    ''' </summary>
    Dim builtImage As New Bitmap(720, 486)
    Dim CurrentColor As Color = System.Drawing.Color.White
    Dim currentLine As Int32
    Dim RandomClass As New System.Random()
    ''' <summary>
    ''' Set by RecieveMidi for each lane and cleared by the render loop after it draws that lane's
    ''' flash.
    ''' </summary>
    Dim bHitA, bHitB, bHitC, bHitD As Boolean
    Dim gr As Graphics
    Dim bDeadZone As Boolean = False
    Dim DeadZoneReset As Int32
    ''' <summary>
    ''' 0 waits for the advancement trigger, 1 shows words and 2 draws circles. LoadSettings moves
    ''' it to 1 or 2 unless demo mode is on.
    ''' </summary>
    Dim section As Int32 = 0
    ''' <summary>
    ''' Index of the word on show. At -1 no word is shown yet, so the first hit shows word 0.
    ''' </summary>
    Dim textIndex As Int32 = -1
    ''' <summary>
    ''' Never cleared, so finished circles build up on it as the painting.
    ''' </summary>
    Dim mergedImage As New Bitmap(720, 486)
    Dim mergedGraphics As Graphics
#End Region

    ''' <summary>
    ''' WinForms needs a single-threaded apartment on the UI thread; My.Forms.Canvas is the form's
    ''' default instance.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(My.Forms.Canvas)
    End Sub

    ''' <summary>
    ''' The order matters here. Settings come first because they may replace the bitmaps, and the
    ''' Graphics objects below must wrap the final ones. The workers start last, after gr exists.
    ''' </summary>
    Private Sub Canvas_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'load deafult vars from config file
        LoadSettings()

        'attempt to open midi
        Try
            ' With fewer than two device names, insts(1) throws and the message below is shown;
            ' the show then runs without MIDI input.
            With Inst
                If Not .Engaged Then
                    .InputDeviceName = insts(1)
                    .InputChannel = 0
                    .Open()
                Else
                    .Close()
                End If
            End With
        Catch ex As Exception
            MsgBox("An error has occured with the midi input. Please ensure that a midi device is connected and functioning")
        End Try

        'initialize graphics
        gr = Graphics.FromImage(builtImage)
        mergedGraphics = Graphics.FromImage(mergedImage)

        'write initial DMX zero values
        Try
            ' Zeros are sent first so every channel starts dark before clearDMXWorker raises the
            ' lane channels to preheat.
            OpenDmx.Initialize()
            OpenDmx.Init_All()
            OpenDmx.Set_DMX(0, dmx)

        Catch ex As Exception
            MsgBox("DMX Output failed. Make sure the driver is properly installed")
        End Try

        'start background workers
        clearDMXWorker.RunWorkerAsync()
        buildGraphicsWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Reads key=value lines and skips blank lines and lines that start with #. Only the text
    ''' between the first and second = is taken as the value. A line with no = throws into the Catch
    ''' below, and unknown keys are ignored. A missing TextFile or Layer path, an unreadable file,
    ''' or paint mode without layers closes the form.
    ''' </summary>
    Private Sub LoadSettings()
        'gather variables from config file
        Dim lines() As String
        Try
            lines = My.Computer.FileSystem.ReadAllText(App_Path() & "settings.cfg").Split(vbNewLine)
            For Each Line As String In lines
                ' Any line feed left on a line after the split is removed before the line is
                ' parsed.
                Line = Line.Replace(vbLf, "")
                If Line.Length > 0 Then
                    If Not Line.StartsWith("#") Then
                        Dim key As String = Line.Split("=")(0)
                        Dim value As String = Line.Split("=")(1)
                        Select Case key
                            Case "DecklinkOutput"
                                decklinkOutput = CBool(value)
                            Case "MonitorOutput"
                                monitorOutput = CBool(value)
                            Case "OutputWidth"
                                outputWidth = CInt(value)
                                ' Both bitmaps are rebuilt only once both sizes are known, so the
                                ' two keys can come in either order.
                                If outputWidth > 0 And outputHeight > 0 Then
                                    builtImage = New Bitmap(outputWidth, outputHeight)
                                    mergedImage = New Bitmap(outputWidth, outputHeight)
                                End If
                            Case "OutputHeight"
                                outputHeight = CInt(value)
                                If outputWidth > 0 And outputHeight > 0 Then
                                    builtImage = New Bitmap(outputWidth, outputHeight)
                                    mergedImage = New Bitmap(outputWidth, outputHeight)
                                End If
                            Case "MidiInputA"
                                midiInputA = CInt(value)
                            Case "MidiInputB"
                                midiInputB = CInt(value)
                            Case "MidiInputC"
                                midiInputC = CInt(value)
                            Case "MidiInputD"
                                midiInputD = CInt(value)
                            Case "MidiAdvancementTrigger"
                                midiAdvancementTrigger = CInt(value)
                            Case "DMXOutputA"
                                dmxOutputA = CInt(value)
                            Case "DMXOutputB"
                                dmxOutputB = CInt(value)
                            Case "DMXOutputC"
                                dmxOutputC = CInt(value)
                            Case "DMXOutputD"
                                dmxOutputD = CInt(value)
                            Case "Preheat"
                                preHeat = CDbl(value)
                            Case "UseDemoMode"
                                useDemoMode = CBool(value)
                            Case "UseTextMode"
                                useTextMode = CBool(value)
                            Case "TextFile"
                                ' A value with no backslash is taken as a file name in the program
                                ' folder.
                                If Not value.Contains("\") Then value = App_Path() & value
                                textFile = value
                                If My.Computer.FileSystem.FileExists(textFile) Then
                                    ' Consecutive spaces give empty words, and each of these still
                                    ' takes one hit.
                                    buildText = My.Computer.FileSystem.ReadAllText(textFile).Split(" ")
                                Else
                                    MsgBox("Text file " & value & " does not exist")
                                    Dispose()
                                End If
                            Case "FontName"
                                fontName = value
                            Case "DeadZoneTime"
                                deadZoneTime = CInt(value)
                            Case "UsePaintingMode"
                                usePaintingMode = CBool(value)
                            Case "GridSize"
                                gridSize = CInt(value)
                            Case "BrightnessThreshold"
                                brightnessThreshold = CInt(value)
                            Case "CircleSizeModifier"
                                circleSizeModifier = CDbl(value)
                            Case "CirclesPerHit"
                                circlesPerHit = CInt(value)
                            Case "Layer"
                                If Not value.Contains("\") Then value = App_Path() & value
                                If My.Computer.FileSystem.FileExists(value) Then
                                    ' Each Layer line appends one layer, so layers are painted in
                                    ' the order they are listed.
                                    imagePoints.Add(analyzeImage(New Bitmap(value)))
                                Else
                                    MsgBox("Image layer " & value & " does not exist")
                                    Dispose()
                                End If
                            Case "AutoBuild"
                                autoBuild = CBool(value)
                            Case "GenerateMouseHits"
                                generateMouseHits = CBool(value)
                        End Select
                    End If
                End If
            Next
            ' Demo mode leaves section at 0, waiting for the advancement trigger.
            If Not useDemoMode Then
                If Not useTextMode Then section = 2 Else section = 1
            End If
            ' AutoFill then feeds random hits through RecieveMidi.
            If autoBuild Then AutoFill.Enabled = True
        Catch ex As Exception
            MsgBox("Settings.cfg file is missing or corrupt.")
            Dispose()
        End Try
        ' Paint mode takes every circle's end point from the layers, so it needs at least one
        ' layer.
        If usePaintingMode Then
            If imagePoints.Count = 0 Then
                MsgBox("Valid image layers required with paint mode enabled")
                Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Used as a prefix that file names are appended to directly.
    ''' </summary>
    Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory()
    End Function

    ''' <summary>
    ''' Handles a note-on from the instrument, AutoFill or the mouse; velocity 0 is ignored. It
    ''' lights the lane's DMX channel and then acts by section. In section 0 only the trigger note
    ''' advances the show. In section 1 any hit outside the dead zone shows the next word. In
    ''' section 2 each lane note spawns circlesPerHit circles through handleMidi.
    ''' </summary>
    Sub RecieveMidi(ByRef Channel As Byte, ByRef Status As Byte, ByRef midiNote As Byte, ByRef midiValue As Byte, ByRef Data3 As Byte) Handles Inst.Receive
        If midiValue > 0 Then
            SyncLock dmx
                ' Set for any note, even one that matches no lane, so the preheat reset waits
                ' anyway.
                bWait = True
                Select Case midiNote
                    Case midiInputA
                        bHitA = True
                        dmx(dmxOutputA) = 255
                    Case midiInputB
                        bHitB = True
                        dmx(dmxOutputB) = 255
                    Case midiInputC
                        bHitC = True
                        dmx(dmxOutputC) = 255
                    Case midiInputD
                        bHitD = True
                        dmx(dmxOutputD) = 255
                End Select
            End SyncLock
            OpenDmx.Set_DMX(0, dmx)
            If section = 0 Then
                If midiNote = midiAdvancementTrigger Then
                    If useTextMode Then section = 1 Else section = 2
                    ' The trigger starts the dead zone, so a hit that comes with it shows no word.
                    bDeadZone = True
                    DeadZoneReset = deadZoneTime
                End If
            ElseIf section = 1 Then
                If Not bDeadZone Then
                    ' Goes from -1 to 0 on the first hit. After the last word, textIndex equals
                    ' the word count and the show moves on to circles.
                    textIndex = textIndex + 1
                    bDeadZone = True
                    DeadZoneReset = deadZoneTime
                    If textIndex > buildText.Length - 1 Then section = section + 1
                End If
            Else
                Dim thisHit As hitData
                ' born holds DateTime ticks, which are 100 ns units.
                thisHit.born = DateTime.Now.Ticks
                thisHit.note = midiNote
                ' The product is stored in a Byte, so it must stay between 0 and 255. Velocity 100
                ' with a modifier of 1.5 gives 150, which is later drawn as a circle about 30
                ' pixels wide.
                thisHit.strength = midiValue * circleSizeModifier
                ' In paint mode handleMidi replaces this colour with the sampled pixel's colour.
                thisHit.color = CurrentColor
                ' Each hit makes CirclesPerHit circles.
                For i = 1 To circlesPerHit
                    ' A note that matches no lane never reaches handleMidi, so rect stays empty
                    ' and the test below drops the circle.
                    Select Case midiNote
                        Case midiInputA
                            thisHit.channel = 1
                            thisHit = handleMidi(thisHit)
                        Case midiInputB
                            thisHit.channel = 2
                            thisHit = handleMidi(thisHit)
                        Case midiInputC
                            thisHit.channel = 3
                            thisHit = handleMidi(thisHit)
                        Case midiInputD
                            thisHit.channel = 4
                            thisHit = handleMidi(thisHit)
                    End Select
                    ' Only hits whose rect.X ends up positive are kept. The render loop walks
                    ' and culls midiHits under the builtImage lock.
                    SyncLock builtImage
                        If thisHit.rect.X > 0 Then midiHits.Add(thisHit)
                    End SyncLock
                Next
            End If
        End If
    End Sub

    Private Sub Canvas_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Errors while closing are ignored, so disposal always finishes.
        Try
            OpenDmx.Done_All()
            clearDMXWorker.CancelAsync()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Draws the latest frame scaled to the window. The lock stops the render worker from drawing
    ''' into builtImage at the same time, and the worker's Invalidate calls trigger the repaints.
    ''' </summary>
    Private Sub Canvas_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If monitorOutput Then
            SyncLock builtImage
                e.Graphics.DrawImage(builtImage, 0, 0, ClientSize.Width, ClientSize.Height)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Returns the lane channels to the preheat level whenever no hit is pending. A hit therefore
    ''' shows as full brightness for about 100 ms and then falls back.
    ''' </summary>
    Private Sub clearDMXWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles clearDMXWorker.DoWork
        Do
            Try
                ' The sleep happens once per hit, and the flag is cleared before it so that a hit
                ' during it gets a sleep of its own. Otherwise the loop rewrites preheat levels
                ' without pausing.
                If bWait Then
                    bWait = False
                    Thread.Sleep(100)
                End If
                ' RecieveMidi sets bWait and full brightness under the same lock, so a hit after
                ' the check above is not overwritten.
                SyncLock dmx
                    If Not bWait Then
                        ' 255 times preHeat, so 0.2 gives 51. A preHeat above 1 overflows the
                        ' Byte, and the Catch then skips that pass.
                        dmx(dmxOutputA) = CByte(255 * preHeat)
                        dmx(dmxOutputB) = CByte(255 * preHeat)
                        dmx(dmxOutputC) = CByte(255 * preHeat)
                        dmx(dmxOutputD) = CByte(255 * preHeat)
                    End If
                End SyncLock
                OpenDmx.Set_DMX(0, dmx)
            Catch
            End Try
            ' Canvas_Disposed cancels the worker when it closes the DMX output.
        Loop Until clearDMXWorker.CancellationPending
    End Sub

    ''' <summary>
    ''' Render loop. It sets up DeckLink if that is enabled. Then, at least every 30 ms, it counts
    ''' down the dead zone, clears builtImage to transparent, draws the exit hint for the first 100
    ''' frames, draws one frame of flash circles for each lane hit and then the section's content.
    ''' Last it pushes the frame to the card and the window. An error skips only the rest of that
    ''' frame.
    ''' </summary>
    Private Sub buildGraphicsWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles buildGraphicsWorker.DoWork
        ' Frames left to show the hint, at least 3 seconds at 30 ms each.
        Dim count As Int32 = 100
        If decklinkOutput Then
            Try
                Dim deckLinkIterator As New CDeckLinkIterator
                Dim tmpDevice As IDeckLink = Nothing
                ' Only the first device the iterator returns is used.
                deckLinkIterator.Next(tmpDevice)
                InitDecklinkOutput(tmpDevice)
            Catch
                ' Without a card there is no output to update each frame.
                decklinkOutput = False
                MsgBox("An error has occured with your decklink card, please ensure it's properly installed")
            End Try
        End If
        ' Centred, unwrapped text, used both to measure and to draw.
        Dim centeredString As New StringFormat
        centeredString.Alignment = StringAlignment.Center
        centeredString.LineAlignment = StringAlignment.Center
        centeredString.FormatFlags = StringFormatFlags.NoWrap
        Do
            Try
                ' With deadZoneTime 20 the flag clears on the 21st frame, at least 630 ms after
                ' the hit.
                If bDeadZone Then
                    If DeadZoneReset > 0 Then
                        DeadZoneReset = DeadZoneReset - 1
                    Else
                        bDeadZone = False
                    End If
                End If
                Thread.Sleep(30)
                SyncLock builtImage
                    gr.Clear(Color.Transparent)
                    gr.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    gr.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                    If count > 0 Then
                        count = count - 1
                        Using hintFont As New Font("Arial", 30)
                            gr.DrawString("Press Alt + F4 to end", hintFont, Brushes.White, New Rectangle(0, 0, builtImage.Width, builtImage.Height), centeredString)
                        End Using
                    End If
                    ' Lane A's flash starts at x 0, and each later lane starts a quarter of the
                    ' width further right.
                    If bHitA Then
                        AddHitCircles(0)
                        bHitA = False
                    End If
                    If bHitB Then
                        AddHitCircles(builtImage.Width * 0.25)
                        bHitB = False
                    End If
                    If bHitC Then
                        AddHitCircles(builtImage.Width * 0.5)
                        bHitC = False
                    End If
                    If bHitD Then
                        AddHitCircles(builtImage.Width * 0.75)
                        bHitD = False
                    End If
                    Select Case section
                        Case 0
                        Case 1
                            If textIndex >= 0 Then
                                Dim textWidth As Int32 = 100000
                                Dim size As Int32 = 300
                                ' textWidth starts high to force at least one measurement. Size
                                ' drops by 10 after each measurement, so the word is drawn 10
                                ' above, at the last size measured, the largest that fits. A size
                                ' that reaches 0 makes Font throw, and that frame is skipped by
                                ' the Catch.
                                Do While textWidth >= builtImage.Width * 0.95
                                    Using measureFont As New Font(fontName, size)
                                        textWidth = gr.MeasureString(buildText(textIndex), measureFont, 10000, centeredString).Width
                                    End Using
                                    size = size - 10
                                Loop
                                Using wordFont As New Font(fontName, size + 10)
                                    If textIndex < buildText.Length Then gr.DrawString(buildText(textIndex), wordFont, Brushes.White, New Rectangle(0, 20, builtImage.Width, builtImage.Height), centeredString)
                                End Using
                            End If
                        Case 2
                            ' Finished circles are baked into mergedImage first, so the image
                            ' drawn next already includes them.
                            If midiHits.Count > 0 Then cullCircles()
                            gr.DrawImage(mergedImage, New Rectangle(0, 0, builtImage.Width, builtImage.Height))
                            For i = 0 To midiHits.Count - 1
                                Dim hit As hitData = midiHits(i)
                                ' The diameter is strength/5 plus up to 1 pixel while the circle
                                ' spawns; a strength of 150 gives 30 to 31 pixels.
                                Dim strength As New Size((hit.strength / 5) + (1 * (1 - hit.spawnProgress)), (hit.strength / 5) + (1 * (1 - hit.spawnProgress)))
                                ' With offset equal to -start*(1-p), the point drawn below is
                                ' p*end + (1-p)*start. For start (400,100) and end (100,300) at p
                                ' 0.5 that gives (250,200).
                                Dim offset As New Point(hit.spawnOffset.X * (1 - hit.spawnProgress), hit.spawnOffset.Y * (1 - hit.spawnProgress))
                                ' Half the size, subtracted so that the circle is centred on the
                                ' point.
                                Dim bodyOffset As New Point(strength.Width / 2, strength.Height / 2)
                                Dim c1 As Color = Color.White
                                Dim c2 As Color = hit.color
                                ' The colour goes from white at p 0 to the hit's colour at p 1.
                                ' Blue (0,0,255) at p 0.5 gives about (128,128,255).
                                Dim cR As Int32 = c2.R + ((c1.R - c2.R) * (1 - hit.spawnProgress))
                                Dim cG As Int32 = c2.G + ((c1.G - c2.G) * (1 - hit.spawnProgress))
                                Dim cB As Int32 = c2.B + ((c1.B - c2.B) * (1 - hit.spawnProgress))
                                Dim c As Color = Color.FromArgb(cR, cG, cB)
                                Using brush As New SolidBrush(c)
                                    gr.FillEllipse(brush, New Rectangle(New Point(hit.spawnProgress * hit.rect.Location.X, hit.spawnProgress * hit.rect.Location.Y) - offset - bodyOffset, strength))
                                End Using
                                ' Steps of 0.08 reach 0.96 after 12 frames, and p is then set to
                                ' exactly 1, which cullCircles tests for with =.
                                If hit.spawnProgress < 0.92 Then hit.spawnProgress = hit.spawnProgress + 0.08 Else hit.spawnProgress = 1
                                ' hitData is a structure, so the changed copy must be written back
                                ' into the list.
                                midiHits(i) = hit
                            Next
                    End Select
                End SyncLock
                ' Both outputs run after the lock is released; GDItoDecklink and Canvas_Paint each
                ' take it again.
                If decklinkOutput Then UpdateDecklinkOutput()
                If monitorOutput Then Invalidate()
            Catch
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Paints each circle that has reached p 1 onto mergedImage at its end point, at full size and
    ''' in its own colour, then removes those circles from midiHits. It runs under the builtImage
    ''' lock.
    ''' </summary>
    Private Sub cullCircles()
        mergedGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        For i = 0 To midiHits.Count - 1
            If midiHits(i).spawnProgress = 1 Then
                ' At p 1 the spawn term is 0, so the size is just strength/5.
                Dim strength As New Size((midiHits(i).strength / 5) + (1 * (1 - midiHits(i).spawnProgress)), (midiHits(i).strength / 5) + (1 * (1 - midiHits(i).spawnProgress)))
                Dim bodyOffset As New Point(strength.Width / 2, strength.Height / 2)
                Using brush As New SolidBrush(midiHits(i).color)
                    mergedGraphics.FillEllipse(brush, New Rectangle(New Point(midiHits(i).rect.Location.X, midiHits(i).rect.Location.Y) - bodyOffset, strength))
                End Using
            End If
        Next
        ' Removes from the end so the earlier indexes stay valid.
        For i = midiHits.Count - 1 To 0 Step -1
            If midiHits(i).spawnProgress = 1 Then midiHits.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Flashes a lane with a grid of white ellipses, 2 columns by 7 rows, starting at hitOffset.
    ''' Each ellipse is drawn with odds of 9 in 20, since Next(-10,10) gives -10 to 9. At 720 by 486
    ''' each cell is 90 by 81 and each ellipse is 80 by 71, with a 5 pixel margin. builtImage is
    ''' cleared on every frame, so a flash lasts one frame.
    ''' </summary>
    Private Sub AddHitCircles(ByVal hitOffset As Int32)
        Dim drawPoint As Rectangle
        drawPoint.Width = (builtImage.Width / 8) - 10
        drawPoint.Height = (builtImage.Height / 6) - 10

        For column = 0 To 1 Step 1
            For row As Int32 = 0 To 6
                If RandomClass.Next(-10, 10) > 0 Then
                    drawPoint.X = hitOffset + (column * (builtImage.Width / 8)) + 5
                    drawPoint.Y = (row * builtImage.Height / 6) + 5
                    gr.FillEllipse(Brushes.White, drawPoint)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets up one circle: where it starts, where it ends and, in paint mode, its colour. In paint
    ''' mode each call uses the next point, and all lanes share that one cursor.
    ''' </summary>
    Private Function handleMidi(ByVal hit As hitData) As hitData
        ' The circle starts at a random point of its channel's lane, the quarter of the width
        ' that AddHitCircles flashes.
        Dim laneWidth As Int32 = builtImage.Width / 4
        ' At a width of 720 a lane is 180 wide, so channel 3 starts with an X from 360 to 539.
        Dim start As New Point((hit.channel - 1) * laneWidth + RandomClass.Next(laneWidth), RandomClass.Next(builtImage.Height))
        ' The render loop draws at spawnProgress * rect.Location - spawnOffset *
        ' (1 - spawnProgress), so the start is stored negated.
        hit.spawnOffset = New Point(-start.X, -start.Y)
        hit.spawnProgress = 0
        ' RecieveMidi hands the same hit back for each circle, so the last circle's end is cleared.
        hit.rect = Rectangle.Empty
        If Not usePaintingMode Then
            ' Next(Width) can give an X of 0, and RecieveMidi's X > 0 test drops such a circle.
            hit.rect.Location = New Point(RandomClass.Next(builtImage.Width), RandomClass.Next(builtImage.Height))
        Else
            ' Past a layer's last point the next layer begins.
            Do While imageIndex < imagePoints.Count AndAlso currentLine >= imagePoints(imageIndex).Count
                imageIndex = imageIndex + 1
                currentLine = 0
            Loop
            ' After the last layer the circle gets no end, so RecieveMidi drops it.
            If imageIndex < imagePoints.Count Then
                hit.rect.Location = imagePoints(imageIndex)(currentLine).location
                hit.color = imagePoints(imageIndex)(currentLine).clr
                currentLine = currentLine + 1
            End If
        End If
        Return hit
    End Function

    ''' <summary>
    ''' Keeps the location and colour of each sampled pixel that is brighter than
    ''' BrightnessThreshold; handleMidi later walks the list in this same order.
    ''' </summary>
    Private Function analyzeImage(ByVal image As Bitmap) As List(Of imageData)
        Dim points As New List(Of imageData)
        ' Samples the centre of each GridSize square, row by row from the top.
        For y As Int32 = gridSize \ 2 To image.Height - 1 Step gridSize
            For x As Int32 = gridSize \ 2 To image.Width - 1 Step gridSize
                Dim pixel As Color = image.GetPixel(x, y)
                ' Brightness is the mean of R, G and B. CInt keeps the Byte sum from overflowing.
                If (CInt(pixel.R) + pixel.G + pixel.B) / 3 > brightnessThreshold Then
                    ' Reached only above the threshold: a pixel of (200,100,0) averages 100 and
                    ' fails a threshold of 100.
                    Dim point As imageData
                    point.location = New Point(x, y)
                    point.clr = pixel
                    points.Add(point)
                End If
            Next
        Next
        Return points
    End Function

    ''' <summary>
    ''' One moving circle. spawnProgress runs from 0 at its start point to 1 at rect.Location,
    ''' spawnOffset holds the start point negated, and strength sets the size.
    ''' </summary>
    Private Structure hitData
        Public born As Double
        Public note As Byte
        Public strength As Byte
        Public color As Color
        Public channel As Byte
        Public rect As Rectangle
        Public offset As PointF
        Public spawnOffset As Point
        Public spawnProgress As Double
    End Structure

    ''' <summary>
    ''' A sampled layer point and its pixel colour.
    ''' </summary>
    Private Structure imageData
        Public location As Point
        Public clr As Color
    End Structure

    ''' <summary>
    ''' Steps through the display modes until one is named NTSC, takes its frame size and enables
    ''' video output in that mode. If no mode matches, the loop ends only by an exception, and the
    ''' render worker's Catch then turns DeckLink output off.
    ''' </summary>
    Public Sub InitDecklinkOutput(ByVal deckLink As IDeckLink)
        m_decklinkOutput = deckLink
        Dim displayModeIterator As IDeckLinkDisplayModeIterator = Nothing
        m_decklinkOutput.GetDisplayModeIterator(displayModeIterator)
        Dim displayMode As IDeckLinkDisplayMode = Nothing
        Dim displayModeName As String = ""

        While (displayModeName <> "NTSC")
            displayModeIterator.Next(displayMode)
            displayMode.GetName(displayModeName)
        End While
        m_frameWidth = displayMode.GetWidth()
        m_frameHeight = displayMode.GetHeight()
        m_decklinkOutput.EnableVideoOutput(displayMode.GetDisplayMode(), _BMDVideoOutputFlags.bmdVideoOutputFlagDefault)
    End Sub

    ''' <summary>
    ''' Makes a new BGRA frame on each call, at 4 bytes per pixel, fills it from builtImage and
    ''' shows it at once with the synchronous call. A failure drops only that frame.
    ''' </summary>
    Private Sub UpdateDecklinkOutput()
        Try
            m_videoFrameGDI = Nothing
            m_decklinkOutput.CreateVideoFrame(m_frameWidth, m_frameHeight, m_frameWidth * 4, _BMDPixelFormat.bmdFormat8BitBGRA, _BMDFrameFlags.bmdFrameFlagDefault, m_videoFrameGDI)
            GDItoDecklink(m_videoFrameGDI)
            m_decklinkOutput.DisplayVideoFrameSync(m_videoFrameGDI)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Draws builtImage, scaled to the frame size, into a pinned managed buffer, then copies that
    ''' buffer into the frame's memory.
    ''' </summary>
    Private Sub GDItoDecklink(ByVal theFrame As IDeckLinkVideoFrame)
        SyncLock builtImage
            Dim oWidth As Int32 = theFrame.GetWidth
            Dim oHeight As Int32 = theFrame.GetHeight
            Dim oRowbytes As Int32 = theFrame.GetRowBytes
            ' GDI+ 32bppPArgb is stored in memory as B, G, R, A, which matches bmdFormat8BitBGRA,
            ' so the bytes copy over unchanged. Premultiplied, its colour is the picture over
            ' black. Mono's GDI+ draws it straight into the pinned buffer, where it keeps
            ' 32bppArgb in a buffer of its own until the bitmap is locked.
            Dim framePixelFormat As Imaging.PixelFormat = Imaging.PixelFormat.Format32bppPArgb
            ' VB arrays are declared by their upper bound, so each one holds height times row
            ' bytes plus one. At 720 by 486 with 2880 row bytes that is 1,399,681.
            Dim localBytes(theFrame.GetHeight * theFrame.GetRowBytes) As Byte
            Dim tBytes(theFrame.GetHeight * theFrame.GetRowBytes) As Byte
            ' The buffer is pinned so the Bitmap below can wrap its address. Both handles must be
            ' freed before leaving, after the Bitmap and its Graphics are disposed.
            Dim handle As GCHandle = GCHandle.Alloc(localBytes, GCHandleType.Pinned)
            Dim bitsHandle As GCHandle = GCHandle.Alloc(tBytes, GCHandleType.Pinned)
            Dim ptrBitmap As IntPtr = handle.AddrOfPinnedObject()
            Dim ptrBits As IntPtr = bitsHandle.AddrOfPinnedObject()
            Dim frameBitmap As New Bitmap(oWidth, oHeight, oRowbytes, framePixelFormat, ptrBitmap)
            Dim frameGraphics As Graphics = Graphics.FromImage(frameBitmap)
            frameGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            frameGraphics.DrawImage(builtImage, New Rectangle(0, 0, oWidth, oHeight))
            ' GetBytes replaces ptrBits with the address of the frame's own buffer, so the copy
            ' below writes into the frame; tBytes only sets the byte count.
            theFrame.GetBytes(ptrBits)
            ' Length - 1 is exactly height times row bytes, the size of the frame.
            Marshal.Copy(localBytes, 0, ptrBits, tBytes.Length - 1)
            frameGraphics.Dispose()
            frameBitmap.Dispose()
            handle.Free()
            bitsHandle.Free()
        End SyncLock
    End Sub


    ''' <summary>
    ''' Plays a random lane at velocity 50 to 126 through the same path as a MIDI note. It sends
    ''' only lane notes, so section 0 advances only if the trigger note is one of them.
    ''' </summary>
    Private Sub AutoFill_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AutoFill.Tick
        Dim v As Int32 = RandomClass.Next(50, 127)
        Select Case RandomClass.Next(0, 4)
            Case 0
                RecieveMidi(Nothing, Nothing, midiInputA, v, Nothing)
            Case 1
                RecieveMidi(Nothing, Nothing, midiInputB, v, Nothing)
            Case 2
                RecieveMidi(Nothing, Nothing, midiInputC, v, Nothing)
            Case 3
                RecieveMidi(Nothing, Nothing, midiInputD, v, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' With GenerateMouseHits on, a left click plays a random lane as AutoFill does. Any other
    ''' button sends the advancement trigger at velocity 127, which starts the show in section 0 and
    ''' shows the next word in section 1.
    ''' </summary>
    Private Sub Canvas_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If Not generateMouseHits Then Exit Sub
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim v As Int32 = RandomClass.Next(50, 127)
            Select Case RandomClass.Next(0, 4)
                Case 0
                    RecieveMidi(Nothing, Nothing, midiInputA, v, Nothing)
                Case 1
                    RecieveMidi(Nothing, Nothing, midiInputB, v, Nothing)
                Case 2
                    RecieveMidi(Nothing, Nothing, midiInputC, v, Nothing)
                Case 3
                    RecieveMidi(Nothing, Nothing, midiInputD, v, Nothing)
            End Select
        Else
            RecieveMidi(Nothing, Nothing, midiAdvancementTrigger, 127, Nothing)
        End If
    End Sub
End Class
