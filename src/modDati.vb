''' <summary>
''' Keeps one OleDb connection per database kind and sends every query through a few shared helpers.
''' Callers first register connections with AddDbConnection. The loaders then build SQL text and
''' pass it to GetQueryTable, GetQueryList or GetQueryDictionary. bAnonimDb composes UPDATE
''' statements, through sSqlBuilder and UpdateSqlBuilder, that null or zero personal columns and set
''' ANONIM, and runs them one by one through iCheckExecuteQuery. The helpers open the connection on
''' entry and close it on exit through bDbConOpenClose while holding m_objLockDb. During a batch,
''' the module-wide m_bLeaveDbOpen flag suppresses those closes until bForceDbClose clears it;
''' errors inside the helpers are logged with WriteLog and turned into empty results, Nothing, -1 or
''' False.
''' </summary>
Module modDati

#Region "Private Member Variables"
    ''' <summary>
    ''' While True, bDbConOpenClose(False, …) leaves every connection open, not only the one a batch
    ''' is using. Only LeaveDbConnectionOpen sets it and only bForceDbClose clears it, so each call
    ''' that sets it must be followed by a forced close.
    ''' </summary>
    Private m_bLeaveDbOpen As Boolean

#End Region

#Region "Public Variables"
    ''' <summary>
    ''' Connections keyed by the H2000DB value cast to Integer. Every data method indexes this
    ''' directly, so a database kind must be registered before any query that targets it; otherwise
    ''' bDbConOpenClose hits a missing key, logs it and reports failure.
    ''' </summary>
    Private m_DbDic As New Dictionary(Of Integer, OleDb.OleDbConnection)
    ''' <summary>
    ''' Shared lock object taken by every query helper and by bForceDbClose. Because one lock covers
    ''' all connections, statements on different databases still run strictly one after another.
    ''' </summary>
    Private m_objLockDb As New Object
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Registers or replaces the connection for a database kind; setting it again for the same kind
    ''' overwrites the earlier connection without closing it.
    ''' </summary>
    Public WriteOnly Property AddDbConnection(dbType As clsFenleTo.H2000DB) As OleDb.OleDbConnection
        Set(ByVal OleDbConn As OleDb.OleDbConnection)
            If Not m_DbDic.ContainsKey(dbType) Then
                m_DbDic.Add(dbType, OleDbConn)
            Else
                m_DbDic(dbType) = OleDbConn
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for an unregistered kind, so callers that read members of the result, as
    ''' LoadPsStoLinkedSch does with DataSource, need the kind registered first.
    ''' </summary>
    Public ReadOnly Property GetDbConnection(dbType As clsFenleTo.H2000DB) As OleDb.OleDbConnection
        Get
            If m_DbDic.ContainsKey(dbType) Then
                Return m_DbDic(dbType)
            End If
            Return Nothing
        End Get
    End Property
#End Region

#Region "Data Logic"

    ''' <summary>
    ''' Runs a non-query on the registered connection for dbType. Returns the affected row count, or
    ''' -1 if the command throws. Every call holds m_objLockDb, so statements on all connections run
    ''' one at a time.
    ''' </summary>
    Public Function iCheckExecuteQuery(ByVal sSql As String, ByVal dbType As clsFenleTo.H2000DB) As Integer
        ' Stays 0 when the connection cannot be opened, so an open failure yields 0 rather than -1
        ' and callers testing for < 0 see it as success.
        Dim iRetValue As Integer
        SyncLock m_objLockDb
            Try
                If bDbConOpenClose(True, dbType) Then
                    Dim cmdCommand As New OleDb.OleDbCommand
                    With cmdCommand
                        .CommandText = sSql
                        .Connection = m_DbDic(dbType)
                        iRetValue = .ExecuteNonQuery()
                    End With
                End If
                ' Runs on the success path too; while m_bLeaveDbOpen is set this close does
                ' nothing, which lets bAnonimDb keep one open connection across its whole batch.
                bDbConOpenClose(False, dbType)
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                ' -1 is the only failure marker; UpdateLast… and bAnonimDb treat any value of 0 or
                ' more as success.
                iRetValue = -1
                bDbConOpenClose(False, dbType)
            End Try
            Return iRetValue
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the LASTANONIMDATE row from PRIVACYINFO. The result stays Nothing when there is no
    ''' such row, when the connection cannot be opened, or when the query throws. A row with a null
    ''' VALUE yields a fixed DateSerial value instead. UpdateLastAnonimDate relies on the Nothing
    ''' case to choose between INSERT and UPDATE.
    ''' </summary>
    Public Function GetLastAnonimDate(ByVal dbType As clsFenleTo.H2000DB) As Date?
        SyncLock m_objLockDb
            Try
                If bDbConOpenClose(True, dbType) Then
                    Dim cmdCommand As New OleDb.OleDbCommand
                    With cmdCommand
                        .CommandText = "SELECT VALUE FROM PRIVACYINFO WHERE KEY = 'LASTANONIMDATE'"
                        .Connection = m_DbDic(dbType)
                        Dim dtrResult As OleDb.OleDbDataReader = .ExecuteReader()
                        With dtrResult
                            ' With several matching rows, each iteration overwrites the result, so
                            ' the last row read wins.
                            Do While .Read()
                                If Not IsDBNull(.Item("VALUE")) Then
                                    GetLastAnonimDate = CDate(.Item("VALUE"))
                                Else
                                    GetLastAnonimDate = DateSerial(1900, 12, 31)
                                End If
                            Loop
                            .Close()
                        End With
                    End With
                End If
                bDbConOpenClose(False, dbType)
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                bDbConOpenClose(False, dbType)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes the current time into the LASTANONIMDATE row: it inserts the row when
    ''' GetLastAnonimDate gives Nothing and updates it otherwise. The time is written month-first
    ''' between # delimiters. A read error also gives Nothing, so it leads to an INSERT attempt.
    ''' </summary>
    Public Function UpdateLastAnonimDate(ByVal dbType As clsFenleTo.H2000DB) As Boolean
        Dim sSql As String
        Dim iResult As Integer
        Try
            ' The read and the write take the lock separately, so nothing is held between choosing
            ' INSERT or UPDATE and running it.
            If IsNothing(GetLastAnonimDate(dbType)) Then
                sSql = "INSERT INTO PRIVACYINFO ([VALUE],[KEY]) VALUES (#" & Format(Now, "MM/dd/yyyy HH:mm:ss") & "#,'LASTANONIMDATE')"
            Else
                sSql = "UPDATE PRIVACYINFO SET [VALUE] = #" & Format(Now, "MM/dd/yyyy HH:mm:ss") & "# WHERE KEY = 'LASTANONIMDATE'"
            End If
            iResult = iCheckExecuteQuery(sSql, dbType)
        Catch ex As Exception
            WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
        End Try
        ' iResult starts at 0, so if building the statement throws before the execute, the method
        ' still returns True; only an execution error from iCheckExecuteQuery (-1) gives False.
        Return (iResult > -1)
    End Function

    ''' <summary>
    ''' Same pattern as GetLastAnonimDate, but for the LASTFREEXMLMDATE key: Nothing when no row
    ''' exists or on error, a fixed DateSerial value when VALUE is null, and the last row when
    ''' several match.
    ''' </summary>
    Public Function GetLastFreeXmlDate(ByVal dbtype As clsFenleTo.H2000DB) As Date?
        SyncLock m_objLockDb
            Try
                If bDbConOpenClose(True, dbtype) Then
                    Dim cmdCommand As New OleDb.OleDbCommand
                    With cmdCommand
                        .CommandText = "SELECT VALUE FROM PRIVACYINFO WHERE KEY = 'LASTFREEXMLMDATE'"
                        .Connection = m_DbDic(dbtype)
                        Dim dtrResult As OleDb.OleDbDataReader = .ExecuteReader()
                        With dtrResult
                            Do While .Read()
                                If Not IsDBNull(.Item("VALUE")) Then
                                    GetLastFreeXmlDate = CDate(.Item("VALUE"))
                                Else
                                    GetLastFreeXmlDate = DateSerial(1900, 12, 31)
                                End If
                            Loop
                            .Close()
                        End With
                    End With
                End If
                bDbConOpenClose(False, dbtype)
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                bDbConOpenClose(False, dbtype)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Counterpart of UpdateLastAnonimDate for the LASTFREEXMLMDATE key. It inserts when
    ''' GetLastFreeXmlDate returns Nothing and updates otherwise, and it returns True unless the
    ''' execute reports -1.
    ''' </summary>
    Public Function UpdateLastFreeXmlDate(ByVal dbtype As clsFenleTo.H2000DB) As Boolean
        Dim sSql As String
        Dim iResult As Integer
        Try
            If IsNothing(GetLastFreeXmlDate(dbtype)) Then
                sSql = "INSERT INTO PRIVACYINFO ([VALUE],[KEY]) VALUES (#" & Format(Now, "MM/dd/yyyy HH:mm:ss") & "#,'LASTFREEXMLMDATE')"
            Else
                sSql = "UPDATE PRIVACYINFO SET [VALUE] = #" & Format(Now, "MM/dd/yyyy HH:mm:ss") & "# WHERE KEY = 'LASTFREEXMLMDATE'"
            End If
            iResult = iCheckExecuteQuery(sSql, dbtype)
        Catch ex As Exception
            WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
        End Try
        Return (iResult > -1)
    End Function

    ''' <summary>
    ''' Loads PRIVACYRULES ordered by CODRULE into clsGdprRules objects. On any failure the list
    ''' built so far is returned, possibly empty, rather than Nothing.
    ''' </summary>
    Public Function GetGdprRules(ByVal dbtype As clsFenleTo.H2000DB) As List(Of clsGdprRules)
        Dim lstRules As New List(Of clsGdprRules)
        SyncLock m_objLockDb
            Try
                If bDbConOpenClose(True, dbtype) Then
                    Dim cmdCommand As New OleDb.OleDbCommand
                    With cmdCommand
                        .CommandText = "SELECT * FROM PRIVACYRULES ORDER BY CODRULE ASC"
                        .Connection = m_DbDic(dbtype)
                        Dim dtrResult As OleDb.OleDbDataReader = .ExecuteReader()
                        With dtrResult
                            Dim rule As clsGdprRules
                            Do While .Read()
                                ' CInt/CStr on the raw columns throw on DBNull; such a row ends
                                ' the read, the catch logs it and earlier rules are kept.
                                rule = New clsGdprRules(CInt(dtrResult("ID")), CStr(dtrResult("DESCRIZ")), CInt(dtrResult("CODRULE")), CInt(dtrResult("FKPRIVACYRULESFLAG")))
                                ' Duplicate detection uses List.Contains, so it depends on how
                                ' clsGdprRules defines equality; with default reference equality
                                ' every new object counts as distinct.
                                If Not lstRules.Contains(rule) Then
                                    lstRules.Add(rule)
                                End If
                            Loop
                            .Close()
                        End With
                    End With
                End If
                bDbConOpenClose(False, dbtype)
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                bDbConOpenClose(False, dbtype)
            End Try
        End SyncLock
        Return lstRules
    End Function


    ''' <summary>
    ''' Fills a new DataTable with whatever sSql returns. If the open fails or the query throws, the
    ''' table comes back empty but never Nothing, so callers can read Rows.Count directly, as the
    ''' bCheckExist… methods do.
    ''' </summary>
    Public Function GetQueryTable(ByVal sSql As String, ByVal dbtype As clsFenleTo.H2000DB) As DataTable
        Dim dtTableResult As New DataTable
        SyncLock m_objLockDb
            Try
                If bDbConOpenClose(True, dbtype) Then
                    Dim cmdCommand As New OleDb.OleDbCommand
                    With cmdCommand
                        .CommandText = sSql
                        .Connection = m_DbDic(dbtype)
                        ' The adapter uses the connection as opened by the previous step and
                        ' leaves it open; the close below still decides whether it is shut.
                        Dim daDb As New OleDb.OleDbDataAdapter(cmdCommand)
                        With daDb
                            .Fill(dtTableResult)
                        End With
                    End With
                End If
                bDbConOpenClose(False, dbtype)
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                bDbConOpenClose(False, dbtype)
            End Try
        End SyncLock
        Return dtTableResult
    End Function

    ''' <summary>
    ''' Collects distinct values from the first column of each row. Order follows the reader,
    ''' duplicates are skipped, and a value that can't convert to Integer raises an exception that
    ''' the catch logs, keeping the values gathered so far.
    ''' </summary>
    Public Function GetQueryList(ByVal sSql As String, ByVal dbtype As clsFenleTo.H2000DB) As List(Of Integer)
        Dim lstValues = New List(Of Integer)
        SyncLock m_objLockDb
            Try
                If bDbConOpenClose(True, dbtype) Then
                    Dim cmdCommand As New OleDb.OleDbCommand
                    With cmdCommand
                        .CommandText = sSql
                        .Connection = m_DbDic(dbtype)
                        Dim dtrResult As OleDb.OleDbDataReader = .ExecuteReader()
                        With dtrResult
                            Do While .Read()
                                ' Item(0) is an Object and is converted to Integer by late binding
                                ' for both Contains and Add. For example, rows 5, 3, 5 give [5,
                                ' 3].
                                If Not lstValues.Contains(dtrResult.Item(0)) Then
                                    lstValues.Add(dtrResult.Item(0))
                                End If
                            Loop
                            .Close()
                        End With
                    End With
                End If
                bDbConOpenClose(False, dbtype)
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                bDbConOpenClose(False, dbtype)
            End Try
        End SyncLock
        Return lstValues
    End Function

    ''' <summary>
    ''' Turns the first two columns of each row into key/value pairs. Rows with a null key, a
    ''' non-String key or a null value are dropped. For a repeated key the first row read wins.
    ''' </summary>
    Private Function GetQueryDictionary(ByVal sSql As String, ByVal dbtype As clsFenleTo.H2000DB) As Dictionary(Of String, String)
        Dim dicResults = New Dictionary(Of String, String)
        SyncLock m_objLockDb
            Try
                If bDbConOpenClose(True, dbtype) Then
                    Dim cmdCommand As New OleDb.OleDbCommand
                    With cmdCommand
                        .CommandText = sSql
                        .Connection = m_DbDic(dbtype)
                        Dim dtrResult As OleDb.OleDbDataReader = .ExecuteReader()
                        With dtrResult
                            Do While .Read()
                                ' And evaluates all three tests, but GetType works on a DBNull
                                ' value, so a null key fails the String test without throwing.
                                If Not IsDBNull(dtrResult.Item(0)) And dtrResult.Item(0).GetType Is GetType(String) And Not IsDBNull(dtrResult.Item(1)) Then
                                    If Not dicResults.ContainsKey(dtrResult.Item(0)) Then
                                        dicResults.Add(dtrResult.Item(0), dtrResult.Item(1))
                                    End If
                                End If
                            Loop
                            .Close()
                        End With
                    End With
                End If
                bDbConOpenClose(False, dbtype)
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                bDbConOpenClose(False, dbtype)
            End Try
        End SyncLock
        Return dicResults
    End Function
#End Region

#Region "Anonim Tables"
    ''' <summary>
    ''' Anonymises one H2000 table row per identifier in lstAnonim. It keeps the connection open for
    ''' the whole loop, then closes it through bForceDbClose even when the open fails. It returns
    ''' False if any statement reported -1. An empty list returns True, and a failed open also
    ''' returns True because no statement runs.
    ''' </summary>
    Public Function bAnonimDb(ByVal dbType As clsFenleTo.H2000DB, ByVal tbType As clsFenleTo.TABLETYPEH2000, ByVal lstAnonim As List(Of Integer), ByVal bRtLottery As Boolean) As Boolean

        Dim bResult As Boolean = True
        ' Must come before the loop so the close at the end of each iCheckExecuteQuery is skipped.
        ' bForceDbClose below is what clears the flag again.
        LeaveDbConnectionOpen()
        If bDbConOpenClose(True, dbType) Then
            For iArrayPos As Integer = 0 To lstAnonim.Count - 1
                ' Each identifier becomes its own statement and its own lock acquisition. A
                ' failure marks the result False but does not stop the remaining identifiers.
                If iCheckExecuteQuery(sSqlBuilder(tbType, lstAnonim(iArrayPos), bRtLottery), dbType) < 0 Then
                    bResult = False
                End If
            Next
        End If
        ' Runs regardless of the open result, so the module-wide flag is always reset on exit; an
        ' exception thrown inside the loop would skip it and leave the flag set.
        bForceDbClose(dbType)
        Return bResult

    End Function

    ''' <summary>
    ''' TERME variant keyed by plain identifiers. It uses the same open-once, force-close pattern,
    ''' and its result follows the same rules as the H2000 overload.
    ''' </summary>
    Public Function bAnonimDb(ByVal dbType As clsFenleTo.H2000DB, ByVal tbType As clsFenleTo.TABLETYPETERME, ByVal lstAnonim As List(Of Integer)) As Boolean
        Dim bResult As Boolean = True
        LeaveDbConnectionOpen()
        If bDbConOpenClose(True, dbType) Then
            For iArrayPos As Integer = 0 To lstAnonim.Count - 1
                If iCheckExecuteQuery(sSqlBuilder(tbType, lstAnonim(iArrayPos)), dbType) < 0 Then
                    bResult = False
                End If
            Next
        End If
        bForceDbClose(dbType)
        Return bResult
    End Function

    ''' <summary>
    ''' TERME variant for clsTermeAppSto items. It passes APPID as the identifier and APPMOD as the
    ''' date, so for APPANAGSTO each statement also matches DATAMOD.
    ''' </summary>
    Public Function bAnonimDb(ByVal dbType As clsFenleTo.H2000DB, ByVal tbType As clsFenleTo.TABLETYPETERME, ByVal lstAnonim As List(Of clsTermeAppSto)) As Boolean
        Dim bResult As Boolean = True
        LeaveDbConnectionOpen()
        If bDbConOpenClose(True, dbType) Then
            For iArrayPos As Integer = 0 To lstAnonim.Count - 1
                If iCheckExecuteQuery(sSqlBuilder(tbType, lstAnonim(iArrayPos).APPID, lstAnonim(iArrayPos).APPMOD), dbType) < 0 Then
                    bResult = False
                End If
            Next
        End If
        bForceDbClose(dbType)
        Return bResult
    End Function

    ''' <summary>
    ''' Builds one anonymising UPDATE for an H2000 table. For PREN with identifier 42 it yields
    ''' "UPDATE PREN SET PREN_NOME = NULL,ANONIM = True,PREN_PSSTO_CODICE = NULL,PREN_EMAIL =
    ''' NULL,PREN_COGNOME = NULL WHERE  ID = 42". The ONLYDOC variants update the same PS or PS_STO
    ''' table as their base type.
    ''' </summary>
    Private Function sSqlBuilder(ByVal tbType As clsFenleTo.TABLETYPEH2000, ByVal iIdentifierValue As Integer, ByVal bRtLottery As Boolean) As String
        Dim sbrSql As New Text.StringBuilder

        Select Case tbType
            Case clsFenleTo.TABLETYPEH2000.PS_STO, clsFenleTo.TABLETYPEH2000.PS_STOONLYDOC
                sbrSql.Append("UPDATE PS_STO SET ")
            Case clsFenleTo.TABLETYPEH2000.SCHEDE
                sbrSql.Append("UPDATE SCHEDE SET ")
            Case clsFenleTo.TABLETYPEH2000.DELSCHEDE
                sbrSql.Append("UPDATE DELSCHEDE SET ")
            Case clsFenleTo.TABLETYPEH2000.WSCHEDE
                sbrSql.Append("UPDATE WSCHEDE SET ")
            Case clsFenleTo.TABLETYPEH2000.WOFFERTE
                sbrSql.Append("UPDATE WOFFERTE SET ")
            Case clsFenleTo.TABLETYPEH2000.PREN
                sbrSql.Append("UPDATE PREN SET ")
            Case clsFenleTo.TABLETYPEH2000.PS, clsFenleTo.TABLETYPEH2000.PSONLYDOC
                sbrSql.Append("UPDATE PS SET ")
            Case clsFenleTo.TABLETYPEH2000.ROAMING
                sbrSql.Append("UPDATE ROAMING SET ")
            Case clsFenleTo.TABLETYPEH2000.MATURATI
                sbrSql.Append("UPDATE MATURATI SET ")
        End Select

        'WHERE CONDITION
        UpdateSqlBuilder(sbrSql, tbType, bRtLottery)
        ' The WHERE column depends on the table: ID for PREN and ROAMING, CODICE for the PS and
        ' PS_STO families, PROGEXT for the schede tables and MATURATI.
        sbrSql.Append(" WHERE ")
        Select Case tbType
            Case clsFenleTo.TABLETYPEH2000.PREN, clsFenleTo.TABLETYPEH2000.ROAMING
                sbrSql.Append(" ID = ")
            Case clsFenleTo.TABLETYPEH2000.PS, clsFenleTo.TABLETYPEH2000.PSONLYDOC, clsFenleTo.TABLETYPEH2000.PS_STO, clsFenleTo.TABLETYPEH2000.PS_STOONLYDOC
                sbrSql.Append(" CODICE = ")
            Case clsFenleTo.TABLETYPEH2000.SCHEDE, clsFenleTo.TABLETYPEH2000.WSCHEDE, clsFenleTo.TABLETYPEH2000.DELSCHEDE, clsFenleTo.TABLETYPEH2000.WOFFERTE, clsFenleTo.TABLETYPEH2000.MATURATI
                sbrSql.Append(" PROGEXT = ")
        End Select

        'VALUE OF IDENTIFIER
        sbrSql.Append(iIdentifierValue)
        sSqlBuilder = sbrSql.ToString
    End Function

    ''' <summary>
    ''' Builds one anonymising UPDATE for a TERME table. For APPANAGSTO with identifier 7 and a date
    ''' it yields "UPDATE APPANAGSTO SET NOME = NULL,COGNOME = NULL,CODICECLI = 0,CODICEPSSTO =
    ''' 0,CODICEPS = 0,ANONIM = True WHERE  APPID = 7 AND DATAMOD = #…#". bRtLottery is passed on,
    ''' but the TERME field list does not depend on it.
    ''' </summary>
    Private Function sSqlBuilder(ByVal tbType As clsFenleTo.TABLETYPETERME, ByVal iIdentifierValue As Integer, Optional ByVal dtData As Date? = Nothing, Optional ByVal bRtLottery As Boolean = False) As String
        Dim sbrSql As New Text.StringBuilder
        Select Case tbType
            Case clsFenleTo.TABLETYPETERME.APPANAG
                sbrSql.Append("UPDATE APPANAG SET ")
            Case clsFenleTo.TABLETYPETERME.APPANAGSTO
                sbrSql.Append("UPDATE APPANAGSTO SET ")
            Case clsFenleTo.TABLETYPETERME.CLI
                sbrSql.Append("UPDATE CLI SET ")
            Case clsFenleTo.TABLETYPETERME.APPPREN
                sbrSql.Append("UPDATE APPPREN SET ")
        End Select

        'WHERE CONDITION
        UpdateSqlBuilder(sbrSql, tbType, bRtLottery)
        sbrSql.Append(" WHERE ")
        Select Case tbType
            Case clsFenleTo.TABLETYPETERME.APPANAG
                sbrSql.Append(" APPID = ")
                sbrSql.Append(iIdentifierValue)
            Case clsFenleTo.TABLETYPETERME.APPANAGSTO
                sbrSql.Append(" APPID = ")
                sbrSql.Append(iIdentifierValue)
                ' Without a date, every APPANAGSTO row with that APPID is updated, across all of
                ' its DATAMOD versions.
                If Not IsNothing(dtData) Then
                    'DATAMOD PRESENTE SOLO IN TABELLA APPANAGSTO
                    sbrSql.Append(" AND DATAMOD = #")
                    sbrSql.Append(Format(dtData, "MM/dd/yyyy HH:mm:ss"))
                    sbrSql.Append("#")
                End If
            Case clsFenleTo.TABLETYPETERME.CLI, clsFenleTo.TABLETYPETERME.APPPREN
                sbrSql.Append(" ID = ")
                sbrSql.Append(iIdentifierValue)
        End Select

        sSqlBuilder = sbrSql.ToString
    End Function

    ''' <summary>
    ''' Appends the SET list for TERME tables. The APPANAG tables lose names and have their link
    ''' codes zeroed, and CLI and APPPREN have PROGEXT and CODICEPSSTO zeroed. Every branch ends
    ''' with ANONIM = True, so the loaders' ANONIM &lt;&gt; -1 filters skip these rows afterwards.
    ''' </summary>
    Private Sub UpdateSqlBuilder(ByRef strBuilder As Text.StringBuilder, ByVal tbType As clsFenleTo.TABLETYPETERME, ByVal bRtLottery As Boolean)
        Select Case tbType
            Case clsFenleTo.TABLETYPETERME.APPANAG, clsFenleTo.TABLETYPETERME.APPANAGSTO
                strBuilder.Append("NOME = NULL")
                strBuilder.Append(",COGNOME = NULL")
                strBuilder.Append(",CODICECLI = 0")
                strBuilder.Append(",CODICEPSSTO = 0")
                strBuilder.Append(",CODICEPS = 0")
            Case clsFenleTo.TABLETYPETERME.CLI, clsFenleTo.TABLETYPETERME.APPPREN
                strBuilder.Append("PROGEXT = 0")
                strBuilder.Append(",CODICEPSSTO = 0")
            Case Else
                strBuilder.Append("NOME = NULL")
                strBuilder.Append(",COGNOME = NULL")
                strBuilder.Append(",INDIRIZZO = NULL")
                strBuilder.Append(",CAP = NULL")
                strBuilder.Append(",CITTA = NULL")
                strBuilder.Append(",PROVINCIA = NULL")
                strBuilder.Append(",NAZIONE = NULL")
                strBuilder.Append(",NATO_IL = NULL")
                strBuilder.Append(",NATO_A = NULL")
                strBuilder.Append(",NATO_PR = NULL")
                strBuilder.Append(",NATO_NAZ = NULL")
                strBuilder.Append(",DOCTIPO = NULL")
                strBuilder.Append(",DOCNUM = NULL")
                strBuilder.Append(",DOCDATA = NULL")
                strBuilder.Append(",DOCEMESSODA = NULL")
                strBuilder.Append(",DOCCITTARILASCIO = NULL")
                strBuilder.Append(",DOCPROVRILASCIO = NULL")
                strBuilder.Append(",DOCNAZRILASCIO = NULL")
                strBuilder.Append(",CITTADINANZA = NULL")
                strBuilder.Append(",TEL_ABI = NULL")
                strBuilder.Append(",TEL_UFF = NULL")
                strBuilder.Append(",TEL_FAX = NULL")
                strBuilder.Append(",TEL_CEL = NULL")
                strBuilder.Append(",EMAIL = NULL")
        End Select

        ' Added after every branch, so a TERME update always marks the row, unlike the ONLYDOC
        ' updates on the H2000 side.
        strBuilder.Append(",ANONIM = True")

    End Sub

    ''' <summary>
    ''' Appends the SET list for H2000 tables in two passes: first a base set chosen by table, then
    ''' a larger personal-data set for every type except PSONLYDOC, PS_STOONLYDOC and MATURATI. The
    ''' first entry has no leading comma and every later one does, so the base pass must always
    ''' write at least one field.
    ''' </summary>
    Private Sub UpdateSqlBuilder(ByRef strBuilder As Text.StringBuilder, ByVal tbType As clsFenleTo.TABLETYPEH2000, ByVal bRtLottery As Boolean)

        'STANDARD FIELDS TO BE NULLIFIED FOR EVERY TABLE 
        Select Case tbType
            ' The only-document types clear just the document columns and don't set ANONIM, so
            ' those rows still pass the loaders' ANONIM <> -1 filters later.
            Case clsFenleTo.TABLETYPEH2000.PSONLYDOC, clsFenleTo.TABLETYPEH2000.PS_STOONLYDOC
                strBuilder.Append("DOCUMENTO = NULL")
                strBuilder.Append(",RILASCIATO_DA = NULL")
                strBuilder.Append(",NUMERO_DOC = NULL")
                strBuilder.Append(",DATA_DOC = NULL")
                strBuilder.Append(",CITTARILASCIO = NULL")
                strBuilder.Append(",NAZIONERILASCIO = NULL")
                strBuilder.Append(",PRRILASCIO = NULL")
            Case clsFenleTo.TABLETYPEH2000.PREN
                strBuilder.Append("PREN_NOME = NULL")
                strBuilder.Append(",ANONIM = True")
            Case clsFenleTo.TABLETYPEH2000.MATURATI
                strBuilder.Append("COGNOME = NULL")
                strBuilder.Append(",NOME = NULL")
                strBuilder.Append(",ANONIM = True")
            ' Covers PS, PS_STO, ROAMING and the schede and offer tables. These get the common
            ' name and address fields plus the ANONIM flag before their type-specific extras.
            Case Else
                strBuilder.Append("NOME = NULL")
                strBuilder.Append(",COGNOME = NULL")
                strBuilder.Append(",CAP = NULL")
                strBuilder.Append(",CITTA = NULL")
                strBuilder.Append(",RESIDENZA = NULL")
                strBuilder.Append(",ANONIM = True")
        End Select

        'GREATER FIELDS TO BE NULLIFIED FOR PERSONAL DATA TABLE
        If tbType <> clsFenleTo.TABLETYPEH2000.PSONLYDOC And tbType <> clsFenleTo.TABLETYPEH2000.PS_STOONLYDOC And tbType <> clsFenleTo.TABLETYPEH2000.MATURATI Then
            Select Case tbType
                Case clsFenleTo.TABLETYPEH2000.PS_STO
                    strBuilder.Append(",NATO_A = NULL")
                    strBuilder.Append(",NATO_IL = NULL")
                    strBuilder.Append(",DOCUMENTO = NULL")
                    strBuilder.Append(",RILASCIATO_DA = NULL")
                    strBuilder.Append(",TEL_ABI = NULL")
                    strBuilder.Append(",TEL_UFF = NULL")
                    strBuilder.Append(",TEL_FAX = NULL")
                    strBuilder.Append(",TEL_CEL = NULL")
                    strBuilder.Append(",NUMERO_DOC = NULL")
                    strBuilder.Append(",DATA_DOC = NULL")
                    strBuilder.Append(",CODFISC = NULL")
                    strBuilder.Append(",PROVINCIANASCITA = NULL")
                    strBuilder.Append(",CITTARILASCIO = NULL")
                    strBuilder.Append(",EMAIL = NULL")
                    strBuilder.Append(",PRRILASCIO = NULL")
                    strBuilder.Append(",NAZIONE = NULL")
                    strBuilder.Append(",NAZIONERILASCIO = NULL")
                    strBuilder.Append(",NAZPRNASCITA = NULL")
                    ' RTLOTTERY is cleared only on request, here for PS_STO and below for the
                    ' schede and offer tables, so it is left alone unless the caller asks.
                    If bRtLottery Then
                        strBuilder.Append(",RTLOTTERY = NULL")
                    End If
                Case clsFenleTo.TABLETYPEH2000.PS
                    strBuilder.Append(",NATO_A = NULL")
                    strBuilder.Append(",NATO_IL = NULL")
                    strBuilder.Append(",DOCUMENTO = NULL")
                    strBuilder.Append(",RILASCIATO_DA = NULL")
                    strBuilder.Append(",NUMERO_DOC = NULL")
                    strBuilder.Append(",DATA_DOC = NULL")
                    strBuilder.Append(",PROVINCIANASCITA = NULL")
                    strBuilder.Append(",CITTARILASCIO = NULL")
                    strBuilder.Append(",PRRILASCIO = NULL")
                    strBuilder.Append(",NAZIONE = NULL")
                    strBuilder.Append(",NAZIONERILASCIO = NULL")
                    strBuilder.Append(",NAZPRNASCITA = NULL")
                    strBuilder.Append(",PSSTOCODICE = NULL")
                Case clsFenleTo.TABLETYPEH2000.ROAMING
                    strBuilder.Append(",NATO_A = NULL")
                    strBuilder.Append(",NATO_IL = NULL")
                    strBuilder.Append(",PSSTO_CODICE = NULL")
                    strBuilder.Append(",CITTADINANZA = NULL")
                    strBuilder.Append(",SESSO = NULL")
                    strBuilder.Append(",PROVINCIANASCITA = NULL")
                    strBuilder.Append(",NAZIONE = NULL")
                    strBuilder.Append(",NAZPRNASCITA = NULL")
                Case clsFenleTo.TABLETYPEH2000.PREN
                    strBuilder.Append(",PREN_PSSTO_CODICE = NULL")
                    strBuilder.Append(",PREN_EMAIL = NULL")
                    strBuilder.Append(",PREN_COGNOME = NULL")
                ' Reached by SCHEDE, DELSCHEDE, WSCHEDE and WOFFERTE, which get the card, contact
                ' and tax-code columns cleared.
                Case Else
                    strBuilder.Append(",CODICEPSSTO = NULL")
                    strBuilder.Append(",INTCARTA = NULL")
                    strBuilder.Append(",TARGA = NULL")
                    strBuilder.Append(",TEL = NULL")
                    strBuilder.Append(",SCADCARTA = NULL")
                    strBuilder.Append(",TIPOCARTA = NULL")
                    strBuilder.Append(",CODICEF = NULL")
                    strBuilder.Append(",FAX = NULL")
                    strBuilder.Append(",EMAIL = NULL")
                    strBuilder.Append(",CEL = NULL")
                    strBuilder.Append(",CC_CODPREAUT = NULL")
                    strBuilder.Append(",CC_CVC = NULL")
                    strBuilder.Append(",NUMCARTA = NULL")
                    If bRtLottery Then
                        strBuilder.Append(",RTLOTTERY = NULL")
                    End If
            End Select
        End If

    End Sub

#End Region

#Region "Connection Logic Management"
    ''' <summary>
    ''' Opens the registered connection when bOpen is True, otherwise closes it unless
    ''' m_bLeaveDbOpen is set. It returns False only if that step throws, including when dbtype was
    ''' never registered. It takes no lock itself; the query helpers call it from inside theirs.
    ''' </summary>
    Private Function bDbConOpenClose(ByVal bOpen As Boolean, ByVal dbtype As clsFenleTo.H2000DB) As Boolean
        'Checking db connection and closing
        Try
            If bOpen Then
                ' Skips Open when already open, so repeated opens within a bAnonimDb batch reuse
                ' the same live connection.
                If Not m_DbDic(dbtype).State = ConnectionState.Open Then
                    m_DbDic(dbtype).Open()
                End If
            Else
                ' And is not short-circuiting, but both sides are plain comparisons, so evaluating
                ' both is harmless.
                If m_DbDic(dbtype).State <> ConnectionState.Closed And m_bLeaveDbOpen = False Then
                    m_DbDic(dbtype).Close()
                End If
            End If
        Catch ex As Exception
            WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Has no effect until bForceDbClose is called; the flag applies to every connection in the
    ''' dictionary.
    ''' </summary>
    Private Sub LeaveDbConnectionOpen()
        m_bLeaveDbOpen = True
    End Sub

    ''' <summary>
    ''' Clears the leave-open flag and closes the connection under the lock, so it waits for any
    ''' running statement to finish. It returns False only if the close or the key lookup throws;
    ''' the flag is cleared in either case.
    ''' </summary>
    Private Function bForceDbClose(ByVal dbtype As clsFenleTo.H2000DB) As Boolean
        SyncLock m_objLockDb
            Try
                m_bLeaveDbOpen = False
                If m_DbDic(dbtype).State <> ConnectionState.Closed Then
                    m_DbDic(dbtype).Close()
                End If
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
                Return False
            End Try
        End SyncLock
        Return True
    End Function

#End Region

#Region "Load Data"
    ''' <summary>
    ''' Reads PERSONALIZZA from GBDB and maps each setting to a Boolean: "1" or "-1" give True, any
    ''' other integer gives False, and a value that isn't an integer is silently left out. An empty
    ''' result or a read error gives an empty dictionary.
    ''' </summary>
    Public Function LoadSettingsH2000() As Dictionary(Of String, Boolean)
        Dim dicSettings = New Dictionary(Of String, String)
        Dim dicBoolSettings = New Dictionary(Of String, Boolean)
        Dim sSqlQuery As String

        sSqlQuery = "SELECT IMPOSTAZIONE,VALORE FROM PERSONALIZZA"
        dicSettings = GetQueryDictionary(sSqlQuery, clsFenleTo.H2000DB.GBDB)
        For Each objValue As KeyValuePair(Of String, String) In dicSettings
            If Not dicBoolSettings.ContainsKey(objValue.Key) Then
                Try
                    ' -1 is accepted alongside 1 because True in these tables and in VB's own
                    ' conversion is -1.
                    dicBoolSettings.Add(objValue.Key, (Integer.Parse(objValue.Value) = -1) Or (Integer.Parse(objValue.Value) = 1))
                Catch ex As Exception

                End Try
            End If
        Next

        Return (dicBoolSettings)

    End Function

    ''' <summary>
    ''' Returns the DESCRIZIONI name/description pairs as GetQueryDictionary filters them, with null
    ''' or non-text names dropped and the first row winning for a repeated name.
    ''' </summary>
    Public Function LoadDescriptionH2000() As Dictionary(Of String, String)
        Dim dicSettings = New Dictionary(Of String, String)
        Dim sSqlQuery As String

        sSqlQuery = "SELECT NOME,DESCRIZIONE FROM DESCRIZIONI"
        dicSettings = GetQueryDictionary(sSqlQuery, clsFenleTo.H2000DB.GBDB)

        Return (dicSettings)

    End Function

    ''' <summary>
    ''' Same as LoadDescriptionH2000, but reads IMPOSTAZIONI on the TERME connection.
    ''' </summary>
    Public Function LoadSettingsTerme() As Dictionary(Of String, String)
        Dim dicSettingsTerme = New Dictionary(Of String, String)
        Dim sSqlQuery As String
        sSqlQuery = "SELECT NOME,VALORE FROM IMPOSTAZIONI"
        dicSettingsTerme = GetQueryDictionary(sSqlQuery, clsFenleTo.H2000DB.TERME)
        Return (dicSettingsTerme)

    End Function

    ''' <summary>
    ''' Returns PS_STO rows still without the ANONIM flag, from the given database. Any code of 0 or
    ''' less, the default -1 included, disables the CODICE filter and returns every such row.
    ''' </summary>
    Public Function LoadPsStoToAnonim(ByVal db As clsFenleTo.H2000DB, Optional ByVal iCodPsSto As Integer = -1) As DataTable
        Dim dtPs As DataTable
        Dim sSqlQuery As String = "SELECT * FROM PS_STO WHERE ANONIM <> -1"
        If iCodPsSto > 0 Then
            sSqlQuery &= " AND CODICE = " & iCodPsSto
        End If
        dtPs = GetQueryTable(sSqlQuery, db)
        Return dtPs
    End Function

    ''' <summary>
    ''' Reads not-yet-flagged MATURATI rows, always from the DETTAGLI connection.
    ''' </summary>
    Public Function LoadMaturatiToAnonim() As DataTable
        Dim dtMaturati As DataTable
        Dim sSqlQuery As String = "SELECT * FROM MATURATI WHERE ANONIM <> -1"
        dtMaturati = GetQueryTable(sSqlQuery, clsFenleTo.H2000DB.DETTAGLI)

        Return dtMaturati
    End Function

    ''' <summary>
    ''' Returns the distinct CODICEPSSTO values used by SCHEDE and DELSCHEDE in GBDB and by
    ''' DELSCHEDE in the SAVE database. The SAVE database is reached through its file path in
    ''' brackets, so SAVE must be registered; otherwise DataSource is read on Nothing and throws
    ''' here, outside the helpers' catch.
    ''' </summary>
    Public Function LoadPsStoLinkedSch() As List(Of Integer)
        Dim lstValues As List(Of Integer)
        Dim sSqlQuery As String
        ' UNION removes duplicates across the three sources, and GetQueryList removes them again.
        sSqlQuery = "SELECT CODICEPSSTO FROM " & _
                        " (SELECT DISTINCT CODICEPSSTO FROM SCHEDE WHERE CODICEPSSTO IS NOT NULL " & _
                        " UNION SELECT DISTINCT CODICEPSSTO FROM  DELSCHEDE WHERE CODICEPSSTO IS NOT NULL" & _
                        " UNION SELECT DISTINCT CODICEPSSTO FROM [" & GetDbConnection(clsFenleTo.H2000DB.SAVE).DataSource & "].DELSCHEDE WHERE CODICEPSSTO IS NOT NULL)"
        lstValues = GetQueryList(sSqlQuery, clsFenleTo.H2000DB.GBDB)
        Return lstValues
    End Function

    ''' <summary>
    ''' Returns not-yet-flagged PS rows from GBDB. Each filter is added only when its code is
    ''' positive; with 0 for both codes every such row comes back.
    ''' </summary>
    Public Function LoadPsToAnonim(ByVal iCodPsSto As Integer, ByVal iCodPs As Integer) As DataTable
        Dim dtPs As DataTable
        Dim sSqlQuery As String = "SELECT * FROM PS WHERE ANONIM <> -1"
        If iCodPsSto > 0 Then
            sSqlQuery &= " AND PSSTOCODICE = " & iCodPsSto
        End If
        If iCodPs > 0 Then
            sSqlQuery &= " AND CODICE = " & iCodPs
        End If

        dtPs = GetQueryTable(sSqlQuery, clsFenleTo.H2000DB.GBDB)
        Return dtPs
    End Function

    ''' <summary>
    ''' Returns a fixed column subset of an entire schede table without filters. For a type outside
    ''' DELSCHEDE, SCHEDE and WSCHEDE no table name is appended.
    ''' </summary>
    Public Function LoadPsSchede(ByVal schType As clsFenleTo.TABLETYPEH2000, hdb As clsFenleTo.H2000DB) As DataTable

        Dim dtSchede As DataTable
        Dim sSqlQuery As String = "SELECT PROGEXT,TIPOSC,PROGRESSIVO,PROG_S,DATA_P_GEN,CODICEPSSTO FROM "
        Select Case schType
            Case clsFenleTo.TABLETYPEH2000.DELSCHEDE
                sSqlQuery &= "DELSCHEDE"
            Case clsFenleTo.TABLETYPEH2000.SCHEDE
                sSqlQuery &= "SCHEDE"
            Case clsFenleTo.TABLETYPEH2000.WSCHEDE
                sSqlQuery &= "WSCHEDE"
        End Select

        dtSchede = GetQueryTable(sSqlQuery, hdb)
        Return dtSchede

    End Function

    ''' <summary>
    ''' Returns not-yet-flagged ROAMING rows, filtered on PSSTO_CODICE when the code is positive.
    ''' </summary>
    Public Function LoadRoamingToAnonim(ByVal iCodPsSto As Integer) As DataTable
        Dim dtRoaming As DataTable
        Dim sSqlQuery As String = "SELECT * FROM ROAMING WHERE ANONIM <> -1"
        If iCodPsSto > 0 Then
            sSqlQuery &= " AND PSSTO_CODICE = " & iCodPsSto
        End If

        dtRoaming = GetQueryTable(sSqlQuery, clsFenleTo.H2000DB.GBDB)
        Return dtRoaming
    End Function

    ''' <summary>
    ''' Returns not-yet-flagged rows of one schede or offer table whose reference date is on or
    ''' before today, optionally narrowed by a positive PS_STO code and PROGEXT.
    ''' </summary>
    Public Function LoadSchedeToAnonim(ByVal schType As clsFenleTo.TABLETYPEH2000, hdb As clsFenleTo.H2000DB, ByVal iCodPsSto As Integer, ByVal iProgext As Integer) As DataTable

        Dim dtSchede As DataTable
        Dim sSqlQuery As String = "SELECT * FROM "
        Select Case schType
            Case clsFenleTo.TABLETYPEH2000.DELSCHEDE
                sSqlQuery &= "DELSCHEDE"
            Case clsFenleTo.TABLETYPEH2000.SCHEDE
                sSqlQuery &= "SCHEDE"
            Case clsFenleTo.TABLETYPEH2000.WSCHEDE
                sSqlQuery &= "WSCHEDE"
            Case clsFenleTo.TABLETYPEH2000.WOFFERTE
                sSqlQuery &= "WOFFERTE"
        End Select

        ' Leading and trailing spaces let the optional AND clauses be appended directly.
        sSqlQuery &= " WHERE ANONIM <> -1 "

        If iCodPsSto > 0 Then
            sSqlQuery &= " AND CODICEPSSTO = " & iCodPsSto
        End If
        If iProgext > 0 Then
            sSqlQuery &= " AND PROGEXT = " & iProgext
        End If
        ' DELSCHEDE is compared on DATAMODIF, every other table on DATA_P_GEN. DateValue strips
        ' the time, so the limit is today's date at midnight. For example, a record stamped 10:00
        ' today is excluded unless its stored value has no time part.
        Select Case schType
            Case clsFenleTo.TABLETYPEH2000.DELSCHEDE
                sSqlQuery &= " AND DATAMODIF <= #" & Format(DateValue(Now), "MM/dd/yyyy") & "#"
            Case Else
                sSqlQuery &= " AND DATA_P_GEN <= #" & Format(DateValue(Now), "MM/dd/yyyy") & "#"
        End Select

        dtSchede = GetQueryTable(sSqlQuery, hdb)
        Return dtSchede

    End Function

    ''' <summary>
    ''' Returns every signature joined with its rule links. A signature with three rules yields
    ''' three rows, and one with none yields a single row with null link columns.
    ''' </summary>
    Public Function LoadConsents(ByVal dbType As clsFenleTo.H2000DB) As DataTable
        Dim dtPrivacyConsent As DataTable
        ' PRIVACYSIGN.ID is repeated as IDSIGN so the signature id has its own name among the
        ' columns that * brings in from both tables.
        Dim sSqlQuery As String = "SELECT PRIVACYSIGN.ID AS IDSIGN,* FROM PRIVACYSIGN LEFT JOIN PRIVACYSIGN_PRIVACYRULES ON PRIVACYSIGN.ID = PRIVACYSIGN_PRIVACYRULES.FKSIGNPRIVACY"

        dtPrivacyConsent = GetQueryTable(sSqlQuery, dbType)

        Return dtPrivacyConsent
    End Function
    '==========================================================================================================================================
    '      Query per anonimizzare Pren,Edea,Offerta relazionati a Preautorizzazione
    '==========================================================================================================================================
    Public Function LoadPrenEdeaToAnonim(ByVal iCodPsSto As Integer) As DataTable
        ' Loads not-yet-flagged PREN rows with their offers' DEFAULT column and linked schede. The
        ' left joins keep a PREN without offers as one row with nulls. A PREN with several
        ' offer/scheda combinations appears once per combination.
        Dim dtSchede As DataTable
        Dim sSqlQuery As String = "SELECT PREN.*,PRENSCHEDE.*,PRENOFFERTA.DEFAULT FROM (PREN LEFT JOIN PRENOFFERTA ON PREN.ID = PRENOFFERTA.PREN_ID) LEFT JOIN PRENSCHEDE ON PRENSCHEDE.PRENOFFERTA_ID = PRENOFFERTA.ID"

        sSqlQuery &= " WHERE PREN.ANONIM <> -1 "

        If iCodPsSto > 0 Then
            sSqlQuery &= " AND PREN.PREN_PSSTO_CODICE = " & iCodPsSto
        End If
        dtSchede = GetQueryTable(sSqlQuery, clsFenleTo.H2000DB.GBDB)
        Return dtSchede

    End Function

    ''' <summary>
    ''' Returns a whole schede or offer table, or only the rows with one PROGEXT when iProgext is
    ''' positive; there is no ANONIM filter.
    ''' </summary>
    Public Function LoadSchede(ByVal schType As clsFenleTo.TABLETYPEH2000, hdb As clsFenleTo.H2000DB, Optional ByVal iProgext As Integer = -1) As DataTable
        Dim dtSchede As DataTable
        Dim sSqlQuery As String = "SELECT * FROM "
        Select Case schType
            Case clsFenleTo.TABLETYPEH2000.DELSCHEDE
                sSqlQuery &= "DELSCHEDE"
            Case clsFenleTo.TABLETYPEH2000.SCHEDE
                sSqlQuery &= "SCHEDE"
            Case clsFenleTo.TABLETYPEH2000.WSCHEDE
                sSqlQuery &= "WSCHEDE"
            Case clsFenleTo.TABLETYPEH2000.WOFFERTE
                sSqlQuery &= "WOFFERTE"
        End Select
        If iProgext > 0 Then
            sSqlQuery &= " WHERE PROGEXT=" & iProgext
        End If
        dtSchede = GetQueryTable(sSqlQuery, hdb)
        Return dtSchede
    End Function

    ''' <summary>
    ''' Returns the schede or offer rows that have a non-zero CODICEPSSTO, optionally only those for
    ''' one positive code.
    ''' </summary>
    Public Function LoadSchedePsStoSchede(ByVal schType As clsFenleTo.TABLETYPEH2000, hdb As clsFenleTo.H2000DB, Optional ByVal iCodPsSto As Integer = -1) As DataTable
        Dim dtSchede As DataTable
        Dim sSqlQuery As String = "SELECT PROGEXT,DATA_P_GEN,DATAMODIF,CODICEPSSTO FROM "
        Select Case schType
            Case clsFenleTo.TABLETYPEH2000.DELSCHEDE
                sSqlQuery &= "DELSCHEDE"
            Case clsFenleTo.TABLETYPEH2000.SCHEDE
                sSqlQuery &= "SCHEDE"
            Case clsFenleTo.TABLETYPEH2000.WSCHEDE
                sSqlQuery &= "WSCHEDE"
            Case clsFenleTo.TABLETYPEH2000.WOFFERTE
                sSqlQuery &= "WOFFERTE"

        End Select
        sSqlQuery &= " WHERE (CODICEPSSTO IS NOT NULL AND CODICEPSSTO <> 0)"
        If iCodPsSto > 0 Then
            sSqlQuery &= " AND CODICEPSSTO = " & iCodPsSto
        End If
        dtSchede = GetQueryTable(sSqlQuery, hdb)
        Return dtSchede
    End Function

    ''' <summary>
    ''' Returns not-yet-flagged TERME guest rows joined to their stay and booking data, either
    ''' current (APPANAG) or historical (APPANAGSTO). The historical joins also match DATAMOD, so
    ''' each version pairs only with the stay and booking rows of the same version.
    ''' </summary>
    Public Function LoadAppToAnonim(ByVal schType As clsFenleTo.TABLETYPETERME, hdb As clsFenleTo.H2000DB, ByVal iCodCli As Integer) As DataTable
        Dim dtSchede As DataTable
        Dim sSqlQuery As String = ""
        Select Case schType
            Case clsFenleTo.TABLETYPETERME.APPANAG
                sSqlQuery = "SELECT APP.ID AS ID,APPPREN.ID AS APPPRENID,COGNOME,NOME,CODICECLI,INIZIO,FINE,APPANAG.CODICEPSSTO,APPANAG.CODICEPS,APPPREN.CODICEPSSTO AS PRENCODICEPSSTO,APPPREN.PROGEXT AS PRENPROGEXT,APPPREN.CONTOFATTO FROM "
                sSqlQuery &= "(APPANAG LEFT JOIN APP ON APPANAG.APPID = APP.ID) LEFT JOIN APPPREN ON APPPREN.ID = APP.APPPRENID"
                sSqlQuery &= " WHERE APPANAG.ANONIM <> -1 "
            Case clsFenleTo.TABLETYPETERME.APPANAGSTO
                sSqlQuery = "SELECT APPSTO.ID,APPPRENSTO.ID AS APPPRENID,APPSTO.DATAMOD AS DATAMOD,COGNOME,NOME,CODICECLI,INIZIO,FINE,APPANAGSTO.CODICEPSSTO,APPANAGSTO.CODICEPS,APPPRENSTO.CODICEPSSTO AS PRENCODICEPSSTO,APPPRENSTO.PROGEXT AS PRENPROGEXT,APPPRENSTO.CONTOFATTO FROM "
                sSqlQuery &= "(APPANAGSTO LEFT JOIN APPSTO ON APPANAGSTO.APPID = APPSTO.ID AND APPANAGSTO.DATAMOD = APPSTO.DATAMOD) LEFT JOIN APPPRENSTO ON APPPRENSTO.ID = APPSTO.APPPRENID AND APPPRENSTO.DATAMOD = APPSTO.DATAMOD"
                sSqlQuery &= " WHERE APPANAGSTO.ANONIM <> -1 "
        End Select

        ' The CODICECLI filter is appended only for a positive client code.
        If iCodCli > 0 Then
            sSqlQuery &= " AND CODICECLI = " & iCodCli
        End If
        ' Historical rows are cut on APPSTO.DATAMOD, current rows on FINE, both compared with the
        ' current date and time. For example, a stay ending later today is excluded until that
        ' time passes.
        Select Case schType
            Case clsFenleTo.TABLETYPETERME.APPANAGSTO
                sSqlQuery &= " AND APPSTO.DATAMOD <= #" & Format(Now(), "MM/dd/yyyy HH:mm:ss") & "#"
            Case Else
                sSqlQuery &= " AND FINE <= #" & Format(Now(), "MM/dd/yyyy HH:mm:ss") & "#"
        End Select
        dtSchede = GetQueryTable(sSqlQuery, hdb)
        Return dtSchede
    End Function

    ''' <summary>
    ''' Like LoadAppToAnonim but with no ANONIM, client or date filter and fewer columns, so it also
    ''' returns already anonymised rows.
    ''' </summary>
    Public Function LoadApp(ByVal schType As clsFenleTo.TABLETYPETERME, hdb As clsFenleTo.H2000DB) As DataTable
        Dim dtSchede As DataTable
        Dim sSqlQuery As String = ""
        Select Case schType
            Case clsFenleTo.TABLETYPETERME.APPANAG
                sSqlQuery = "SELECT APP.ID AS ID,COGNOME,NOME,CODICECLI,INIZIO,FINE FROM "
                sSqlQuery &= "(APPANAG LEFT JOIN APP ON APPANAG.APPID = APP.ID) LEFT JOIN APPPREN ON APPPREN.ID = APP.APPPRENID"
            Case clsFenleTo.TABLETYPETERME.APPANAGSTO
                sSqlQuery = "SELECT APPSTO.ID,APPSTO.DATAMOD AS DATAMOD,COGNOME,NOME,CODICECLI,INIZIO,FINE FROM "
                sSqlQuery &= "(APPANAGSTO LEFT JOIN APPSTO ON APPANAGSTO.APPID = APPSTO.ID AND APPANAGSTO.DATAMOD = APPSTO.DATAMOD) LEFT JOIN APPPRENSTO ON APPPRENSTO.ID = APPSTO.APPPRENID AND APPPRENSTO.DATAMOD = APPSTO.DATAMOD"
        End Select

        dtSchede = GetQueryTable(sSqlQuery, hdb)
        Return dtSchede
    End Function

    ''' <summary>
    ''' Returns ID and DATACREA of CLI rows still without the ANONIM flag, optionally only the one
    ''' with a positive ID.
    ''' </summary>
    Public Function LoadCliToAnonim(ByVal hdb As clsFenleTo.H2000DB, ByVal iCodCli As Integer) As DataTable
        Dim dtSchede As DataTable
        Dim sSqlQuery As String = ""

        sSqlQuery = "SELECT ID,DATACREA FROM CLI WHERE ANONIM <> -1"

        If iCodCli > 0 Then
            sSqlQuery &= " AND ID = " & iCodCli
        End If

        dtSchede = GetQueryTable(sSqlQuery, hdb)
        Return dtSchede
    End Function

    ''' <summary>
    ''' A PROGEXT of 0 or less drops the filter in LoadSchede, so the check then reports whether the
    ''' table has any rows at all. A failed query gives an empty table and so False.
    ''' </summary>
    Public Function bCheckExistScheda(ByVal dbType As clsFenleTo.H2000DB, ByVal tbType As clsFenleTo.TABLETYPEH2000, ByVal iProgext As Integer) As Boolean
        Dim dtSchede As DataTable = LoadSchede(tbType, dbType, iProgext)
        Return dtSchede.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Always queries GBDB. A failed query reads as "not found" because GetQueryTable returns an
    ''' empty table.
    ''' </summary>
    Public Function bCheckExistPS(ByVal iCodPs As Integer) As Boolean
        Dim dtPs As DataTable = GetQueryTable("SELECT CODICE FROM PS WHERE CODICE = " & iCodPs, clsFenleTo.H2000DB.GBDB)
        Return dtPs.Rows.Count > 0
    End Function

    Public Function bCheckExistPSSTO(ByVal dbType As clsFenleTo.H2000DB, ByVal iCodPsSto As Integer) As Boolean
        Dim dtPsSto As DataTable = GetQueryTable("SELECT CODICE FROM PS_STO WHERE CODICE = " & iCodPsSto, dbType)
        Return dtPsSto.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Null-tolerant readers for row values: DBNull or Nothing becomes "", False, 0 or the default
    ''' Date, and anything else is converted with the matching VB cast.
    ''' </summary>
    Public Function sStringField(ByVal Campo As Object) As String
        Dim sFieldReturn As String = ""
        If Not IsDBNull(Campo) And Not IsNothing(Campo) Then
            sFieldReturn = CStr(Campo)
        End If
        Return sFieldReturn
    End Function

    Public Function bBooleanField(ByVal Campo As Object) As Boolean
        Dim bFieldReturn As Boolean = False
        If Not IsDBNull(Campo) And Not IsNothing(Campo) Then
            bFieldReturn = CBool(Campo)
        End If
        Return bFieldReturn
    End Function
    ''' <summary>
    ''' Converts through a string, so "12" gives 12, while text that isn't numeric throws to the
    ''' caller.
    ''' </summary>
    Public Function iIntField(ByVal Campo As Object) As Integer
        Dim sFieldReturn As String = CStr(0)
        If Not IsDBNull(Campo) And Not IsNothing(Campo) Then
            sFieldReturn = CStr(Campo)
        End If
        Return CInt(sFieldReturn)
    End Function
    Public Function dtDateField(ByVal Campo As Object) As Date
        Dim dtFieldReturn As Date
        If Not IsDBNull(Campo) And Not IsNothing(Campo) Then
            dtFieldReturn = CDate(Campo)
        End If
        Return dtFieldReturn
    End Function

#End Region

End Module
