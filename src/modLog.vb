Imports System.IO
Imports System.Threading

Module modLog

    ''' <summary>
    ''' Must be set through SetLogFolderPath before WriteLog. Otherwise the path handling throws,
    ''' the exception is swallowed, and the line is not written.
    ''' </summary>
    Private m_sLogFolderPath As String
    Private m_sIdentifier As String

    Public Sub SetProcessIdentifier(ByVal sProcessId As String)
        m_sIdentifier = sProcessId
    End Sub

    Public Function sGetProcessId()
        Return m_sIdentifier
    End Function

    Public Sub SetLogFolderPath(ByVal sLogFolderPath As String)
        m_sLogFolderPath = sLogFolderPath
    End Sub

    ''' <summary>
    ''' Scrive un messaggio nel file di log e se gli si comunca anche che è un errore allora si dovrà avvisavare l'utente.
    ''' </summary>
    ''' <param name="sStrToWrite">Valore da scrivere nel file di log</param>
    ''' <param name="bError">Si comunca che il valore è un errore così verrà visualizzato un messaggio al Client</param>
    Public Sub WriteLog(ByVal sStrToWrite As String, ByVal bError As Boolean)

        Try

            Dim sw As StreamWriter
            Dim sPath As String = m_sLogFolderPath
            If Not sPath.Substring(sPath.Length - 1).Equals("/") And Not sPath.Contains("LogGDPR.txt") Then
                sPath += "/"
            End If
            ' Both a folder and a full path to LogGDPR.txt are accepted. "C:/log" becomes
            ' "C:/log/LogGDPR.txt".
            If Not sPath.Contains("LogGDPR.txt") Then
                sPath += "LogGDPR.txt"
            End If

            sw = OpenFileLog(sPath)
            If Not IsNothing(sw) Then
                Try
                    ' Line format is "[dd/MM/yyyyTHH:mm:ss][process id] : message".
                    sw.WriteLine("[" + Format(Now, "dd/MM/yyyyTHH:mm:ss") + "]" + "[" & m_sIdentifier & "]" + " : " + sStrToWrite)
                Finally
                    sw.Close()
                End Try
            End If

        Catch ex As Exception
        End Try

        ' This runs outside the Try, so the alert appears even when the log write failed.
        If bError Then
            ShowMessage(sStrToWrite, "ATTENZIONE ERRORE!", MessageType.RedAlert, False)
        End If

    End Sub

    ''' <summary>
    ''' Retries up to 10 times with 200 ms between tries, so about 2 seconds in total, while another
    ''' writer holds the file. After that it returns Nothing and the line is dropped. The True
    ''' argument opens the file in append mode.
    ''' </summary>
    Private Function OpenFileLog(ByVal sPath As String, Optional ByVal iTry As Integer = 0) As StreamWriter

        If iTry >= 10 Then
            Return Nothing
        End If

        Try
            Return New StreamWriter(sPath, True)
        Catch ex As IO.IOException
            Thread.Sleep(200)
            iTry += 1
            Return OpenFileLog(sPath, iTry)
        End Try

    End Function

End Module
