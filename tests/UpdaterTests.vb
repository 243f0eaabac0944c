''' <summary>
''' Drives the example's window as a user does, with the virtual cable and the stand-in unit of
''' stubs/ (run under stubs/cable.sh). The tests share the cable, so they stay in one class and run
''' one at a time.
''' </summary>
Public Class UpdaterTests
    Implements IDisposable

    ''' <summary>
    ''' The window comes from the same function the example's Main uses, so each test instance gets
    ''' a fresh window whose port list is already filled.
    ''' </summary>
    Private ReadOnly fenster As Form = Beispiel.ErstelleFenster()
    ''' <summary>
    ''' The window's only control is the updater, added first, so it sits at index 0.
    ''' </summary>
    Private ReadOnly updater As Updater_COM = CType(fenster.Controls(0), Updater_COM)
    ''' <summary>
    ''' KSQ_PORT names the program's end of the virtual cable and KSQ_UNIT the unit's end; both come
    ''' from the environment the tests run in.
    ''' </summary>
    Private ReadOnly kabelPort As String = Environment.GetEnvironmentVariable("KSQ_PORT")
    Private ReadOnly unitPort As String = Environment.GetEnvironmentVariable("KSQ_UNIT")
    ''' <summary>
    ''' A Forms timer ticks on the UI thread, so it can press dialog buttons, but only while
    ''' messages are pumped: by a modal dialog's loop or by Application.DoEvents in Warte.
    ''' </summary>
    Private ReadOnly dialogTimer As New System.Windows.Forms.Timer With {.Interval = 200}
    ''' <summary>
    ''' Every dialog that has been answered is kept here, so none is answered twice, and the tests
    ''' count these dialogs.
    ''' </summary>
    Private ReadOnly dialoge As New HashSet(Of Form)

    Public Sub New()
        ' Showing and pumping once lets the window load and write its first message before any
        ' test reads the controls.
        fenster.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        dialogTimer.Dispose()
        fenster.Dispose()
    End Sub

    <Fact>
    Public Sub Angezeigt_FragtNachComPort()
        Assert.Contains("Bitte einen COM-Port auswählen.", updater.TextBox_Message.Text)
        Assert.Contains("Please select a COM port.", updater.TextBox_Message.Text)
        PruefeHervorgehoben("COM-Port", "COM port")
        Assert.False(updater.B_Update_Starten.Enabled)
    End Sub

    <Fact>
    Public Sub FuelleComPorts_ListetDasKabel()
        Assert.Contains(kabelPort, updater.CB_Com_Ports.Items.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub PortGewaehlt_ZeigtAnleitung()
        updater.CB_Com_Ports.SelectedItem = kabelPort
        Assert.True(updater.B_Update_Starten.Enabled)
        Assert.Contains("muss jetzt ausgeschaltet sein", updater.TextBox_Message.Text)
        PruefeHervorgehoben("V_X_XX_4k.bin", "V_X_XX_1k.bin", "4 Kanal Gerät", "1-Kanal Gerät", "4-channel", "1-channel")
    End Sub

    <Theory>
    <InlineData(300)>
    <InlineData(131072)>
    Public Sub Update_UnitErhaeltDieDatei(laenge As Integer)
        Dim firmware(laenge - 1) As Byte
        ' Seeding Random with the length gives each case the same firmware on every run.
        Call New Random(laenge).NextBytes(firmware)
        Dim ausgabe = Path.GetTempFileName()
        ' GetTempFileName creates the file, so deleting it means that any file found later was
        ' written by the unit.
        File.Delete(ausgabe)
        Dim unit = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KSQUnit.exe")}"" ""{unitPort}"" ""{ausgabe}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' The unit prints its first line only once its port is open, so the update cannot
            ' start before the unit listens.
            unit.StandardOutput.ReadLine()
            Starte(firmware)
            ' The timeout grows with size: 300 bytes gets 10 seconds and 131072 bytes gets 10 + 32
            ' = 42.
            WarteAufStatus("Update erfolgreich abgeschlossen.", 10 + laenge \ 4096)
            Assert.Equal("Starten", updater.B_Update_Starten.Text)
            Assert.False(updater.SerialPort1.IsOpen)
            ' The unit prints its second line after writing the file, so the file is complete when
            ' it is read below.
            unit.StandardOutput.ReadLine()

            ' The unit stores whole 128-byte blocks, and the last block is expected to be padded
            ' with byte 26. For 300 bytes, 300 mod 128 = 44, which gives 84 padding bytes and 384
            ' in all. For 131072 bytes, the outer Mod turns 128 into 0.
            Dim erwartet = firmware.Concat(Enumerable.Repeat(CByte(26), (128 - laenge Mod 128) Mod 128)).ToArray()
            Assert.Equal(erwartet, File.ReadAllBytes(ausgabe))
        Finally
            ' The unit loops forever waiting for the next handshake, so it is killed to free its
            ' port.
            unit.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Abbrechen_WaehrendAufDieUnitGewartetWird()
        Starte({1, 2, 3})
        ' No unit listens on the cable here, so the control stays in its waiting state until it is
        ' cancelled.
        WarteAufStatus("Schalten Sie die KSQ-Unit jetzt an", 5)
        Assert.Equal("Abbrechen", updater.B_Update_Starten.Text)
        updater.B_Update_Starten.PerformClick()
        WarteAufStatus("Update durch Benutzer abgebrochen.", 5)
    End Sub

    ''' <summary>
    ''' The test plays the unit: silent (100), echoing "{" without the ready byte (101), or ready but
    ''' never answering a block (102).
    ''' </summary>
    <Theory>
    <InlineData(0, "Update konnte nicht gestartet werden", 40)>
    <InlineData(1, "Update beim Start abgebrochen", 10)>
    <InlineData(2, "Update während der Übertragung abgebrochen", 10)>
    Public Sub Gegenstelle_Fehlerfall(antworten As Integer, meldung As String, sekunden As Integer)
        Using unit As New SerialPort(unitPort)
            unit.Open()
            unit.DiscardInBuffer()
            Starte(New Byte(999) {})
            ' With a count of 1 the test echoes the program's first "{". With 2 it also lets the
            ' line settle, drops the bytes sent meanwhile and sends the ready byte 21.
            If antworten > 0 Then
                unit.ReadByte()
                unit.Write("{")
            End If
            If antworten > 1 Then
                Thread.Sleep(300)
                unit.DiscardInBuffer()
                unit.Write({21}, 0, 1)
            End If
            WarteAufStatus(meldung, sekunden)
        End Using
        ' Only the file dialog opened, so the failure is shown in the text alone, without a
        ' message box.
        Assert.Equal(1, dialoge.Count)
    End Sub

    <Fact>
    Public Sub PortNichtZuOeffnen_MeldungUndNichtsGesendet()
        ' A port name that does not exist makes opening the port fail.
        updater.CB_Com_Ports.Items.Add("/dev/ttyUSB_fehlt")
        updater.CB_Com_Ports.SelectedItem = "/dev/ttyUSB_fehlt"
        Dim anleitung = updater.TextBox_Message.Text
        Starte({1, 2, 3}, "/dev/ttyUSB_fehlt")
        Warte(Function() dialoge.Count >= 2, 5)
        ' The second dialog is the one that reports the failure, and the instructions stay
        ' untouched.
        Assert.Equal(2, dialoge.Count)
        Assert.Equal(anleitung, updater.TextBox_Message.Text)
        Assert.Equal("Starten", updater.B_Update_Starten.Text)
    End Sub

    <Fact>
    Public Sub DateiauswahlAbgebrochen_NichtsPassiert()
        updater.CB_Com_Ports.SelectedItem = kabelPort
        Dim anleitung = updater.TextBox_Message.Text
        ' Cancelling the file dialog must leave the window as it was, with no port opened.
        BeantworteDialoge(annehmen:=False)
        updater.B_Update_Starten.PerformClick()
        Assert.Equal(1, dialoge.Count)
        Assert.Equal(anleitung, updater.TextBox_Message.Text)
        Assert.Equal("Starten", updater.B_Update_Starten.Text)
        Assert.False(updater.SerialPort1.IsOpen)
    End Sub

    ''' <summary>
    ''' Picks the port, presses Starten and chooses a .bin file holding firmware in the file dialog.
    ''' </summary>
    Private Sub Starte(firmware() As Byte, Optional port As String = Nothing)
        updater.CB_Com_Ports.SelectedItem = If(port, kabelPort)
        ' The file name follows the V_X_XX_4k.bin pattern that the instructions highlight.
        Dim datei = Path.Combine(Path.GetTempPath(), "V_1_00_4k.bin")
        File.WriteAllBytes(datei, firmware)
        updater.OpenFileDialog1.FileName = datei
        ' The control awaits its transfer; as under Application.Run, it must come back on this thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' This must be armed before the click, because the file dialog opens modally inside
        ' PerformClick and the click returns only after the dialog is answered.
        BeantworteDialoge(annehmen:=True)
        updater.B_Update_Starten.PerformClick()
    End Sub

    ''' <summary>
    ''' Accepts or cancels each dialog that opens over the window: the file dialog and message boxes.
    ''' </summary>
    Private Sub BeantworteDialoge(annehmen As Boolean)
        AddHandler dialogTimer.Tick,
            Sub()
                ' HashSet.Add returns False for forms already answered, which filters them out.
                ' ToList takes a snapshot before any click closes a form.
                For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot fenster AndAlso dialoge.Add(f)).ToList()
                    If annehmen Then dialog.AcceptButton.PerformClick() Else dialog.CancelButton.PerformClick()
                Next
            End Sub
        dialogTimer.Start()
    End Sub

    Private Sub WarteAufStatus(text As String, sekunden As Integer)
        Warte(Function() updater.TextBox_Message.Text.Contains(text), sekunden)
        ' Warte returns silently when time runs out, so this assert turns a timeout into a failure
        ' that shows the text.
        Assert.Contains(text, updater.TextBox_Message.Text)
    End Sub

    Private Sub Warte(bedingung As Func(Of Boolean), sekunden As Integer)
        Dim ende = Date.Now.AddSeconds(sekunden)
        ' Polling every 10 ms while pumping messages lets the timer ticks and the control's
        ' awaited continuations run on this thread.
        While Not bedingung() AndAlso Date.Now < ende
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    Private Sub PruefeHervorgehoben(ParamArray woerter() As String)
        For Each wort In woerter
            ' Find gives the start of the word's first occurrence, and selecting that run exposes
            ' its font and colour.
            updater.TextBox_Message.Select(updater.TextBox_Message.Find(wort), wort.Length)
            Assert.True(updater.TextBox_Message.SelectionFont.Bold, wort)
            Assert.Equal(Color.Red.ToArgb(), updater.TextBox_Message.SelectionColor.ToArgb())
        Next
    End Sub

End Class
