Imports Microsoft.Win32

''' <summary>
''' Tests clsFenleTo on H2000 databases made from h2000.sql in a fresh folder per test. Settings are
''' plain rows in PERSONALIZZA, DESCRIZIONI and PRIVACYINFO, and dates are text from DaysAgo. Each
''' job runs inside RunJob, which closes the message windows it opens and fails the test on any
''' error window.
''' </summary>
Public Class H2000Tests

    ''' <summary>
    ''' Makes H2000n32.mdb, Save.mdb and Dettagli.mdb in a new folder, registers them as a host does
    ''' and returns the folder.
    ''' </summary>
    Private Function RegisteredH2000(oFenleTo As clsFenleTo) As String
        Dim sFolder As String = NewFolder()
        ' All three files get the same schema; PSSTO32 is left unregistered so bCheckConndb can be
        ' seen to return False for it.
        Assert.True(oFenleTo.AddDbConn(clsFenleTo.H2000DB.GBDB, NewDatabase(sFolder, "H2000n32.mdb", "h2000.sql")))
        Assert.True(oFenleTo.AddDbConn(clsFenleTo.H2000DB.SAVE, NewDatabase(sFolder, "Save.mdb", "h2000.sql")))
        Assert.True(oFenleTo.AddDbConn(clsFenleTo.H2000DB.DETTAGLI, NewDatabase(sFolder, "Dettagli.mdb", "h2000.sql")))
        Return sFolder
    End Function

    Private Sub AddGuest(sDb As String, iCode As Integer, iProgext As Integer, sDataPGen As String, bContoFatto As Boolean)
        ' The guest record is 800 days old, so a test varies only the scheda's DATA_P_GEN and
        ' CONTO_FATTO, stored as Jet's -1 or 0; EMAIL is filled so that its blanking can be
        ' checked.
        Execute(sDb, "INSERT INTO PS_STO (CODICE, DATACREA, NOME, COGNOME) VALUES (@p0, @p1, 'Mario', 'Rossi')", iCode, DaysAgo(800))
        Execute(sDb, "INSERT INTO SCHEDE (PROGEXT, CODICEPSSTO, DATA_P_GEN, CONTO_FATTO, NOME, EMAIL) VALUES (@p0, @p1, @p2, @p3, 'Mario', 'm@r.it')", iProgext, iCode, sDataPGen, If(bContoFatto, -1, 0))
    End Sub

    Private Function Anonim(sDb As String, sTable As String, sKey As String, iCode As Integer) As Long
        ' Adding 0 makes the flag come back as a number, which CLng turns into the -1L or 0L the
        ' asserts compare: -1 for an anonymised row, 0 for an untouched one.
        Return CLng(Execute(sDb, "SELECT ANONIM + 0 FROM " & sTable & " WHERE " & sKey & " = @p0", iCode))
    End Function

    <Fact>
    Public Sub RegisteringWritesTheTrustedLocationOnce()
        Dim oFenleTo As New clsFenleTo
        Dim sFolder As String = RegisteredH2000(oFenleTo)

        Assert.True(oFenleTo.bCheckConndb(clsFenleTo.H2000DB.GBDB))
        Assert.False(oFenleTo.bCheckConndb(clsFenleTo.H2000DB.PSSTO32))
        ' The three databases sit in one folder, so for each of versions 14, 15 and 16
        ' Assert.Single expects exactly one Trusted Locations entry with that path, not one per
        ' database.
        For iVersion As Integer = 14 To 16
            Dim regLocations As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & iVersion & ".0\Access\Security\Trusted Locations")
            Dim lstMine As List(Of RegistryKey) = regLocations.GetSubKeyNames().Select(Function(s) regLocations.OpenSubKey(s)).Where(Function(k) CStr(k.GetValue("Path")) = sFolder).ToList()
            Dim regMine As RegistryKey = Assert.Single(lstMine)
            Assert.Equal(1, regMine.GetValue("AllowSubfolders"))
            Assert.NotNull(regMine.GetValue("Description"))
            Assert.NotNull(regMine.GetValue("Date"))
        Next
    End Sub

    <Fact>
    Public Sub OblioBlanksOneGuestAndReportsWhatMustStay()
        Dim oFenleTo As New clsFenleTo With {.PROCESSIDENTIFIER = "OBLIO"}
        Dim sDb As String = Path.Combine(RegisteredH2000(oFenleTo), "H2000n32.mdb")
        ' Scheda 10 is billed and only 2 days old, yet oblio is expected to take it; scheda 20
        ' belongs to guest 2 and must be left alone.
        AddGuest(sDb, 1, 10, DaysAgo(2), True)
        ' Not billed yet: with GDPRANONIMI8 off it can't go, even for oblio.
        Execute(sDb, "INSERT INTO SCHEDE (PROGEXT, CODICEPSSTO, DATA_P_GEN, CONTO_FATTO, NOME) VALUES (11, 1, @p0, 0, 'Mario')", DaysAgo(400))
        AddGuest(sDb, 2, 20, DaysAgo(400), True)
        ' A booking of the guest, linked to scheda 10 through its offer.
        Execute(sDb, "INSERT INTO PREN (ID, PREN_PSSTO_CODICE, PREN_COGNOME) VALUES (100, 1, 'Rossi')")
        Execute(sDb, "INSERT INTO PRENOFFERTA (ID, PREN_ID) VALUES (1, 100)")
        Execute(sDb, "INSERT INTO PRENSCHEDE (ID, PRENOFFERTA_ID, PROGEXT) VALUES (1, 1, 10)")

        Dim bResult As Boolean
        RunJob(Sub() bResult = oFenleTo.bGdprAnonimH2000(1, True))

        Assert.True(bResult)
        Assert.Equal(-1L, Anonim(sDb, "SCHEDE", "PROGEXT", 10))
        Assert.IsType(Of DBNull)(Execute(sDb, "SELECT EMAIL FROM SCHEDE WHERE PROGEXT = 10"))
        Assert.Equal(-1L, Anonim(sDb, "PS_STO", "CODICE", 1))
        Assert.IsType(Of DBNull)(Execute(sDb, "SELECT COGNOME FROM PS_STO WHERE CODICE = 1"))
        Assert.Equal(-1L, Anonim(sDb, "PREN", "ID", 100))
        ' Scheda 11 stays because it is unbilled, and that leftover is what sMessageNotAnonim
        ' reports below until ClearNotAnonim empties it.
        Assert.Equal(0L, Anonim(sDb, "SCHEDE", "PROGEXT", 11))
        Assert.Equal(0L, Anonim(sDb, "SCHEDE", "PROGEXT", 20))
        Assert.Equal("Rossi", Execute(sDb, "SELECT COGNOME FROM PS_STO WHERE CODICE = 2"))
        Assert.Equal("Non è stato possibile anonimizzare tutte le schede di prenotazione collegate all'anagrafica!", oFenleTo.sMessageNotAnonim())
        oFenleTo.ClearNotAnonim()
        Assert.Equal("", oFenleTo.sMessageNotAnonim())
    End Sub

    Private Sub Setting(sDb As String, sTable As String, sName As String, sValue As String)
        ' The two VALUES mean each of these tables holds just a name and a value; PRIVACYINFO is
        ' filled the same way for the purge dates.
        Execute(sDb, "INSERT INTO " & sTable & " VALUES (@p0, @p1)", sName, sValue)
    End Sub

    Private Function LogCount(sLog As String, sText As String) As Integer
        Try
            ' Log lines end with the event text, so a count of 1 or 2 tells how many passes got
            ' that far; an IOException, as when the log cannot be read yet, counts as 0 so
            ' WaitUntil keeps polling.
            Return File.ReadAllLines(sLog).Count(Function(s) s.EndsWith(sText))
        Catch ex As IOException
            Return 0
        End Try
    End Function

    <Fact>
    Public Sub WorkerPassAnonymisesOldRecordsOnceADayAndKeepsConsents()
        Dim oFenleTo As New clsFenleTo With {.PROCESSIDENTIFIER = "WORKER", .ISTERME = False}
        Dim sFolder As String = RegisteredH2000(oFenleTo)
        Dim sDb As String = Path.Combine(sFolder, "H2000n32.mdb")
        For i As Integer = 0 To 12
            ' Section 8 off: only billed schede go.
            Setting(sDb, "PERSONALIZZA", "GDPRANONIMI" & i, If(i = 8, "0", "-1"))
        Next
        Setting(sDb, "PERSONALIZZA", "GDPRFREEXMLON", "1")
        Setting(sDb, "DESCRIZIONI", "GDPRGGPERS", "30")
        Setting(sDb, "DESCRIZIONI", "GDPRGGFREEXML", "0")
        ' With GDPRGGPERS at 30, guest 1's scheda from 100 days ago is due and guest 2's from 5
        ' days ago is not; guest 3's is due by age but holds a consent signed 10 days ago for 730
        ' days with rule 1.
        AddGuest(sDb, 1, 10, DaysAgo(100), True)
        AddGuest(sDb, 2, 20, DaysAgo(5), True)
        AddGuest(sDb, 3, 30, DaysAgo(100), True)
        Execute(sDb, "INSERT INTO PRIVACYSIGN VALUES (1, 3, @p0, 730)", DaysAgo(10))
        Execute(sDb, "INSERT INTO PRIVACYSIGN_PRIVACYRULES VALUES (1, 1, 1, -1)")
        Dim sDettagli As String = Path.Combine(sFolder, "Dettagli.mdb")
        ' A Dettagli row for scheda 10, expected to be blanked together with it.
        Execute(sDettagli, "INSERT INTO MATURATI (PROGEXT, NOME, COGNOME) VALUES (10, 'Mario', 'Rossi')")
        Dim sLog As String = Path.Combine(sFolder, "LogGDPR.txt")
        ' Registers nothing itself: the registrations made through oFenleTo are held module-wide,
        ' so it works on the same databases and writes the same log.
        Dim oSecond As New clsFenleTo With {.ISTERME = False}
        RunJob(Sub()
            oFenleTo.GdprThreadStartAsync()
            Assert.True(oFenleTo.bGdprThreadAlive())
            ' The test never closes the status window; waiting for it to leave OpenForms shows
            ' that it closes by itself.
            Dim frmInformation As Windows.Forms.Form = WaitForWindow("Stato Anonimizzazione Dati")
            Assert.NotNull(frmInformation)
            WaitUntil(Function() Not Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Contains(frmInformation))
            WaitUntil(Function() LogCount(sLog, "CANCELLAZIONE STORICO XML TERMINATA") = 1)
            oFenleTo.GdprThreadStop()
            ' Within 24 hours a second worker's pass runs the XML step only.
            Execute(sDb, "UPDATE SCHEDE SET DATA_P_GEN = @p0 WHERE PROGEXT = 20", DaysAgo(100))
            oSecond.GdprThreadStartAsync()
            WaitUntil(Function() LogCount(sLog, "CANCELLAZIONE STORICO XML TERMINATA") = 2)
            oSecond.GdprThreadStop()
        End Sub)

        Assert.Equal(-1L, Anonim(sDb, "SCHEDE", "PROGEXT", 10))
        Assert.Equal(-1L, Anonim(sDb, "PS_STO", "CODICE", 1))
        Assert.Equal(-1L, Anonim(sDettagli, "MATURATI", "PROGEXT", 10))
        Assert.IsType(Of DBNull)(Execute(sDettagli, "SELECT NOME FROM MATURATI"))
        Assert.Equal(0L, Anonim(sDb, "SCHEDE", "PROGEXT", 20))
        Assert.Equal(0L, Anonim(sDb, "SCHEDE", "PROGEXT", 30))
        Assert.Equal(0L, Anonim(sDb, "PS_STO", "CODICE", 3))
        ' LASTANONIMDATE starts with today's yyyy-MM-dd, and the start line appears once, from the
        ' first worker only.
        Assert.StartsWith(Date.Today.ToString("yyyy-MM-dd"), CStr(Execute(sDb, "SELECT VALUE FROM PRIVACYINFO WHERE KEY = 'LASTANONIMDATE'")))
        Assert.Equal(1, LogCount(sLog, "[WORKER] : ANONIMIZZAZIONE INIZIATA"))
    End Sub

    <Fact>
    Public Sub XmlPurgeWaitsItsDaysThenEmptiesTheRegisteredFolder()
        Dim oFenleTo As New clsFenleTo
        Dim sFolder As String = RegisteredH2000(oFenleTo)
        Dim sDb As String = Path.Combine(sFolder, "H2000n32.mdb")
        Setting(sDb, "PERSONALIZZA", "GDPRFREEXMLON", "-1")
        Setting(sDb, "DESCRIZIONI", "GDPRGGFREEXML", "7")
        ' With a 7-day interval and the last purge 3 days ago, the first bFreeFileXml returns True
        ' but deletes nothing; moving LASTFREEXMLMDATE back 7 days lets the second call purge.
        Setting(sDb, "PRIVACYINFO", "LASTFREEXMLMDATE", DaysAgo(3))
        Dim sXml As String = Path.Combine(sFolder, "xml")
        Dim sOld As String = FileWrittenDaysAgo(Path.Combine(sXml, "old.xml"), 2)
        Dim sOldSub As String = FileWrittenDaysAgo(Path.Combine(sXml, "sub", "old.xml"), 2)
        Dim sToday As String = FileWrittenDaysAgo(Path.Combine(sXml, "today.xml"), 0)
        ' old.tmp survives because the .tmp registration below is ignored, and today.xml because
        ' it is new; both old.xml files go, the one in sub too.
        Dim sOldTmp As String = FileWrittenDaysAgo(Path.Combine(sXml, "old.tmp"), 2)
        oFenleTo.AddFreeFilePathFolder(sXml, ".xml", False)
        ' Ignored: the folder is registered already.
        oFenleTo.AddFreeFilePathFolder(sXml, ".tmp", True)
        RunJob(Sub()
            Assert.True(oFenleTo.bFreeFileXml(clsFenleTo.H2000DB.GBDB))
            Assert.True(File.Exists(sOld))
            Execute(sDb, "UPDATE PRIVACYINFO SET VALUE = @p0", DaysAgo(7))
            Assert.True(oFenleTo.bFreeFileXml(clsFenleTo.H2000DB.GBDB))
        End Sub)

        Assert.False(File.Exists(sOld))
        Assert.False(File.Exists(sOldSub))
        Assert.True(File.Exists(sToday))
        Assert.True(File.Exists(sOldTmp))
    End Sub

    Private Sub Sign(sDb As String, iGuest As Integer, sDataSign As String, ParamArray iRules() As Integer)
        ' The sign's id is the guest code, and each rule row gets id guest*10+rule so ids stay
        ' unique, e.g. guest 5 with rules 2 and 3 gives 52 and 53; 730 fills the SIGNGG column.
        Execute(sDb, "INSERT INTO PRIVACYSIGN VALUES (@p0, @p0, @p1, 730)", iGuest, sDataSign)
        For Each iRule As Integer In iRules
            Execute(sDb, "INSERT INTO PRIVACYSIGN_PRIVACYRULES VALUES (@p0, @p1, @p2, -1)", iGuest * 10 + iRule, iGuest, iRule)
        Next
    End Sub

    <Fact>
    Public Sub WorkerBlanksOnlyDocumentsWhereConsentsOrStatisticDaysKeepTheRest()
        Dim oFenleTo As New clsFenleTo With {.ISTERME = False}
        Dim sDb As String = Path.Combine(RegisteredH2000(oFenleTo), "H2000n32.mdb")
        For i As Integer = 0 To 12
            ' Section 1 off: waiting schede stay, and linked to their guests.
            Setting(sDb, "PERSONALIZZA", "GDPRANONIMI" & i, If(i = 1, "0", "-1"))
        Next
        Setting(sDb, "DESCRIZIONI", "GDPRGGPERS", "30")
        Setting(sDb, "DESCRIZIONI", "GDPRGGPSISTAT", "365")
        For iGuest As Integer = 4 To 6
            ' All three guests were created 800 days ago with document CI, so only their consents
            ' tell them apart.
            Execute(sDb, "INSERT INTO PS_STO (CODICE, DATACREA, COGNOME, DOCUMENTO) VALUES (@p0, @p1, 'Verdi', 'CI')", iGuest, DaysAgo(800))
        Next
        ' Rule 2 keeps the guest record, but not its documents.
        Sign(sDb, 4, DaysAgo(10), 2)
        ' Rule 3 keeps the documents too.
        Sign(sDb, 5, DaysAgo(10), 2, 3)
        ' A consent signed longer ago than SIGNGG days keeps nothing.
        Sign(sDb, 6, DaysAgo(800), 1, 2, 3)
        ' Registrations go whole only GDPRGGPSISTAT days after departure.
        Execute(sDb, "INSERT INTO PS (CODICE, PSSTOCODICE, PARTENZA, COGNOME, DOCUMENTO) VALUES (1, 9, @p0, 'Verdi', 'CI')", DaysAgo(60))
        ' Both registrations belong to guest 9, who has no consent: PS 1 left 60 days ago, under
        ' GDPRGGPSISTAT's 365, and PS 2 400 days ago, over it.
        Execute(sDb, "INSERT INTO PS (CODICE, PSSTOCODICE, PARTENZA, COGNOME, DOCUMENTO) VALUES (2, 9, @p0, 'Verdi', 'CI')", DaysAgo(400))
        ' A consent with no SIGNGG keeps nothing.
        Execute(sDb, "INSERT INTO PRIVACYSIGN VALUES (8, 8, @p0, NULL)", DaysAgo(10))
        Execute(sDb, "INSERT INTO PS (CODICE, PSSTOCODICE, PARTENZA, COGNOME, DOCUMENTO) VALUES (3, 8, @p0, 'Verdi', 'CI')", DaysAgo(400))
        ' The guest's newest scheda counts, here the regular one after an old waiting one.
        Execute(sDb, "INSERT INTO PS_STO (CODICE, DATACREA, COGNOME) VALUES (7, @p0, 'Verdi')", DaysAgo(800))
        Execute(sDb, "INSERT INTO WSCHEDE (PROGEXT, CODICEPSSTO, DATA_P_GEN) VALUES (70, 7, @p0)", DaysAgo(400))
        ' The waiting scheda 70 is 400 days old and the regular 71 only 5, so by the newest scheda
        ' guest 7 is within GDPRGGPERS's 30 days and keeps ANONIM 0.
        Execute(sDb, "INSERT INTO SCHEDE (PROGEXT, CODICEPSSTO, DATA_P_GEN) VALUES (71, 7, @p0)", DaysAgo(5))
        RunJob(Sub()
            oFenleTo.GdprThreadStartAsync()
            ' LASTANONIMDATE appearing is taken as the sign that the pass has run, before the
            ' worker is stopped.
            WaitUntil(Function() Execute(sDb, "SELECT VALUE FROM PRIVACYINFO WHERE KEY = 'LASTANONIMDATE'") IsNot Nothing)
            oFenleTo.GdprThreadStop()
        End Sub)

        ' Joining the columns with a bar checks both in one query: a blanked document shows as
        ' nothing after the bar, as for guest 4, while guest 5 keeps CI.
        Assert.Equal("Verdi|", Execute(sDb, "SELECT COGNOME || '|' || IFNULL(DOCUMENTO, '') FROM PS_STO WHERE CODICE = 4"))
        Assert.Equal("Verdi|CI", Execute(sDb, "SELECT COGNOME || '|' || IFNULL(DOCUMENTO, '') FROM PS_STO WHERE CODICE = 5"))
        Assert.Equal(-1L, Anonim(sDb, "PS_STO", "CODICE", 6))
        Assert.Equal("Verdi|", Execute(sDb, "SELECT COGNOME || '|' || IFNULL(DOCUMENTO, '') FROM PS WHERE CODICE = 1"))
        Assert.Equal(0L, Anonim(sDb, "PS", "CODICE", 1))
        Assert.Equal(-1L, Anonim(sDb, "PS", "CODICE", 2))
        Assert.IsType(Of DBNull)(Execute(sDb, "SELECT COGNOME FROM PS WHERE CODICE = 2"))
        Assert.Equal(-1L, Anonim(sDb, "PS", "CODICE", 3))
        Assert.Equal(0L, Anonim(sDb, "PS_STO", "CODICE", 7))
    End Sub

End Class
