' Stand-in for the KSQ unit, a device this machine lacks: the unit's side of the protocol that
' Updater_COM.FirmwareUebertragen speaks, on the unit's end of the cable from cable.sh.
' Usage: mono KSQUnit.exe PORT FILE. Each completed update writes the received data to FILE.
Module KSQUnit

    Sub Main(args() As String)
        Dim port As New SerialPort(args(0), 9600, Parity.None, 8, StopBits.One)
        port.Open()
        port.DiscardInBuffer()
        Console.WriteLine($"KSQ-Unit an {args(0)} bereit")
        Do
            Handshake(port)
            Dim daten = EmpfangeBloecke(port)
            File.WriteAllBytes(args(1), daten.ToArray())
            Console.WriteLine($"{daten.Count} Bytes empfangen, geschrieben nach {args(1)}")
        Loop
    End Sub

    ''' <summary>
    ''' Answers the first "{" with "{", then waits for the program's confirming "{" and for the line
    ''' to go quiet (150 ms), and sends 21 (ready).
    ''' </summary>
    Private Sub Handshake(port As SerialPort)
        port.ReadTimeout = SerialPort.InfiniteTimeout
        Do Until port.ReadByte() = 123 : Loop
        port.Write("{")

        Dim bestaetigt = False
        port.ReadTimeout = 150
        Do
            Try
                If port.ReadByte() = 123 Then bestaetigt = True
            Catch ex As TimeoutException
                If bestaetigt Then Exit Do
            End Try
        Loop
        port.Write({21}, 0, 1)
    End Sub

    ''' <summary>
    ''' Reads blocks of 1, n, 255-n, 128 data bytes and their sum mod 256 until the end byte 4.
    ''' A valid block with the expected number is kept and answered with 6, any other with 21.
    ''' </summary>
    Private Function EmpfangeBloecke(port As SerialPort) As List(Of Byte)
        Dim daten As New List(Of Byte)
        Dim erwartet = 1
        Dim block(131) As Byte
        port.ReadTimeout = SerialPort.InfiniteTimeout

        Do
            block(0) = port.ReadByte()
            If block(0) = 4 Then Return daten

            Dim gelesen = 1
            While gelesen < 132
                gelesen += port.Read(block, gelesen, 132 - gelesen)
            End While

            Dim summe = 0
            For j = 3 To 130
                summe += block(j)
            Next

            If block(0) = 1 AndAlso block(1) = erwartet Mod 256 AndAlso block(2) = 255 - block(1) AndAlso block(131) = summe Mod 256 Then
                daten.AddRange(block.Skip(3).Take(128))
                erwartet += 1
                port.Write({6}, 0, 1)
            Else
                port.Write({21}, 0, 1)
            End If
        Loop
    End Function

End Module
