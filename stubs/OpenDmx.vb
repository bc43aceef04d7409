' Stand-in for the OpenDmx driver of the DMX interface. It prints the DMX universe to standard
' output each time it changes, naming the channels that are not zero.
Imports System.Threading

Public Module OpenDmx
    Dim lastSent() As Byte
    Dim lineLock As New Object

    Public Sub Initialize()
        Console.WriteLine("DMX open")
    End Sub

    Public Sub Init_All()
        lastSent = Nothing
    End Sub

    Public Sub Set_DMX(ByRef index As Int32, ByVal buffer() As Byte)
        SyncLock lineLock
            If lastSent Is Nothing OrElse Not buffer.SequenceEqual(lastSent) Then
                lastSent = CType(buffer.Clone(), Byte())
                Dim text As String = "DMX"
                For channel As Int32 = 0 To buffer.Length - 1
                    If buffer(channel) > 0 Then text = text & " " & (index + channel) & "=" & buffer(channel)
                Next
                Console.WriteLine(text)
            End If
        End SyncLock
        ' Sending one universe of 512 channels at 250 kbaud takes about 23 ms, and the driver's
        ' write waits for it.
        Thread.Sleep(23)
    End Sub

    Public Sub Done_All()
        Console.WriteLine("DMX closed")
    End Sub
End Module
