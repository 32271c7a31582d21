''' <summary>
''' Drives the Terme anonymisation against an SQLite Terme.mdb built from terme.sql, once through a
''' worker pass and once through a forget request for one client code. Each test registers a fresh
''' database and writes GDPRANONIMI and GDPRGGPERS settings into IMPOSTAZIONI. It then seeds
''' appointments, their saved versions and clients, and runs the job through RunJob, so any error
''' window fails the test. Last, it reads the ANONIM flags back row by row.
''' </summary>
Public Class TermeTests

    ''' <summary>
    ''' Each call makes a new folder and file, so no two tests share rows, and the test stops at
    ''' once if AddDbConn refuses the path.
    ''' </summary>
    Private Function RegisteredTerme(oFenleTo As clsFenleTo) As String
        Dim sDb As String = NewDatabase(NewFolder(), "Terme.mdb", "terme.sql")
        Assert.True(oFenleTo.AddDbConn(clsFenleTo.H2000DB.TERME, sDb))
        Return sDb
    End Function

    Private Sub Setting(sDb As String, sName As String, sValue As String)
        Execute(sDb, "INSERT INTO IMPOSTAZIONI VALUES (@p0, @p1)", sName, sValue)
    End Sub

    ''' <summary>
    ''' An appointment of client iCli: APP, APPPREN and APPANAG rows with the same id.
    ''' </summary>
    Private Sub AddAppointment(sDb As String, iId As Integer, iCli As Integer, sFine As String, iContoFatto As Integer)
        Execute(sDb, "INSERT INTO APPPREN (ID, CODICEPSSTO, PROGEXT, CONTOFATTO) VALUES (@p0, 7, 70, @p1)", iId, iContoFatto)
        ' INIZIO and FINE both get sFine, so one value sets how old the appointment is.
        Execute(sDb, "INSERT INTO APP (ID, APPPRENID, INIZIO, FINE) VALUES (@p0, @p0, @p1, @p1)", iId, sFine)
        Execute(sDb, "INSERT INTO APPANAG (APPID, CODICECLI, CODICEPSSTO, CODICEPS, NOME, COGNOME) VALUES (@p0, @p1, 7, 8, 'Anna', 'Bianchi')", iId, iCli)
    End Sub

    ''' <summary>
    ''' A saved version of appointment iId, dated sDataMod.
    ''' </summary>
    Private Sub AddHistory(sDb As String, iId As Integer, iCli As Integer, sDataMod As String)
        ' The saved version uses DATAMOD for its start, its end and its date of change, so two
        ' versions of one id differ only by that date.
        Execute(sDb, "INSERT INTO APPPRENSTO (ID, DATAMOD, CODICEPSSTO, PROGEXT, CONTOFATTO) VALUES (@p0, @p1, 7, 70, -1)", iId, sDataMod)
        Execute(sDb, "INSERT INTO APPSTO (ID, DATAMOD, APPPRENID, INIZIO, FINE) VALUES (@p0, @p1, @p0, @p1, @p1)", iId, sDataMod)
        Execute(sDb, "INSERT INTO APPANAGSTO (APPID, DATAMOD, CODICECLI, CODICEPSSTO, CODICEPS, NOME, COGNOME) VALUES (@p0, @p1, @p2, 7, 8, 'Anna', 'Bianchi')", iId, sDataMod, iCli)
    End Sub

    Private Sub AddClient(sDb As String, iId As Integer, sDataCrea As String, bKeepSigned As Boolean)
        Execute(sDb, "INSERT INTO CLI (ID, DATACREA, PROGEXT, CODICEPSSTO) VALUES (@p0, @p1, 70, 7)", iId, sDataCrea)
        ' The consent rows leave client 2 untouched by the worker pass below, while the forget
        ' request still anonymises client 5 that has them.
        If bKeepSigned Then
            Execute(sDb, "INSERT INTO PRIVACYSIGN VALUES (@p0, @p0, @p1, 730)", iId, DaysAgo(10))
            Execute(sDb, "INSERT INTO PRIVACYSIGN_PRIVACYRULES VALUES (@p0, @p0, 1, -1)", iId)
        End If
    End Sub

    Private Function Anonim(sDb As String, sTable As String, sWhere As String, ParamArray objValues() As Object) As Long
        ' ANONIM + 0 makes SQLite return an integer, read back as -1 or 0; a missing row gives
        ' Nothing, which CLng turns into 0.
        Return CLng(Execute(sDb, "SELECT ANONIM + 0 FROM " & sTable & " WHERE " & sWhere, objValues))
    End Function

    <Fact>
    Public Sub WorkerPassAnonymisesAppointmentsHistoryAndClients()
        Dim oFenleTo As New clsFenleTo With {.PROCESSIDENTIFIER = "TERME", .ISTERME = True}
        Dim sDb As String = RegisteredTerme(oFenleTo)
        ' Sections 0, 2 and 3 are on and 1 is off, with GDPRGGPERS at 30: rows 100, 90 and 400
        ' days old are past it, the 5-day version is not.
        Setting(sDb, "GDPRANONIMI0", "-1")
        Setting(sDb, "GDPRANONIMI1", "0")
        Setting(sDb, "GDPRANONIMI2", "-1")
        Setting(sDb, "GDPRANONIMI3", "-1")
        Setting(sDb, "GDPRGGPERS", "30")
        AddAppointment(sDb, 1, 1, DaysAgo(100), -1)
        ' Not billed: stays while GDPRANONIMI1 is off.
        AddAppointment(sDb, 2, 1, DaysAgo(100), 0)
        ' Appointment 1 gets two old versions, both anonymised below; id 3 has only a 5-day-old
        ' version and stays 0.
        AddHistory(sDb, 1, 1, DaysAgo(100))
        AddHistory(sDb, 1, 1, DaysAgo(90))
        AddHistory(sDb, 3, 1, DaysAgo(5))
        AddClient(sDb, 1, DaysAgo(400), False)
        AddClient(sDb, 2, DaysAgo(400), True)
        RunJob(Sub()
            oFenleTo.GdprThreadStartAsync()
            ' The appearance of LASTANONIMDATE in PRIVACYINFO is taken as the end of a pass, and
            ' only then is the stop requested.
            WaitUntil(Function() Execute(sDb, "SELECT VALUE FROM PRIVACYINFO WHERE KEY = 'LASTANONIMDATE'") IsNot Nothing)
            oFenleTo.GdprThreadStop()
        End Sub)

        Assert.Equal(-1L, Anonim(sDb, "APPANAG", "APPID = 1"))
        ' Anonymising leaves the surname NULL, not an empty string.
        Assert.IsType(Of DBNull)(Execute(sDb, "SELECT COGNOME FROM APPANAG WHERE APPID = 1"))
        Assert.Equal(-1L, Anonim(sDb, "APPPREN", "ID = 1"))
        Assert.Equal(0L, Anonim(sDb, "APPANAG", "APPID = 2"))
        Assert.Equal(0L, Anonim(sDb, "APPPREN", "ID = 2"))
        Assert.Equal(-1L, Anonim(sDb, "APPANAGSTO", "APPID = 1 AND DATAMOD = @p0", DaysAgo(100)))
        Assert.Equal(-1L, Anonim(sDb, "APPANAGSTO", "APPID = 1 AND DATAMOD = @p0", DaysAgo(90)))
        Assert.Equal(0L, Anonim(sDb, "APPANAGSTO", "APPID = 3"))
        Assert.Equal(-1L, Anonim(sDb, "CLI", "ID = 1"))
        ' Client 1 was seeded with PROGEXT 70 and CODICEPSSTO 7, so a sum of 0 shows both were
        ' cleared.
        Assert.Equal(0L, Execute(sDb, "SELECT PROGEXT + CODICEPSSTO FROM CLI WHERE ID = 1"))
        Assert.Equal(0L, Anonim(sDb, "CLI", "ID = 2"))
    End Sub

    <Fact>
    Public Sub OblioTouchesThatClientOnlyWithoutWaitingOrConsentsInTheSectionsSwitchedOn()
        Dim oFenleTo As New clsFenleTo With {.ISTERME = True}
        Dim sDb As String = RegisteredTerme(oFenleTo)
        Setting(sDb, "GDPRANONIMI0", "-1")
        Setting(sDb, "GDPRANONIMI2", "-1")
        ' Only "-1" switches a Terme section on.
        Setting(sDb, "GDPRANONIMI3", "1")
        Setting(sDb, "GDPRGGPERS", "30")
        ' Clients 5 and 6 get the same recent rows, but only 5 is passed to the forget request, so
        ' every row of 6 must stay 0.
        AddAppointment(sDb, 5, 5, DaysAgo(1), -1)
        AddHistory(sDb, 5, 5, DaysAgo(1))
        AddClient(sDb, 5, DaysAgo(2), True)
        AddAppointment(sDb, 6, 6, DaysAgo(1), -1)
        AddHistory(sDb, 6, 6, DaysAgo(1))
        AddClient(sDb, 6, DaysAgo(2), False)
        Dim bResult As Boolean
        RunJob(Sub() bResult = oFenleTo.bGdprAnonimTerme(5, True))

        Assert.True(bResult)
        Assert.Equal(-1L, Anonim(sDb, "APPANAG", "APPID = 5"))
        ' This saved version stays 0, though the worker pass anonymised one; there GDPRANONIMI3
        ' held -1, here it holds 1.
        Assert.Equal(0L, Anonim(sDb, "APPANAGSTO", "APPID = 5"))
        Assert.Equal(-1L, Anonim(sDb, "CLI", "ID = 5"))
        Assert.Equal(0L, Anonim(sDb, "APPANAG", "APPID = 6"))
        Assert.Equal(0L, Anonim(sDb, "APPANAGSTO", "APPID = 6"))
        Assert.Equal(0L, Anonim(sDb, "CLI", "ID = 6"))
    End Sub

End Class
