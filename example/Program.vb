' The library's example: a form hosting two buttons. Clicking Play prints a line and toggles Stop.
Module Program
    Sub Main()
        Dim play As New iTunesButton.Button With {.ButtonText = "Play"}
        Dim [stop] As New iTunesButton.Button With {.ButtonText = "Stop"}
        AddHandler play.Click, Sub()
                                   Console.WriteLine("Play clicked")
                                   [stop].Enabled = Not [stop].Enabled
                               End Sub
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        panel.Controls.AddRange({play, [stop]})
        Dim form As New Form With {.Text = "iTunesButton example", .ClientSize = New Size(300, 50)}
        form.Controls.Add(panel)
        Application.Run(form)
    End Sub
End Module
