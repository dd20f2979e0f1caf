' Stand-in di notepad.exe per SytaVan (stubs/Notepad): non e' il Blocco note di Windows. Mostra in
' sola lettura il file passato come argomento; avvia.sh mette la sua cartella nel PATH.
Public Module Programma
    Public Sub Main(arrArg() As String)
        Dim strPath As String = String.Join(" ", arrArg).Trim(""""c)
        Dim oForm As New Form With {.Text = IO.Path.GetFileName(strPath) & " - Blocco note", .Size = New Size(800, 600)}
        Dim oTxt As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
                                      .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 9)}
        oTxt.Text = IO.File.ReadAllText(strPath, Text.Encoding.Default)
        oForm.Controls.Add(oTxt)
        Application.Run(oForm)
    End Sub
End Module
