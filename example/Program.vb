''' <summary>
''' Does the host program's part, as the hotel or spa program does over COM, so that the jobs can be
''' run by hand: xvfb-run -a mono FenleTo.Example.exe h2000|terme (database folder) [code]
''' </summary>
Module Program

    Function Main(sArgs() As String) As Integer
        If sArgs.Length < 2 Then
            Console.WriteLine("uso: FenleTo.Example.exe h2000|terme <cartella dei database> [codice]")
            Return 1
        End If
        Console.WriteLine("FenleTo " & New clsGen().sVersione())
        Dim oFenleTo As New clsFenleTo With {.PROCESSIDENTIFIER = "EXAMPLE", .ISTERME = sArgs(0).ToLower() = "terme"}
        Dim sFolder As String = Path.GetFullPath(sArgs(1))
        Dim dicFiles As New Dictionary(Of clsFenleTo.H2000DB, String) From {
            {clsFenleTo.H2000DB.GBDB, "H2000n32.mdb"}, {clsFenleTo.H2000DB.SAVE, "Save.mdb"},
            {clsFenleTo.H2000DB.DETTAGLI, "Dettagli.mdb"}, {clsFenleTo.H2000DB.PSSTO32, "PsSto32.mdb"},
            {clsFenleTo.H2000DB.TERME, "Terme.mdb"}}
        For Each kvFile As KeyValuePair(Of clsFenleTo.H2000DB, String) In dicFiles
            If File.Exists(Path.Combine(sFolder, kvFile.Value)) Then oFenleTo.AddDbConn(kvFile.Key, Path.Combine(sFolder, kvFile.Value))
        Next
        oFenleTo.AddFreeFilePathFolder(Path.Combine(sFolder, "xml"), ".xml", False)

        If sArgs.Length > 2 Then
            Dim iCode As Integer = CInt(sArgs(2))
            Dim bResult As Boolean = If(oFenleTo.ISTERME, oFenleTo.bGdprAnonimTerme(iCode, True), oFenleTo.bGdprAnonimH2000(iCode, True))
            Console.WriteLine("Oblio " & iCode & ": " & bResult)
            Console.WriteLine(oFenleTo.sMessageNotAnonim())
        Else
            oFenleTo.GdprThreadStartAsync()
            Console.WriteLine("Worker avviato: Invio per fermarlo.")
            Console.ReadLine()
            oFenleTo.GdprThreadStop()
            Console.WriteLine("Attesa della fine del passaggio in corso (fino a 60 secondi)...")
            Do While oFenleTo.bGdprThreadAlive()
                Threading.Thread.Sleep(1000)
            Loop
        End If
        ' The host ends here and closes the message windows still open, also those that open
        ' late: their threads would keep the process alive.
        Dim iQuiet As Integer = 0
        Do While iQuiet < 4
            Try
                Dim lstOpen As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
                iQuiet = If(lstOpen.Count = 0, iQuiet + 1, 0)
                For Each frmOpen As Form In lstOpen
                    frmOpen.BeginInvoke(New MethodInvoker(AddressOf frmOpen.Close))
                Next
            Catch ex As InvalidOperationException
                ' A window opened or closed meanwhile: tried again on the next round.
            End Try
            Threading.Thread.Sleep(500)
        Loop
        Return 0
    End Function

End Module
