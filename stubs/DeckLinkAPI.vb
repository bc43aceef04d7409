' Stand-in for the DeckLinkAPI interop of the DeckLink video card. It offers one card whose
' output writes each frame that it is given to decklink.png in the working folder, as the card
' would put it on air.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace DeckLinkAPI
    Public Enum _BMDDisplayMode
        bmdModePAL
        bmdModeNTSC
    End Enum

    Public Enum _BMDVideoOutputFlags
        bmdVideoOutputFlagDefault
    End Enum

    Public Enum _BMDPixelFormat
        bmdFormat8BitBGRA
    End Enum

    Public Enum _BMDFrameFlags
        bmdFrameFlagDefault
    End Enum

    Public Interface IDeckLink
    End Interface

    Public Interface IDeckLinkDisplayMode
        Sub GetName(ByRef name As String)
        Function GetWidth() As Int32
        Function GetHeight() As Int32
        Function GetDisplayMode() As _BMDDisplayMode
    End Interface

    Public Interface IDeckLinkDisplayModeIterator
        Sub [Next](ByRef displayMode As IDeckLinkDisplayMode)
    End Interface

    Public Interface IDeckLinkVideoFrame
        Function GetWidth() As Int32
        Function GetHeight() As Int32
        Function GetRowBytes() As Int32
        Sub GetBytes(ByRef buffer As IntPtr)
    End Interface

    Public Interface IDeckLinkMutableVideoFrame
        Inherits IDeckLinkVideoFrame
    End Interface

    Public Interface IDeckLinkOutput
        Sub GetDisplayModeIterator(ByRef iterator As IDeckLinkDisplayModeIterator)
        Sub EnableVideoOutput(ByVal displayMode As _BMDDisplayMode, ByVal flags As _BMDVideoOutputFlags)
        Sub CreateVideoFrame(ByVal width As Int32, ByVal height As Int32, ByVal rowBytes As Int32, ByVal pixelFormat As _BMDPixelFormat, ByVal flags As _BMDFrameFlags, ByRef frame As IDeckLinkMutableVideoFrame)
        Sub DisplayVideoFrameSync(ByVal frame As IDeckLinkVideoFrame)
    End Interface

    Public Class CDeckLinkIterator
        Public Sub [Next](ByRef deckLink As IDeckLink)
            ' This stub hands out a new Card on every call and never gives Nothing. The DeckLink
            ' SDK's iterator gives Nothing once there are no more cards.
            deckLink = New Card()
        End Sub
    End Class

    Friend Class Card
        Implements IDeckLink, IDeckLinkOutput

        Public Sub GetDisplayModeIterator(ByRef iterator As IDeckLinkDisplayModeIterator) Implements IDeckLinkOutput.GetDisplayModeIterator
            iterator = New DisplayModeIterator()
        End Sub

        ''' <summary>
        ''' In this stub the body is empty and ignores both arguments, so no display mode or flag
        ''' can fail here. The DeckLink card enables its output in the given mode.
        ''' </summary>
        Public Sub EnableVideoOutput(ByVal displayMode As _BMDDisplayMode, ByVal flags As _BMDVideoOutputFlags) Implements IDeckLinkOutput.EnableVideoOutput
        End Sub

        Public Sub CreateVideoFrame(ByVal width As Int32, ByVal height As Int32, ByVal rowBytes As Int32, ByVal pixelFormat As _BMDPixelFormat, ByVal flags As _BMDFrameFlags, ByRef frame As IDeckLinkMutableVideoFrame) Implements IDeckLinkOutput.CreateVideoFrame
            ' This stub ignores pixelFormat and flags and only allocates height × rowBytes bytes,
            ' unlike the DeckLink SDK, which builds the frame in the requested format.
            frame = New VideoFrame(width, height, rowBytes)
        End Sub

        Public Sub DisplayVideoFrameSync(ByVal frame As IDeckLinkVideoFrame) Implements IDeckLinkOutput.DisplayVideoFrameSync
            Dim bytes As IntPtr
            frame.GetBytes(bytes)
            ' The card puts the colour of 8-bit BGRA on air and passes over its alpha byte.
            For alpha As Int32 = 3 To frame.GetHeight() * frame.GetRowBytes() - 1 Step 4
                Marshal.WriteByte(bytes, alpha, 255)
            Next
            ' 8-bit BGRA in memory is GDI+'s 32bppArgb.
            Using picture As New Bitmap(frame.GetWidth(), frame.GetHeight(), frame.GetRowBytes(), PixelFormat.Format32bppArgb, bytes)
                picture.Save("decklink.png", ImageFormat.Png)
            End Using
        End Sub
    End Class

    Friend Class DisplayModeIterator
        Implements IDeckLinkDisplayModeIterator
        Dim modes() As DisplayMode = {New DisplayMode("PAL", 720, 576, _BMDDisplayMode.bmdModePAL), New DisplayMode("NTSC", 720, 486, _BMDDisplayMode.bmdModeNTSC)}
        Dim position As Int32

        Public Sub [Next](ByRef displayMode As IDeckLinkDisplayMode) Implements IDeckLinkDisplayModeIterator.Next
            ' In this stub a third call indexes past the two modes and throws, unlike the DeckLink
            ' SDK's iterator, which gives Nothing at the end.
            displayMode = modes(position)
            position = position + 1
        End Sub
    End Class

    Friend Class DisplayMode
        Implements IDeckLinkDisplayMode
        ReadOnly name As String
        ReadOnly width, height As Int32
        ReadOnly mode As _BMDDisplayMode

        Public Sub New(ByVal name As String, ByVal width As Int32, ByVal height As Int32, ByVal mode As _BMDDisplayMode)
            Me.name = name
            Me.width = width
            Me.height = height
            Me.mode = mode
        End Sub

        Public Sub GetName(ByRef name As String) Implements IDeckLinkDisplayMode.GetName
            name = Me.name
        End Sub

        Public Function GetWidth() As Int32 Implements IDeckLinkDisplayMode.GetWidth
            Return width
        End Function

        Public Function GetHeight() As Int32 Implements IDeckLinkDisplayMode.GetHeight
            Return height
        End Function

        Public Function GetDisplayMode() As _BMDDisplayMode Implements IDeckLinkDisplayMode.GetDisplayMode
            Return mode
        End Function
    End Class

    Friend Class VideoFrame
        Implements IDeckLinkMutableVideoFrame
        ReadOnly width, height, rowBytes As Int32
        ' The card's own frame memory, outside the managed heap.
        ReadOnly bytes As IntPtr

        Public Sub New(ByVal width As Int32, ByVal height As Int32, ByVal rowBytes As Int32)
            Me.width = width
            Me.height = height
            Me.rowBytes = rowBytes
            bytes = Marshal.AllocHGlobal(height * rowBytes)
        End Sub

        Protected Overrides Sub Finalize()
            Marshal.FreeHGlobal(bytes)
        End Sub

        Public Function GetWidth() As Int32 Implements IDeckLinkVideoFrame.GetWidth
            Return width
        End Function

        Public Function GetHeight() As Int32 Implements IDeckLinkVideoFrame.GetHeight
            Return height
        End Function

        Public Function GetRowBytes() As Int32 Implements IDeckLinkVideoFrame.GetRowBytes
            Return rowBytes
        End Function

        Public Sub GetBytes(ByRef buffer As IntPtr) Implements IDeckLinkVideoFrame.GetBytes
            buffer = bytes
        End Sub
    End Class
End Namespace
