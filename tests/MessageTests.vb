' Checks that starting the worker with no database registered fails loudly: no worker thread is
' left alive, a red error window names H2000n32.mdb, and the same text ends LogGDPR.txt, stamped
' with the time and the process identifier.
Imports System.Drawing

' Named to run first: it needs a run in which no database has been registered yet.
<Collection("0 before any database is registered")>
Public Class MessageTests

    <Fact>
    Public Sub StartWithoutDatabaseShowsRedErrorLogsAndStartsNoWorker()
        Dim sLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogGDPR.txt")
        File.Delete(sLog)
        Dim oFenleTo As New clsFenleTo With {.PROCESSIDENTIFIER = "HOST", .ISTERME = False}
        Dim lstSeen As List(Of SeenWindow)
        Try
            oFenleTo.GdprThreadStartAsync()
            Assert.False(oFenleTo.bGdprThreadAlive())
            Assert.NotNull(WaitForWindow("ATTENZIONE ERRORE!"))
        Finally
            lstSeen = CloseMessageWindows()
        End Try
        ' A window can be seen in more than one closing round, so copies of one message are folded
        ' together before exactly one error is required.
        Dim oSeen As SeenWindow = Assert.Single(lstSeen.Where(Function(w) w.Title = "ATTENZIONE ERRORE!").GroupBy(Function(w) w.Message).Select(Function(g) g.First()))
        Assert.Equal("Impossibile aprire la connessione con il database H2000n32.mdb!", oSeen.Message)
        Assert.Equal(Color.Red.ToArgb(), oSeen.Back.ToArgb())
        Assert.Matches("^\[\d{2}/\d{2}/\d{4}T\d{2}:\d{2}:\d{2}\]\[HOST\] : Impossibile aprire la connessione con il database H2000n32.mdb!$", File.ReadAllLines(sLog).Last())
    End Sub

End Class
