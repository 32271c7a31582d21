' Deletes files from one folder, keeping any file last written today. A caller sets the folder
' path and either an extension list or the AllFiles switch, then calls bClearFolder. bClearFolder
' lists the candidate files and passes each one to bTryKillFile, which checks the date, deletes
' the file and retries on failure. The extension list is shared state: SetFilters rebuilds it,
' bAddFilter grows it, and it is read only when AllFiles is False. Errors are passed to WriteLog
' instead of being thrown.
Option Explicit On
Imports System.IO
Imports System.Data.SqlClient

<Microsoft.VisualBasic.ComClass("5dc8d386-24b0-40ad-a52f-00bd8678ada3", "86321565-4f28-41e9-a7ad-f34993554f48", "4d1dd3f5-e456-4d4f-85ca-e3c549d2ed0e")> _
Public Class clsFreeFolder

    Public Const ClassId As String = "5dc8d386-24b0-40ad-a52f-00bd8678ada3"
    Public Const InterfaceId As String = "86321565-4f28-41e9-a7ad-f34993554f48"
    Public Const EventsId As String = "4d1dd3f5-e456-4d4f-85ca-e3c549d2ed0e"

    '----- Variables
    Private m_sFolderPath As String
    ''' <summary>
    ''' Entries are compared with Path.GetExtension, so each needs the leading dot, such as ".txt",
    ''' and the comparison is case-sensitive.
    ''' </summary>
    Private m_lstFileFilter As New List(Of String)
    Private m_bAllFile As Boolean

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(sFolderPath As String, sFilesFilter As String, bAllFiles As Boolean)
        MyBase.New()
        m_sFolderPath = sFolderPath
        SetFilters(sFilesFilter)
        m_bAllFile = bAllFiles
    End Sub

    Public Property FolderPath As String
        Set(value As String)
            m_sFolderPath = value
        End Set
        Get
            Return m_sFolderPath
        End Get
    End Property
    ''' <summary>
    ''' A non-empty string replaces the whole list, and an empty string leaves the current filters
    ''' untouched. For example, ".txt|.log|.txt" yields two entries because bAddFilter skips the
    ''' repeat.
    ''' </summary>
    Public Sub SetFilters(ByVal sFilterList As String)
        If sFilterList.Length > 0 Then
            Dim sFilters() As String = Split(sFilterList, "|")
            m_lstFileFilter = New List(Of String)
            For i As Integer = 0 To sFilters.Count - 1
                bAddFilter(sFilters(i))
            Next

        End If
    End Sub

    Public ReadOnly Property FileFilterByIndex(ByVal iIndex As Integer) As String
        Get
            If iIndex <= m_lstFileFilter.Count - 1 Then
                Return m_lstFileFilter(iIndex)
            Else
                Return ""
            End If
        End Get
    End Property
    Public Function bAddFilter(sFilter As String) As Boolean
        If Not IsNothing(m_lstFileFilter) Then
            If Not m_lstFileFilter.Contains(sFilter) Then
                m_lstFileFilter.Add(sFilter)
                Return True
            End If
        End If
        Return False
    End Function
    Public Property AllFiles As Boolean
        Get
            Return m_bAllFile
        End Get
        Set(value As Boolean)
            m_bAllFile = value
        End Set
    End Property
    Public Function bClearFolder() As Boolean
        Dim lstFiles As New List(Of String)
        Try
            ' If listing fails, the error goes to the handler below, which logs it and returns
            ' False.
            If m_bAllFile = False Then
                ' This mode walks all subfolders. A file with no extension gets "" from
                ' GetExtension, so it matches only if an empty filter was added.
                lstFiles = Directory.GetFiles(m_sFolderPath, "*.*", searchOption:=SearchOption.AllDirectories).Where(Function(s) m_lstFileFilter.Contains(Path.GetExtension(s))).ToList
            Else
                ' This mode takes only the top-level folder, so files inside subfolders are left
                ' alone.
                lstFiles = Directory.GetFiles(m_sFolderPath).ToList

            End If

            ' A file that cannot be deleted is only logged and the method still returns True, so
            ' False means the listing or the loop itself threw.
            For i As Integer = 0 To lstFiles.Count - 1
                If Not bTryKillFile(lstFiles(i)) Then
                    WriteLog("Impossibile eliminare il file " & Path.GetFileName(lstFiles(i)) & " --- Path:" & lstFiles(i), True)
                End If
            Next
        Catch ex As Exception
            WriteLog(ex.Message & "---" & ex.StackTrace, True)
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' DateValue drops the time, so only files last written before today are deleted. A file
    ''' written yesterday at 23:59 goes, while one written today at 00:01 stays and still counts as
    ''' success.
    ''' </summary>
    Private Function bTryKillFile(sFilePath As String, Optional iTry As Integer = 10)
        Try
            Dim dtLastWriteTime As Date = DateValue(File.GetLastWriteTime(sFilePath))
            Dim dtNow As Date = DateValue(Now())
            If dtLastWriteTime < dtNow Then
                File.Delete(sFilePath)

            End If
        Catch eX As Exception
            ' Each failure recurses with one fewer try and no pause, so the default of 10 allows
            ' eleven attempts in all.
            If iTry > 0 Then
                If Not bTryKillFile(sFilePath, iTry - 1) Then
                    Return False
                End If
            Else
                Return False


            End If
        End Try

        Return True
    End Function


End Class
