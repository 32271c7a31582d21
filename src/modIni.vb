Imports System.IO

Module modIni

    ''' <summary>
    ''' Maps each lock name to the FileStream that holds its .lck file open. The lock lasts as long
    ''' as that stream stays open, which is until bUnlockFunction closes it.
    ''' </summary>
    Private m_dicLock As New Dictionary(Of String, FileStream)
    Private m_dicTimer As New Dictionary(Of String, String)

    ''' <summary>
    ''' Blocca un istanza sull'archivio di configurazione con la possì sibilita di fare un lock temporizzato sino ad un numero massimo di tentativi, questa funzione deve essere chiamata solo nei programmi principali di menu
    ''' </summary>
    ''' <param name="sName">Nome del lock file senza estensione</param>
    ''' <param name="sPath">Path del lock file</param>
    ''' <param name="bTimer">Inidica se è temporizzato o meno</param>
    ''' <param name="lTimer">Quanti tentativi verrano fatti per ottenere il lock prima che venga generata un eccezione</param>
    ''' <returns>return false o true se il lock è attivo</returns>
    Public Function bLockFunction(ByVal sName As String, ByVal sPath As String, Optional ByVal bTimer As Boolean = False, Optional ByVal lTimer As Long = 0) As Object

        Dim oFile As FileStream = Nothing

        ' sPath must not be empty. "C:/dati" with sName "menu" becomes "C:/dati/menu.lck".
        If sPath.Substring(sPath.Length - 1) <> "/" Then
            sPath += "/"
        End If

        sPath += sName
        sPath += ".lck"

        ' A name this process already holds returns False without touching the file.
        If m_dicLock.ContainsKey(sName) Then
            If Not IsNothing(m_dicLock.Item(sName)) Then
                Return False
            Else
                m_dicLock.Remove(sName)
                m_dicTimer.Remove(sName)
            End If
        End If

        ' An IOException is the expected result when another process holds the file, so it is not
        ' logged. In every failure case oFile stays Nothing and the function returns False.
        Try

            If Not File.Exists(sPath) Then
                oFile = File.Create(sPath)
            Else
                ' FileShare.None makes the lock exclusive. File.Create above also opens with no
                ' sharing, so a new file is held the same way.
                oFile = File.Open(sPath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End If

        Catch ex As System.IO.IOException
        Catch ex As Exception
            WriteLog("Message : " + ex.Message + "---" + ex.StackTrace, True)
        End Try

        If IsNothing(oFile) Then
            Return False
        Else
            m_dicLock.Add(sName, oFile)

            If bTimer Then
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Sblocca il file .lck attivo
    ''' </summary>
    ''' <param name="sName">Nome del file .lck</param>
    ''' <returns>return true o false se non è riuscito</returns>
    Public Function bUnlockFunction(ByVal sName As String) As Boolean

        Dim oFile As FileStream = Nothing

        Try
            ' An unknown name throws KeyNotFoundException here and the function returns False. The
            ' .lck file is closed but not deleted.
            oFile = m_dicLock.Item(sName)
            oFile.Close()
            m_dicLock.Remove(sName)
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

End Module
