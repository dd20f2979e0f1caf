' Startup sequence that picks a .cfg profile, reads its connection string, checks that the
' connection opens, then runs frmMain with that string and the profile's base name. A cancel or
' failure at any step ends Main, quietly or after an error box, before the main window appears.
Option Strict On

Imports System.Data.SqlClient
Imports System.Windows.Forms

Public NotInheritable Class Program

    Public Sub New()
    End Sub

    <STAThread>
    Public Shared Sub Main()

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' 1) Scelta file .cfg
        Dim strCfgFile As String = SceltaFileCfg()
        ' SceltaFileCfg returns an empty string only when the user cancels a dialog.
        If String.IsNullOrEmpty(strCfgFile) Then Return

        ' 2) Legge la connection string dal file .cfg 
        Dim oCfg As New CfgHelper()
        Dim strConnString As String

        ' A blank string is raised as an exception so it reaches the same error box as a failed
        ' Open.
        Try
            strConnString = oCfg.LeggiStringaConnessione(strCfgFile)
            If String.IsNullOrWhiteSpace(strConnString) Then
                Throw New InvalidOperationException("Stringa di connessione vuota nel file " & strCfgFile)
            End If

            ' Verifica connessione (apre e chiude)
            Using oCn As New SqlConnection(CfgHelper.PulisciConnString(strConnString))
                ' The open test uses the string after CfgHelper.PulisciConnString, while frmMain
                ' receives strConnString as read.
                oCn.Open()
            End Using

        Catch ex As Exception
            MessageBox.Show("Impossibile aprire la connessione definita in:" & vbCrLf &
                            strCfgFile & vbCrLf & vbCrLf &
                            ex.Message, "LanteVo",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' For example, Ditta1.cfg gives Ditta1.
        Dim strNomeProfilo As String = IO.Path.GetFileNameWithoutExtension(strCfgFile)

        ' 3) Avvio della UI 
        Application.Run(New frmMain(strConnString, strNomeProfilo))

    End Sub

    Public Shared Function SceltaFileCfg() As String

        ' Percorso della cartella di installazione
        Dim strAppsPath As String = Application.StartupPath
        Dim arrCfgFile As String() = IO.Directory.GetFiles(strAppsPath, "*.cfg")

        ' GetFiles order is not guaranteed; sorting case-insensitively gives the chooser a stable
        ' alphabetical list.
        Array.Sort(arrCfgFile, StringComparer.OrdinalIgnoreCase)

        ' One profile is used without asking, several open frmScegliCfg, and none falls back to
        ' browsing from the drive root.
        If arrCfgFile.Length = 1 Then
            ' Unico file: uso direttamente quello
            Return arrCfgFile(0)

        ElseIf arrCfgFile.Length > 1 Then
            Using oFrmChooseCfg As New frmScegliCfg(arrCfgFile)
                If oFrmChooseCfg.ShowDialog() = DialogResult.OK Then
                    Return oFrmChooseCfg.FileScelto
                End If
            End Using
            Return ""

        Else
            Using oDlg As New OpenFileDialog()
                oDlg.Title = "Seleziona il file di configurazione (.cfg)"
                oDlg.Filter = "File di configurazione (*.cfg)|*.cfg|Tutti i file (*.*)|*.*"
                oDlg.InitialDirectory = "C:\"
                If oDlg.ShowDialog() = DialogResult.OK Then
                    Return oDlg.FileName
                End If
            End Using
            Return ""
        End If

    End Function

End Class
