Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports Xunit.Abstractions
Imports Xunit.Sdk

' The library's modules hold their registrations for the whole run, so the tests run one at a time
' and their classes in the order of their collections' names.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCollectionOrderer("FenleTo.Tests.CollectionsByName", "FenleTo.Tests")>

Public Class CollectionsByName
    Implements ITestCollectionOrderer

    Public Function OrderTestCollections(collections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return collections.OrderBy(Function(c) c.DisplayName, StringComparer.Ordinal)
    End Function
End Class

''' <summary>
''' What a message window showed.
''' </summary>
Public Class SeenWindow
    Public Title As String
    Public Message As String
    Public Back As Color
End Class

Public Module Helpers

    Private Function OpenWindows() As List(Of Form)
        Do
            Try
                Return Application.OpenForms.Cast(Of Form).ToList()
            Catch ex As InvalidOperationException
                ' A message thread added or removed a window meanwhile.
            End Try
        Loop
    End Function

    Private Function Seen(frm As Form) As SeenWindow
        Return CType(frm.Invoke(Function() New SeenWindow With {.Title = frm.Text, .Message = frm.Controls(0).Text, .Back = frm.BackColor}), SeenWindow)
    End Function

    ''' <summary>
    ''' Waits up to 20 seconds for a window with this title, and returns it (Nothing if none came).
    ''' </summary>
    Public Function WaitForWindow(sTitle As String) As Form
        For i As Integer = 1 To 200
            For Each frm As Form In OpenWindows()
                Try
                    If Seen(frm).Title = sTitle Then Return frm
                Catch ex As Exception
                End Try
            Next
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Closes every message window, also those of threads that start late, until none has been
    ''' open for two seconds, and returns what they showed. Their threads would keep the runner
    ''' alive.
    ''' </summary>
    Public Function CloseMessageWindows() As List(Of SeenWindow)
        Dim lstSeen As New List(Of SeenWindow)
        Dim iQuiet As Integer = 0
        Do While iQuiet < 20
            Dim lstOpen As List(Of Form) = OpenWindows()
            iQuiet = If(lstOpen.Count = 0, iQuiet + 1, 0)
            For Each frm As Form In lstOpen
                Try
                    lstSeen.Add(Seen(frm))
                    frm.BeginInvoke(New MethodInvoker(AddressOf frm.Close))
                Catch ex As Exception
                    ' Not shown yet, or closing: tried again on the next round.
                End Try
            Next
            Thread.Sleep(100)
        Loop
        Return lstSeen
    End Function

    ''' <summary>
    ''' Runs a job, closes the message windows it opened, also when it fails, and checks that none of
    ''' them told of an error.
    ''' </summary>
    Public Sub RunJob(subJob As Action)
        Dim lstSeen As List(Of SeenWindow)
        Try
            subJob()
        Finally
            lstSeen = CloseMessageWindows()
        End Try
        Assert.DoesNotContain(lstSeen, Function(w) w.Title = "ATTENZIONE ERRORE!")
    End Sub

    ''' <summary>
    ''' Waits up to 30 seconds for fnDone to hold.
    ''' </summary>
    Public Sub WaitUntil(fnDone As Func(Of Boolean))
        For i As Integer = 1 To 300
            If fnDone() Then Return
            Thread.Sleep(100)
        Next
        Assert.True(fnDone(), "timed out")
    End Sub

    Public Function NewFolder() As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "fenleto-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>
    ''' Makes an SQLite database file from stubs/h2000.sql or stubs/terme.sql.
    ''' </summary>
    Public Function NewDatabase(sFolder As String, sFile As String, sSchema As String) As String
        Dim sPath As String = Path.Combine(sFolder, sFile)
        Execute(sPath, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sSchema)))
        Return sPath
    End Function

    ''' <summary>
    ''' Runs sSql with the values as parameters @p0, @p1 ... and returns the first value read.
    ''' </summary>
    Public Function Execute(sPath As String, sSql As String, ParamArray objValues() As Object) As Object
        Using conn As New SqliteConnection("Data Source=" & sPath), cmd As New SqliteCommand(sSql, conn)
            conn.Open()
            For i As Integer = 0 To objValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, objValues(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A date as the databases store it.
    ''' </summary>
    Public Function DaysAgo(iDays As Integer) As String
        Return Date.Today.AddDays(-iDays).ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Public Function FileWrittenDaysAgo(sPath As String, iDays As Integer) As String
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, "x")
        File.SetLastWriteTime(sPath, Date.Now.AddDays(-iDays))
        Return sPath
    End Function

End Module
