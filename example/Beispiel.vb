''' <summary>
''' Example host: a window that holds the Updater_COM control and fills its port list once.
''' </summary>
Public Module Beispiel

    Public Function ErstelleFenster() As Form
        Dim updater As New Updater_COM With {.Dock = DockStyle.Fill}
        Dim fenster As New Form With {.Text = "KSQ Firmware Update", .ClientSize = updater.Size}
        fenster.Controls.Add(updater)
        updater.FuelleComPorts()
        Return fenster
    End Function

    Sub Main()
        Application.Run(ErstelleFenster())
    End Sub

End Module
