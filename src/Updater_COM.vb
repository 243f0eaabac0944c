' Sends a binary firmware image to a device over a serial port and shows progress in a WinForms
' form. The user picks a port from a combo box that FuelleComPorts fills. The start button then
' reads a .bin file, sets SerialPort1 to the chosen port at 9600 8N1, and runs FirmwareUebertragen
' on a worker thread through Task.Run. That function does a two-step handshake, sends the image in
' 128-byte framed packets that must each be acknowledged, and returns a result code that
' StarteUpdate turns into a bilingual message. The worker only writes the shared status field and
' the cancel flag is polled, so a one-second timer and RenderStatus bring the status text to the
' screen on the UI thread.
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Drawing
Imports System.Linq

Public Class Updater_COM

    ' Bus Kommunikation Port
    Friend WithEvents SerialPort1 As New SerialPort("COM1", 9600)
    ''' <summary>
    ''' True while a transfer runs; while it is set, the start button acts as a cancel button.
    ''' </summary>
    Private update_aktiv As Boolean = False
    ''' <summary>
    ''' Set on the UI thread and read by the worker's loops; each phase checks it and returns 99.
    ''' </summary>
    Private update_abbrechen As Boolean = False
    ''' <summary>
    ''' Counts packets answered with byte 6; reset at the start of each transfer.
    ''' </summary>
    Dim gutpakete As Integer
    ''' <summary>
    ''' Packet number wrapped to one byte; written into bytes 1 and 2 of each frame.
    ''' </summary>
    Dim hex_adresse As Byte

    ''' <summary>
    ''' Shared status text, written from both the UI thread and the worker; only RenderStatus draws
    ''' it.
    ''' </summary>
    Private aktuellerStatusText As String = "Bitte einen COM-Port auswählen." & vbCrLf & vbCrLf & "Please select a COM port."
    ''' <summary>
    ''' Starts as Nothing, so the first RenderStatus call always draws.
    ''' </summary>
    Private letzterAngezeigterText As String = Nothing
    ''' <summary>
    ''' Substrings that RenderStatus shows in bold red; matching is ordinal and case-sensitive, so
    ''' both spellings of the port term are listed.
    ''' </summary>
    Private ReadOnly hervorhebungen() As String = {"V_X_XX_4k.bin", "V_X_XX_1k.bin", "COM-Port", "COM port", "4-channel", "1-channel", "4 Kanal Gerät", "1-Kanal Gerät"}

    ''' <summary>
    ''' Runs only during a transfer, so text changes made by the worker appear within about a
    ''' second.
    ''' </summary>
    Private WithEvents StatusTimer As New System.Windows.Forms.Timer With {.Interval = 1000}

    Private Sub StatusTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles StatusTimer.Tick

        RenderStatus()

    End Sub

    Private Sub Updater_COM_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RenderStatus()

        ' Start stays disabled until a port is chosen in the combo box.
        B_Update_Starten.Enabled = False

    End Sub

    Private Sub CB_Com_Ports_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CB_Com_Ports.SelectedIndexChanged
        B_Update_Starten.Enabled = CB_Com_Ports.SelectedItem IsNot Nothing

        aktuellerStatusText = " ACHTUNG das Gerät das Upgedatet werden soll muss jetzt ausgeschaltet sein!" & vbCrLf &
                      "Starten Sie jetzt den Update und wählen Sie die aktuelle Firmwaredatei aus. Achtung! für einen 4 Kanal Gerät nutzen sie die Firmware mit V_X_XX_4k.bin für ein 1-Kanal Gerät die Firmware Version V_X_XX_1k.bin." & vbCrLf & vbCrLf &
                      "ATTENTION: the device to be updated must be switched off now !" & vbCrLf &
                      "Start the update now and select the current firmware file. " & vbCrLf &
                      "Note: for a 4-channel device use the firmware V_X_XX_4k.bin, for a 1-channel device the firmware version V_X_XX_1k.bin."

        RenderStatus()

    End Sub
    ''' <summary>
    ''' Replaces the combo items with the port names the system reports right now; clearing the
    ''' items also drops the current selection.
    ''' </summary>
    Public Sub FuelleComPorts()

        ' Update Combo box Items
        CB_Com_Ports.Items.Clear()

        ' ComboBox 
        Dim PortNamen() As String
        PortNamen = SerialPort.GetPortNames()

        For Each Port As String In PortNamen
            CB_Com_Ports.Items.Add(Port)
        Next

    End Sub
    ''' <summary>
    ''' Runs on a worker thread. It returns 3 on success, 99 on cancel, 100 if the "{" probe gets no
    ''' echo, 101 if the ready byte never comes and 102 after too many failed packets. Bytebinpakete
    ''' is the number of full 128-byte packets and Bytebinpakete_rest is the leftover byte count.
    ''' </summary>
    Private Function FirmwareUebertragen(port As SerialPort, bytebin() As Byte, Bytebinpakete As Integer, Bytebinpakete_rest As Integer) As Integer

        Dim selectcase As Integer
        ' Frame layout: byte 0 is a start byte of 1, byte 1 the address, byte 2 its complement,
        ' bytes 3–130 the data and byte 131 the checksum.
        Dim sende_array(131) As Byte

        Dim q As Byte

        'Variablen für IF LOOP Differenz + Übertrag
        Dim differenz As Integer
        Dim Uebertrag As Integer
        Dim checksumme As Byte

        Dim timeout As Integer
        Dim warteZaehler As Byte

        Dim bytesread As Integer
        Dim readvalue As Byte

        differenz = 0
        Uebertrag = 0

        selectcase = 0
        timeout = 0
        gutpakete = 0

        aktuellerStatusText = "Schalten Sie die KSQ-Unit jetzt an" & vbCrLf & vbCrLf & "Switch on the KSQ unit now"

        port.WriteTimeout = 2000


        ' Phase 1: send "{" about every 30 ms until the device answers with byte 123. After about
        ' 1000 tries, roughly 30 seconds, the result is 100.
        Do Until selectcase > 0
            port.Write("{")

            Thread.Sleep(30)

            bytesread = port.BytesToRead

            If bytesread > 0 Then
                readvalue = port.ReadByte ' Byte vom Gerät lesen
                ' Drops any further bytes so that old echoes cannot satisfy the next read.
                port.DiscardInBuffer()

                If readvalue = 123 Then
                    selectcase = 1
                    port.Write("{")
                End If
            End If

            If timeout > 1000 Then
                selectcase = 100

            End If

            ' This check comes after the timeout check, so a cancel in the same pass overrides the
            ' timeout code.
            If update_abbrechen = True Then
                selectcase = 99

            End If

            timeout = timeout + 1

        Loop

        If selectcase <> 1 Then
            Return selectcase
        End If

        timeout = 0

        ' Phase 2: poll every 100 ms for byte 21. Twenty empty polls, about 2 seconds, give code
        ' 101.
        Do Until selectcase > 1
            Thread.Sleep(100)

            bytesread = port.BytesToRead

            If bytesread > 0 Then
                readvalue = port.ReadByte ' Byte vom Gerät lesen
                port.DiscardInBuffer()

                If readvalue = 21 Then ' KSQ signalisiert das es bereit zum Update ist
                    selectcase = 2
                End If


            End If

            If timeout >= 20 Then
                selectcase = 101

            End If

            If update_abbrechen = True Then

                selectcase = 99

            End If

            timeout = timeout + 1

        Loop

        If selectcase <> 2 Then
            Return selectcase
        End If

        SetzeFortschrittSichtbar(True)
        timeout = 0
        port.WriteTimeout = 2000

        ' One more pass than there are full packets, and the last pass handles the remainder.
        ' Example: 300 bytes gives 2 packets and a rest of 44, so passes 1 and 2 send full data
        ' and pass 3 sends 44 bytes plus padding. With 256 bytes the rest is 0, and pass 3 ends
        ' with code 3 without sending.
        For i As Integer = 1 To Bytebinpakete + 1

            ' Each branch gives i Mod 256, and numbering starts at 1. Example: packet 255 becomes
            ' 255, packet 256 becomes 0 and packet 300 becomes 44.
            Select Case i
                Case 1 To 255
                    hex_adresse = i

                Case 256 To 511
                    hex_adresse = i - 256

                Case 512 To 767
                    hex_adresse = i - 512

                Case 768 To 1023
                    hex_adresse = i - 768

                Case Else
                    hex_adresse = i Mod 256

            End Select


            sende_array(0) = 1
            sende_array(1) = hex_adresse
            ' The complement lets the receiver check the address byte; for address 1 it is 254.
            sende_array(2) = 255 - hex_adresse

            q = 3

            If i < Bytebinpakete + 1 Then
                ' Example: pass 2 copies file bytes 128 through 255 into frame slots 3 through
                ' 130.
                For j As Integer = (i - 1) * 128 To ((i - 1) * 128) + 127
                    sende_array(q) = bytebin(j)
                    q = q + 1
                Next
            End If
            If i = Bytebinpakete + 1 Then
                If Bytebinpakete_rest = 0 Then
                    selectcase = 3
                    Exit For
                End If

                For j As Integer = (i - 1) * 128 To ((i - 1) * 128) + Bytebinpakete_rest - 1

                    sende_array(q) = bytebin(j)
                    q = q + 1

                Next

                ' Fills the frame from slot rest+3 to the end with 26. Example: rest 44 puts data
                ' in slots 3–46 and padding in 47–131, and slot 131 is then overwritten by the
                ' checksum.
                For j = Bytebinpakete_rest To 128
                    sende_array(j + 3) = 26
                Next

                selectcase = 3
            End If

            ' Checksumme berechnen
            checksumme = 0

            differenz = 0
            Uebertrag = 0

            ' The checksum is the sum of the 128 data bytes modulo 256. Each addend is at most
            ' 255, so the running sum stays below 512 and one subtraction is enough. Example: 200
            ' + 100 = 300, which becomes 44.
            For j As Integer = 3 To 130
                differenz = differenz + sende_array(j)
                If differenz > 255 Then
                    Uebertrag = differenz - &H100
                    differenz = Uebertrag
                End If

                checksumme = differenz

            Next

            sende_array(131) = checksumme

            port.Write(sende_array, 0, 132)

            bytesread = 0
            warteZaehler = 0

            ' Waits for a reply for at most 27 polls of 10 ms, about 270 ms.
            Do Until bytesread > 0


                Thread.Sleep(10)


                bytesread = port.BytesToRead

                If warteZaehler > 25 Then

                    Exit Do

                End If

                warteZaehler = warteZaehler + 1

            Loop

            If bytesread > 0 Then

                readvalue = port.ReadByte ' Byte vom Gerät lesen
                port.DiscardInBuffer()
            Else
                ' 99 stands for "no reply" here; any value other than 6 counts as a failure.
                readvalue = 99
            End If

            If readvalue = 6 Then
                gutpakete = gutpakete + 1
            Else
                ' Lowering the loop variable makes the For loop resend the same packet. The
                ' failure counter is never reset during the transfer, so 11 failures in total end
                ' it with code 102.
                i = i - 1
                timeout = timeout + 1
            End If

            If timeout > 10 Then
                selectcase = 102
                Exit For
            End If

            ' The bar maximum is Bytebinpakete + 1, to match the number of passes.
            AktualisiereFortschritt(0, Bytebinpakete + 1, i, $"{i}/{Bytebinpakete}")

            If update_abbrechen = True Then
                selectcase = 99
                Exit For
            End If

        Next

        If selectcase = 3 Then

            ' Overwrites byte 0 and sends only that byte, value 4, after the last packet.
            sende_array(0) = 4
            port.Write(sende_array, 0, 1)

        End If

        Return selectcase

    End Function
    ''' <summary>
    ''' Sets the status text on the calling thread, then moves the bar update to the UI thread. The
    ''' value is clamped into the range, because a resent packet can make i drop.
    ''' </summary>
    Private Sub AktualisiereFortschritt(minimum As Integer, maximum As Integer, wert As Integer, text As String)

        aktuellerStatusText = $"{text} ({wert}/{maximum})"
        If ProgressBar1.InvokeRequired Then
            ProgressBar1.Invoke(Sub() AktualisiereFortschritt(minimum, maximum, wert, text))
        Else
            ProgressBar1.Minimum = minimum
            ProgressBar1.Maximum = maximum
            ProgressBar1.Value = Math.Max(minimum, Math.Min(maximum, wert))
        End If

    End Sub

    Private Sub SetzeFortschrittSichtbar(sichtbar As Boolean)
        If ProgressBar1.InvokeRequired Then
            ProgressBar1.Invoke(Sub() SetzeFortschrittSichtbar(sichtbar))
        Else
            ProgressBar1.Visible = sichtbar
        End If
    End Sub

    ''' <summary>
    ''' Moves itself to the UI thread, then skips the redraw when the text has not changed since the
    ''' last one, so timer ticks do not rebuild the same text. It cuts the text at the earliest
    ''' highlight match each time. Example: "Please select a COM port." is drawn as "Please select a
    ''' " in normal style, "COM port" in bold red and "." in normal style.
    ''' </summary>
    Private Sub RenderStatus()

        If TextBox_Message.InvokeRequired Then
            TextBox_Message.Invoke(Sub() RenderStatus())
            Return
        End If

        If String.Equals(aktuellerStatusText, letzterAngezeigterText) Then
            Return
        End If

        letzterAngezeigterText = aktuellerStatusText

        TextBox_Message.Clear()

        Dim verbleibenderText = If(aktuellerStatusText, String.Empty)

        While verbleibenderText.Length > 0

            Dim kleinsterFund = -1
            Dim gefundenesWort As String = Nothing

            For Each wort In hervorhebungen

                Dim position = verbleibenderText.IndexOf(wort, StringComparison.Ordinal)

                If position >= 0 Then
                    ' Only a strictly smaller position replaces the current match, so on a tie the
                    ' entry listed first in the array wins.
                    If kleinsterFund = -1 OrElse position < kleinsterFund Then
                        kleinsterFund = position
                        gefundenesWort = wort
                    End If
                End If

            Next

            If kleinsterFund = -1 Then

                AppendFormatted(verbleibenderText, False, TextBox_Message.ForeColor)
                Return

            End If

            If kleinsterFund > 0 Then
                AppendFormatted(verbleibenderText.Substring(0, kleinsterFund), False, TextBox_Message.ForeColor)
            End If

            AppendFormatted(gefundenesWort, True, Color.Red)
            verbleibenderText = verbleibenderText.Substring(kleinsterFund + gefundenesWort.Length)

        End While

    End Sub

    ''' <summary>
    ''' Puts the caret at the end with no selection, so the font and color set here apply only to
    ''' the text being appended.
    ''' </summary>
    Private Sub AppendFormatted(text As String, fett As Boolean, farbe As Color)

        TextBox_Message.SelectionStart = TextBox_Message.TextLength
        TextBox_Message.SelectionLength = 0
        TextBox_Message.SelectionFont = New Font(TextBox_Message.Font, If(fett, FontStyle.Bold, FontStyle.Regular))
        TextBox_Message.SelectionColor = farbe
        TextBox_Message.AppendText(text)

    End Sub

    ''' <summary>
    ''' One button both starts and cancels. While a transfer runs, a click only sets the flag, and
    ''' the worker reacts at its next poll.
    ''' </summary>
    Private Async Sub B_Update_Starten_Click(sender As Object, e As EventArgs) Handles B_Update_Starten.Click
        If update_aktiv Then
            update_abbrechen = True
            Return
        End If

        Await StarteUpdate()

    End Sub

    Private Async Function StarteUpdate() As Task

        Dim selectedPort As String
        Dim startOrdner As String
        Dim FileNameData As String
        Dim rohdaten() As Byte
        Dim fileLength As Integer
        Dim ergebnis As Integer
        Dim meldung As String

        If CB_Com_Ports.SelectedItem Is Nothing Then

            MessageBox.Show("Kein COM-Port ausgewählt.")
            Return

        End If

        selectedPort = CB_Com_Ports.SelectedItem.ToString()

        startOrdner = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Raltedor_Data"
        OpenFileDialog1.Filter = "Firmware file |*.bin"
        OpenFileDialog1.Title = "Read Firmware file"
        OpenFileDialog1.InitialDirectory = startOrdner

        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        FileNameData = OpenFileDialog1.FileName
        rohdaten = File.ReadAllBytes(FileNameData)

        fileLength = rohdaten.Length

        ' Example: a 1000-byte file gives 7 full packets and 104 leftover bytes.
        Dim anzahlPakete = fileLength \ 128
        Dim restbytes = fileLength Mod 128

        ' The previous open state, port name and baud rate are saved so they can be restored after
        ' the transfer.
        Dim vorherGeoeffnet = SerialPort1.IsOpen
        Dim vorherigerPort = SerialPort1.PortName
        Dim vorherigeBaudrate = SerialPort1.BaudRate

        Try
            ' The port is closed first because SerialPort does not allow PortName to change while
            ' the port is open.
            If SerialPort1.IsOpen Then
                SerialPort1.Close()
            End If

            SerialPort1.PortName = selectedPort
            SerialPort1.BaudRate = 9600
            SerialPort1.DataBits = 8
            SerialPort1.Parity = Parity.None
            SerialPort1.StopBits = StopBits.One
            SerialPort1.Handshake = Handshake.None
            SerialPort1.Open()
        Catch ex As Exception
            ' On failure it returns before any flags or button text change, so the form stays
            ' ready to start.
            MessageBox.Show(New System.Diagnostics.StackTrace(ex, True).ToString & vbCrLf & "-/-" & ex.Message)
            Return
        End Try

        update_abbrechen = False
        update_aktiv = True
        B_Update_Starten.Text = "Abbrechen"
        ProgressBar1.Visible = False
        ProgressBar1.Minimum = 0
        ProgressBar1.Value = 0
        aktuellerStatusText = "Update wird gestartet..." & vbCrLf & "Starting update..."
        RenderStatus()
        StatusTimer.Start()

        Try
            ' Await brings execution back to the UI thread, so the code after it can use the
            ' controls directly.
            ergebnis = Await Task.Run(Function()
                                          Return FirmwareUebertragen(SerialPort1, rohdaten, anzahlPakete, restbytes)

                                      End Function)
        Catch ex As Exception
            MessageBox.Show(New System.Diagnostics.StackTrace(ex, True).ToString & vbCrLf & "-/-" & ex.Message)
            ' An exception from the worker is reported with code 102.
            ergebnis = 102 'Allgemeiner timeout Fehler

        End Try

        StatusTimer.Stop()

        ' Restores the saved port name and baud rate. The other settings are set to 8N1 whatever
        ' they were before, and errors during the restore are ignored.
        Try
            SerialPort1.Close()
            SerialPort1.PortName = vorherigerPort
            SerialPort1.BaudRate = vorherigeBaudrate
            SerialPort1.DataBits = 8
            SerialPort1.Parity = Parity.None
            SerialPort1.StopBits = StopBits.One
            SerialPort1.Handshake = Handshake.None

            If vorherGeoeffnet Then
                SerialPort1.Open()
            End If
        Catch
        End Try

        update_aktiv = False
        B_Update_Starten.Text = "Starten"
        ProgressBar1.Visible = False

        ' The codes match the ones returned by FirmwareUebertragen; any other value gives the
        ' general error message.
        Select Case ergebnis

            Case 3
                meldung = "Update erfolgreich abgeschlossen." & vbCrLf & "Update completed successfully."
            Case 99
                meldung = "Update durch Benutzer abgebrochen." & vbCrLf & "Update cancelled by user."
            Case 100
                meldung = "Update konnte nicht gestartet werden (keine Antwort vom Gerät)." & vbCrLf & "Update could not be started (no response from device)."
            Case 101
                meldung = "Update beim Start abgebrochen (keine Bestätigung vom Gerät)." & vbCrLf & "Update aborted at start (no confirmation from device)."
            Case 102
                meldung = "Update während der Übertragung abgebrochen (zu viele Fehler)." & vbCrLf & "Update aborted during transmission (too many errors)."
            Case Else
                meldung = "Allgemeiner Updatefehler." & vbCrLf & "General update error."
        End Select

        aktuellerStatusText = meldung
        RenderStatus()


    End Function

End Class
