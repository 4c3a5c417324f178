Imports System.Windows.Forms

' Type words, rest the mouse on the box: the tooltip shows the text with misspelled words underlined.
Module Program

    Sub Main()
        Dim form As New Form With {.Text = "NHunspellToolTip example"}
        Dim textBox As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill}
        Dim toolTip As New NHunspellToolTip.NHunspellToolTip()
        AddHandler textBox.TextChanged, Sub() toolTip.SetToolTip(textBox, textBox.Text)
        form.Controls.Add(textBox)
        Application.Run(form)
    End Sub

End Module
