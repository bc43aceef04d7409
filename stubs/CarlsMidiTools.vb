' Stand-in for the CarlsMidiTools MIDI library and its input device. Its input is standard input,
' one message a line: "note velocity", such as "36 100".
Imports System.Threading

Namespace CarlsMidiTools
    Public Class Instrument
        Public Event Receive(ByRef Channel As Byte, ByRef Status As Byte, ByRef Data1 As Byte, ByRef Data2 As Byte, ByRef Data3 As Byte)
        Public InputDeviceName As String
        Public InputChannel As Int32
        Dim reader As Thread

        Public Shared ReadOnly Property OutDeviceNames As String()
            Get
                Return {"Stand-in MIDI out", "Standard input"}
            End Get
        End Property

        Public ReadOnly Property Engaged As Boolean
            Get
                Return reader IsNot Nothing
            End Get
        End Property

        Public Sub Open()
            reader = New Thread(AddressOf ReadInput)
            ' A background thread, so a read waiting on standard input does not keep the program
            ' alive after its window closes.
            reader.IsBackground = True
            reader.Start()
        End Sub

        Public Sub Close()
            reader = Nothing
        End Sub

        Private Sub ReadInput()
            Dim line As String = Console.ReadLine()
            Dim note, velocity As Byte
            Do While line IsNot Nothing And Engaged
                Dim fields() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                ' A line that is not two numbers of 0..255 is no message, as noise on the wire.
                If fields.Length = 2 AndAlso Byte.TryParse(fields(0), note) AndAlso Byte.TryParse(fields(1), velocity) Then
                    ' A note-on message: status 0x90 plus the channel, then note and velocity.
                    Dim channel As Byte = CByte(InputChannel)
                    Dim status As Byte = CByte(&H90 + InputChannel)
                    RaiseEvent Receive(channel, status, note, velocity, 0)
                End If
                line = Console.ReadLine()
            Loop
        End Sub
    End Class
End Namespace
