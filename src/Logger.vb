' Appends UTF-8 text lines to one file, Scrivi with a timestamp prefix and ScriviRiga without.
' Both serialize writes on this instance's lock object and silently drop any I/O error, so logging
' never interrupts the caller.
Imports System.Text
Imports System.IO

Public Class Logger
    Public strPath As String
    Public oLock As New Object()

    Public Sub New(strFilePath As String)
        strPath = strFilePath
    End Sub

    Overridable Sub ScriviRiga(strMsg As String)

        ' Scrittura su file di testo 
        SyncLock oLock
            Try
                File.AppendAllText(strPath, strMsg & Environment.NewLine, Encoding.UTF8)
            Catch
            End Try
        End SyncLock

    End Sub

    Overridable Sub Scrivi(strMsg As String)

        ' Scrittura su file di testo 
        SyncLock oLock
            Try
                File.AppendAllText(strPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "  " + strMsg & Environment.NewLine, Encoding.UTF8)
            Catch
            End Try
        End SyncLock

    End Sub

End Class
