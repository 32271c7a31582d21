' Runs a background worker that, once a minute, reloads settings, anonymizes personal data in
' either the H2000 or the Terme Access databases, and then clears registered XML folders. Each
' step first takes a named lock in the database folder and checks its stored last-run date:
' anonymization runs every 24 hours, and XML clearing runs every GDPRGGFREEXML days. The date is
' written back only when the step returns True. Anonymization loads the candidate rows of each
' table, attaches the latest linked card or appointment to each row, and runs a per-table check of
' retention days and signed consent rules. It then passes the collected IDs to bAnonimDb. Calls
' with bOblio set skip the consent checks and record the IDs they could not anonymize in member
' lists, which sMessageNotAnonim reports and ClearNotAnonim resets.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Data.OleDb
Imports FenleTo.modDati

''' <summary>
''' Exposes the class to COM under the three GUID constants declared below, so its public members
''' form the COM interface and events identity seen by callers.
''' </summary>
<ComClass(clsFenleTo.ClassId, clsFenleTo.InterfaceId, clsFenleTo.EventsId)>
Public Class clsFenleTo
    ''' <summary>
    ''' Selects which registered OleDb connection a call works on; the same value is passed to
    ''' GetDbConnection, AddDbConn, the lock folder lookup and the module's loaders and bAnonimDb.
    ''' </summary>
    Enum H2000DB
        GBDB
        SAVE
        TERME
        DETTAGLI
        PSSTO32
    End Enum

    ''' <summary>
    ''' Table kinds for the H2000 side, passed to the loaders and to bAnonimDb; the ONLYDOC kinds
    ''' carry the rows that failed the full check but passed the document-only check.
    ''' </summary>
    Enum TABLETYPEH2000
        SCHEDE
        WSCHEDE
        DELSCHEDE
        PS_STO
        PS
        ROAMING
        WOFFERTE
        PREN
        PSONLYDOC
        MATURATI
        PS_STOONLYDOC
    End Enum

    ''' <summary>
    ''' Table kinds for the Terme side: clients, current appointments, appointment history and the
    ''' two reservation tables, each passed to the loaders and to bAnonimDb.
    ''' </summary>
    Enum TABLETYPETERME
        CLI
        APPANAG
        APPANAGSTO
        APPPREN
        APPPRENSTO
    End Enum

    ''' <summary>
    ''' The codes that PRIVACYSIGN_PRIVACYRULES stores in FKCODRULES, so the values must stay.
    ''' </summary>
    Enum RULES
        ''' <summary>
        ''' Only these three codes are examined by the checks; a SIGN of -1 on one of them blocks
        ''' anonymization while the newest consent is still within its SIGNGG days.
        ''' </summary>
        RULEARCHIVIAZIONE = 1
        RULEMARKETING = 2
        RULEKEEPDOC = 3
    End Enum

    ''' <summary>
    ''' The numeric value of each member is appended to GDPRANONIMI to form a Terme setting key, for
    ''' example ANONIMCLI (2) gives "GDPRANONIMI2", so reordering the members changes which setting
    ''' is read.
    ''' </summary>
    Enum ANONIMITERME
        ANONIMAPP
        ANONIMAPPCONTO
        ANONIMCLI
        ANONIMAPPSTO
    End Enum

    ''' <summary>
    ''' As with ANONIMITERME, each member's position becomes the suffix of an H2000 setting key, for
    ''' example ANONIMIRTLOTTERY (12) gives "GDPRANONIMI12"; members must not be reordered or
    ''' inserted in the middle.
    ''' </summary>
    Enum ANONIMIH2000
        ANONIMISCHEDE
        ANONIMIWSCHEDE
        ANONIMIDELSCHEDE
        ANONIMIDELSCHEDESAVE
        ANONIMIPSSTO
        ANONIMIPS
        ANONIMISTORICO
        ANONIMIROAMING
        ANONIMISCHEDECONTOFATTO
        ANONIMIWOFFERTE
        ANONIMIPRENEDEA
        ANONIMIMATURATI
        ANONIMIRTLOTTERY
    End Enum

    ''' <summary>
    ''' The worker thread; Nothing until GdprThreadStartAsync creates it, and set back to Nothing by
    ''' the worker itself when its loop ends, which allows a later restart.
    ''' </summary>
    Private m_thr As Thread
    ''' <summary>
    ''' Stop request read at the top of each loop pass; a stop therefore takes effect only after the
    ''' current pass and its 60-second sleep have finished.
    ''' </summary>
    Private m_bStop As Boolean
    ''' <summary>
    ''' Chooses the Terme branch over the H2000 branch in every method that tests it; set through
    ''' ISTERME before starting the thread.
    ''' </summary>
    Private m_bTerme As Boolean
    ''' <summary>
    ''' H2000 on/off options keyed by setting name, read through bH2000Setting; LoadConfigH2000
    ''' replaces the whole dictionary rather than editing it.
    ''' </summary>
    Private m_dicOpzH2000 As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' H2000 text values such as GDPRGGPERS, GDPRGGPSISTAT and GDPRGGFREEXML, read through
    ''' sH2000Des and parsed by the callers.
    ''' </summary>
    Private m_dicDescrH2000 As Dictionary(Of String, String)
    ''' <summary>
    ''' Terme options kept as strings; the same dictionary serves both flags through bTermeSetting
    ''' and text values through sTermeDes.
    ''' </summary>
    Private m_dicOpzTerme As Dictionary(Of String, String)
    ''' <summary>
    ''' Folders cleared by bFreeFileXml in insertion order; AddFreeFilePathFolder keeps at most one
    ''' entry per path.
    ''' </summary>
    Private m_lstFoldersToFree As New List(Of clsFreeFolder)

    ''' <summary>
    ''' COM identities used by the ComClass attribute; registered clients depend on these exact
    ''' values, so they must not change.
    ''' </summary>
    Public Const InterfaceId As String = "0dbb04f8-3879-4b42-b978-5efb6a39b9a4"
    Public Const EventsId As String = "e57503b1-9e7e-4db9-bd43-070662d90474"
    Public Const ClassId As String = "bc8dbefd-2663-48aa-bd58-7b76ba0f0cbe"

    Public Const GDPR As String = "GDPR"
    ''' <summary>
    ''' Prefix of the per-table anonymization setting keys; the enum value is appended to it.
    ''' </summary>
    Public Const GDPRANONIMI As String = "GDPRANONIMI"
    Public Const GDPRPERSPWD As String = "GDPRPERSPWD"

    ''' <summary>
    ''' Serializes the replacement of the settings dictionaries, since both the worker thread and
    ''' public calls such as bFreeFileXml reload them.
    ''' </summary>
    Private m_objLock As New Object
    ''' <summary>
    ''' These lists of IDs that could not be anonymized are filled only during runs with bOblio set.
    ''' They persist across calls until ClearNotAnonim replaces them, and sMessageNotAnonim builds
    ''' its text from whichever of them are non-empty.
    ''' </summary>
    Dim m_lstNotAnonimPs As New List(Of Integer)
    Dim m_lstNotAnonimPsOnlyDoc As New List(Of Integer)
    Dim m_lstNotAnonimRoaming As New List(Of Integer)
    Dim m_lstNotAnonimPsSto As New List(Of Integer)
    Dim m_lstNotAnonimPsSto32 As New List(Of Integer)
    Dim m_lstNotAnonimPsStoOnlyDoc As New List(Of Integer)
    Dim m_lstNotAnonimPsSto32OnlyDoc As New List(Of Integer)
    Dim m_lstNotAnonimSchede As New List(Of Integer)
    Dim m_lstNotAnonimDelSchede As New List(Of Integer)
    Dim m_lstNotAnonimDelSchedeSave As New List(Of Integer)
    Dim m_lstNotAnonimWSchede As New List(Of Integer)
    Dim m_lstNotAnonimWOfferte As New List(Of Integer)
    Dim m_lstNotPrenOfferte As New List(Of Integer)
    Dim m_lstNotMaturati As New List(Of Integer)

    ''' <summary>
    ''' Starts the worker only when no thread object exists and the connection for the current mode
    ''' (Terme or GBDB) is registered; otherwise it logs and returns without starting.
    ''' </summary>
    Public Sub GdprThreadStartAsync()
        ' A second call while a thread object still exists is ignored, including after a stop
        ' request until the worker has cleared m_thr.
        If Not IsNothing(m_thr) Then Return

        If m_bTerme Then
            If IsNothing(GetDbConnection(H2000DB.TERME)) Then
                ' With no connection there is no database folder to log into, so the error is
                ' written next to the application instead.
                SetLogFolderPath(AppDomain.CurrentDomain.BaseDirectory)
                WriteLog("Impossibile aprire la connessione con il database Terme.mdb!", True)
                Return
            End If
        Else
            If IsNothing(GetDbConnection(H2000DB.GBDB)) Then
                SetLogFolderPath(AppDomain.CurrentDomain.BaseDirectory)
                WriteLog("Impossibile aprire la connessione con il database H2000n32.mdb!", True)
                Return
            End If
        End If


        ' Reset before starting so that an earlier GdprThreadStop does not end the new worker on
        ' its first check.
        m_bStop = False
        m_thr = New Thread(New ThreadStart(AddressOf Handle_GdprThreadStartAsync))
        ' Background thread, so it does not keep the host process alive on exit.
        m_thr.IsBackground = True
        m_thr.Start()
    End Sub

    ''' <summary>
    ''' Worker loop: reloads settings, runs anonymization, then clears XML folders under the GDPRXML
    ''' lock, and sleeps a minute between passes until m_bStop is set.
    ''' </summary>
    Private Sub Handle_GdprThreadStartAsync()
        Dim typeTmp As H2000DB
        If m_bTerme Then
            typeTmp = H2000DB.TERME
        Else
            typeTmp = H2000DB.GBDB
        End If
        ' The database type is fixed at thread start, so the log folder and the XML lock folder
        ' stay those of the connection chosen then.
        SetLogFolderPath(IO.Path.GetDirectoryName(GetDbConnection(typeTmp).DataSource))
        Do Until m_bStop
            If m_bTerme Then
                LoadConfigTerme()
            Else
                LoadConfigH2000()
            End If

            ' Called on every pass; bAnonimStart inside it limits the real work to once per 24
            ' hours, so most passes only take and release the lock.
            bGdprAnonimDatabase()

            ' The named lock in the database folder keeps a second process from clearing the same
            ' folders at the same time; if the lock is busy, this pass skips the XML step.
            If bLockFunction("GDPRXML", IO.Path.GetDirectoryName(GetDbConnection(typeTmp).DataSource), False, 0L) Then
                If bStartFreeFile() Then
                    If bFreeFileXml(typeTmp) Then
                        ' The date is stored only on success, so a failed clearing is attempted
                        ' again on the next pass a minute later.
                        UpdateLastFreeXmlDate(typeTmp)
                    End If
                End If
                ' Released whether or not any clearing was done, but only on the branch where the
                ' lock was taken.
                bUnlockFunction("GDPRXML")
            End If

            ' The fixed one-minute pause also bounds how long GdprThreadStop waits to take effect.
            Thread.Sleep(60000)
        Loop
        ' Clearing the reference makes bGdprThreadAlive report False and lets GdprThreadStartAsync
        ' start a new worker.
        m_thr = Nothing
    End Sub

    ''' <summary>
    ''' Runs one anonymization pass for the current mode under a mode-specific lock name (GDPRTERME
    ''' or GDPRH2000) in the database folder. It starts only when bAnonimStart accepts the stored
    ''' last date, and it stores a new date only when the pass returns True, so a failed pass is
    ''' retried a minute later.
    ''' </summary>
    Private Sub bGdprAnonimDatabase()
        Dim iTypeDb As H2000DB
        Dim sLockFld As String
        If m_bTerme Then
            iTypeDb = H2000DB.TERME
            sLockFld = "GDPRTERME"
        Else
            iTypeDb = H2000DB.GBDB
            sLockFld = "GDPRH2000"
        End If
        If bLockFunction(sLockFld, IO.Path.GetDirectoryName(GetDbConnection(iTypeDb).DataSource), False, 0L) Then
            ' Nothing means no run has been recorded, which bAnonimStart treats as due at once.
            Dim dtLastDate As Nullable(Of DateTime) = GetLastAnonimDate(iTypeDb)
            If bAnonimStart(dtLastDate) Then
                If m_bTerme Then
                    If bGdprAnonimTerme() Then
                        UpdateLastAnonimDate(iTypeDb)
                    End If
                Else
                    If bGdprAnonimH2000() Then
                        UpdateLastAnonimDate(iTypeDb)
                    End If
                End If
            End If
            ' Released on every path once the lock was taken, even when the run was not due or
            ' failed.
            bUnlockFunction(sLockFld)
        End If
    End Sub

    ''' <summary>
    ''' Reports whether the worker thread exists and is still running; returns False before the
    ''' first start and after the worker has cleared m_thr.
    ''' </summary>
    Public Function bGdprThreadAlive() As Boolean
        If Not IsNothing(m_thr) Then Return m_thr.IsAlive

        Return False
    End Function

    ''' <summary>
    ''' Only raises the stop flag and returns at once; it does not wait for the worker, which
    ''' finishes its current pass and sleep first.
    ''' </summary>
    Public Sub GdprThreadStop()
        If IsNothing(m_thr) Then Return
        m_bStop = True
    End Sub

    ''' <summary>
    ''' Anonymizes the H2000 tables section by section in a fixed order. Each section loads
    ''' candidate rows, filters them through its check and hands the accepted IDs to bAnonimDb. A
    ''' section runs when its GDPRANONIMI setting is on, or always when bOblio is set. Per-call
    ''' lists hold the IDs to anonymize, while refused IDs go to the member lists. Returns False
    ''' when any step throws.
    ''' </summary>
    Public Function bGdprAnonimH2000(Optional iCodPsSto As Integer = -1, Optional bOblio As Boolean = False) As Boolean
        ' Per-call collections of IDs to anonymize, one per table kind, each handed to bAnonimDb
        ' right after its section fills it.
        Dim lstAnonimPsTmp As New List(Of Integer)
        Dim lstAnonimPsOnlyDocTmp As New List(Of Integer)
        Dim lstAnonimRoamingTmp As New List(Of Integer)
        Dim lstAnonimPsStoTmp As New List(Of Integer)
        Dim lstAnonimPsSto32Tmp As New List(Of Integer)
        Dim lstAnonimPsStoOnlyDocTmp As New List(Of Integer)
        Dim lstAnonimPsSto32OnlyDocTmp As New List(Of Integer)
        Dim lstAnonimSchedeTmp As New List(Of Integer)
        Dim lstAnonimDelSchedeTmp As New List(Of Integer)
        Dim lstAnonimDelSchedeSaveTmp As New List(Of Integer)
        Dim lstAnonimWSchedeTmp As New List(Of Integer)
        Dim lstAnonimWOfferteTmp As New List(Of Integer)
        Dim lstAnonimPrenOfferteTmp As New List(Of Integer)
        Dim lstAnonimMaturatiTmp As New List(Of Integer)
        Dim sOblio As String = ""

        ' Both conditions are evaluated with And. For example, iCodPsSto 57 with bOblio set gives
        ' the message suffix " Oblio (57)". The settings are reloaded because such a call can come
        ' from outside the worker, before any settings have been loaded.
        If bOblio And iCodPsSto > 0 Then
            sOblio = " Oblio (" & iCodPsSto & ")"
            LoadConfigH2000()
        End If

        Try
            WriteLog("ANONIMIZZAZIONE INIZIATA", False)
            ShowMessage("Anonimizzazione Dati Iniziata", "Attenzione!" & sOblio, MessageType.Notice, False)
            'gdpr GDPRANONIMI12 = nuovo flag indipendente dall'archiviazione dell anagrafica.
            Dim bRtLottery As Boolean = bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIRTLOTTERY)
            ' Consents are read once from GBDB and used for every section, including those that
            ' work on SAVE, DETTAGLI or PSSTO32.
            Dim dtSignedRulesH2000 As DataTable = LoadConsents(H2000DB.GBDB)
            ' Deleted cards in the SAVE database are handled first, then those in GBDB. Each call
            ' passes -1 as iProgext, so the row set depends only on iCodPsSto.
            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIDELSCHEDESAVE) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE DELSCHEDESAVE", False)
                ShowMessage("Anonimizzazione Schede Cancellate (Save)", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                AnonimSchede(dtSignedRulesH2000, TABLETYPEH2000.DELSCHEDE, H2000DB.SAVE, lstAnonimDelSchedeSaveTmp, m_lstNotAnonimDelSchedeSave, iCodPsSto, bOblio, -1)
                bAnonimDb(H2000DB.SAVE, TABLETYPEH2000.DELSCHEDE, lstAnonimDelSchedeSaveTmp, bRtLottery)
            End If

            ' Same pattern for deleted cards in the main database, with their own not-anonymized
            ' list.
            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIDELSCHEDE) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE DELSCHEDE", False)
                ShowMessage("Anonimizzazione Schede Cancellate", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                AnonimSchede(dtSignedRulesH2000, TABLETYPEH2000.DELSCHEDE, H2000DB.GBDB, lstAnonimDelSchedeTmp, m_lstNotAnonimDelSchede, iCodPsSto, bOblio, -1)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.DELSCHEDE, lstAnonimDelSchedeTmp, bRtLottery)
            End If

            ' Live cards; bCheckAnonimSchede applies the CONTO_FATTO rule only to this table kind.
            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMISCHEDE) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE SCHEDE", False)
                ShowMessage("Anonimizzazione Schede", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                AnonimSchede(dtSignedRulesH2000, TABLETYPEH2000.SCHEDE, H2000DB.GBDB, lstAnonimSchedeTmp, m_lstNotAnonimSchede, iCodPsSto, bOblio, -1)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.SCHEDE, lstAnonimSchedeTmp, bRtLottery)
            End If

            ' Offers stored as cards; they are checked on DATA_P_GEN like live cards.
            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIWOFFERTE) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE WOFFERTE", False)
                ShowMessage("Anonimizzazione Offerte Edea", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                AnonimSchede(dtSignedRulesH2000, TABLETYPEH2000.WOFFERTE, H2000DB.GBDB, lstAnonimWOfferteTmp, m_lstNotAnonimWOfferte, iCodPsSto, bOblio, -1)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.WOFFERTE, lstAnonimWOfferteTmp, bRtLottery)
            End If

            ' Waiting cards, checked on DATA_P_GEN like live cards.
            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIWSCHEDE) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE WSCHEDE", False)
                ShowMessage("Anonimizzazione Schede Waiting", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                AnonimSchede(dtSignedRulesH2000, TABLETYPEH2000.WSCHEDE, H2000DB.GBDB, lstAnonimWSchedeTmp, m_lstNotAnonimWSchede, iCodPsSto, bOblio, -1)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.WSCHEDE, lstAnonimWSchedeTmp, bRtLottery)
            End If

            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIMATURATI) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE MATURATI", False)
                ShowMessage("Anonimizzazione Maturati", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                ' Maturati rows are collected here but written through the DETTAGLI connection,
                ' unlike the other sections, which use GBDB or SAVE.
                AnonimMaturati(dtSignedRulesH2000, lstAnonimMaturatiTmp, m_lstNotMaturati, iCodPsSto, bOblio)
                bAnonimDb(H2000DB.DETTAGLI, TABLETYPEH2000.MATURATI, lstAnonimMaturatiTmp, bRtLottery)
            End If

            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIPRENEDEA) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE PRENEDEA", False)
                ShowMessage("Anonimizzazione Prenotazioni Edea", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                ' Reservations are grouped by PREN.ID, so one ID stands for all joined rows of a
                ' reservation.
                AnonimPrenOfferte(dtSignedRulesH2000, lstAnonimPrenOfferteTmp, m_lstNotPrenOfferte, iCodPsSto, bOblio)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.PREN, lstAnonimPrenOfferteTmp, bRtLottery)
            End If

            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIROAMING) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE ROOMING", False)
                ShowMessage("Anonimizzazione Rooming", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                ' Rooming rows are keyed by ID and linked to cards through PROGEXT.
                AnonimRoaming(dtSignedRulesH2000, lstAnonimRoamingTmp, m_lstNotAnonimRoaming, iCodPsSto, bOblio)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.ROAMING, lstAnonimRoamingTmp, bRtLottery)
            End If

            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIPS) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE PS", False)
                ShowMessage("Anonimizzazione PS", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                ' One call fills two lists: IDs passing the full check, and IDs that failed it but
                ' pass the document-only check; each list goes to bAnonimDb with its own table
                ' kind.
                AnonimPs(dtSignedRulesH2000, lstAnonimPsTmp, m_lstNotAnonimPs, lstAnonimPsOnlyDocTmp, m_lstNotAnonimPsOnlyDoc, iCodPsSto, bOblio, -1)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.PS, lstAnonimPsTmp, bRtLottery)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.PSONLYDOC, lstAnonimPsOnlyDocTmp, bRtLottery)
            End If

            If bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMIPSSTO) Or bOblio Then
                WriteLog("ANONIMIZZAZIONE PSSTO", False)
                ShowMessage("Anonimizzazione Ps Sto", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                ' Registry persons in GBDB go through the same two-list split as PS, with PS_STO
                ' and PS_STOONLYDOC.
                AnonimPsSto(H2000DB.GBDB, dtSignedRulesH2000, lstAnonimPsStoTmp, m_lstNotAnonimPsSto, lstAnonimPsStoOnlyDocTmp, m_lstNotAnonimPsStoOnlyDoc, iCodPsSto, bOblio)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.PS_STO, lstAnonimPsStoTmp, bRtLottery)
                bAnonimDb(H2000DB.GBDB, TABLETYPEH2000.PS_STOONLYDOC, lstAnonimPsStoOnlyDocTmp, bRtLottery)

                ' The PSSTO32 database is optional; its persons are processed only when that
                ' connection was registered through AddDbConn, and they use separate lists of
                ' their own.
                If Not IsNothing(GetDbConnection(H2000DB.PSSTO32)) Then
                    WriteLog("ANONIMIZZAZIONE PSSTO32", False)
                    ShowMessage("Anonimizzazione PsSto32", "Stato Anonimizzazione Dati" & sOblio, MessageType.Information, True)
                    AnonimPsSto(H2000DB.PSSTO32, dtSignedRulesH2000, lstAnonimPsSto32Tmp, m_lstNotAnonimPsSto32, lstAnonimPsSto32OnlyDocTmp, m_lstNotAnonimPsSto32OnlyDoc, iCodPsSto, bOblio)
                    bAnonimDb(H2000DB.PSSTO32, TABLETYPEH2000.PS_STO, lstAnonimPsSto32Tmp, bRtLottery)
                    bAnonimDb(H2000DB.PSSTO32, TABLETYPEH2000.PS_STOONLYDOC, lstAnonimPsSto32OnlyDocTmp, bRtLottery)

                End If

            End If

            WriteLog("ANONIMIZZAZIONE TERMINATA", False)
            ShowMessage("Anonimizzazione Terminata", "Attenzione!" & sOblio, MessageType.Notice, False)

        Catch ex As Exception
            WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Anonymizes the Terme tables: current appointments with their reservations, appointment
    ''' history, then clients. Unlike the H2000 run, each section depends only on its setting, even
    ''' when bOblio is set; bOblio only shortens the retention days to zero and skips the consent
    ''' checks.
    ''' </summary>
    Public Function bGdprAnonimTerme(Optional iCodCli As Integer = -1, Optional bOblio As Boolean = False) As Boolean
        Dim dtSignedRulesTerme As DataTable
        Dim dtSignedRulesTmp As DataTable = Nothing
        Try
            WriteLog("ANONIMIZZAZIONE TERME INIZIATA", False)
            ShowMessage("Anonimizzazione Dati Iniziata", "Attenzione!", MessageType.Notice, False)

            ' Terme consents are checked against client codes; the H2000 consents are loaded as
            ' well when a GBDB connection exists and are handed to bCheckAnonimApp.
            dtSignedRulesTerme = LoadConsents(H2000DB.TERME)
            ' Without a GBDB connection, dtSignedRulesTmp stays Nothing when passed on.
            If Not IsNothing(GetDbConnection(H2000DB.GBDB)) Then
                LoadConfigH2000()
                dtSignedRulesTmp = LoadConsents(H2000DB.GBDB)
            End If
            ' Loading the H2000 settings above does not refresh the Terme dictionary, so a request
            ' with bOblio set reloads it explicitly.
            If bOblio Then
                LoadConfigTerme()
            End If

            ' Per-call collections of IDs. History entries are kept as ID plus modification date
            ' pairs, because each stored version is anonymized separately.
            Dim lstAnonimApp As New List(Of Integer)
            Dim lstAnonimAppPren As New List(Of Integer)
            Dim lstAnonimAppSto As New List(Of clsTermeAppSto)
            Dim lstAnonimCli As New List(Of Integer)

            If bTermeSetting(GDPRANONIMI & ANONIMITERME.ANONIMAPP) Then
                WriteLog("ANONIMIZZAZIONE APPUNTAMENTI TERME", False)
                ShowMessage("Anonimizzazione Appuntamenti", "Stato Anonimizzazione Dati", MessageType.Information, True)

                ' An accepted appointment also queues its APPPRENID, so the linked reservation row
                ' is anonymized in the APPPREN step that follows.
                AnonimApp(dtSignedRulesTerme, dtSignedRulesTmp, TABLETYPETERME.APPANAG, H2000DB.TERME, lstAnonimApp, lstAnonimAppPren, iCodCli, bOblio)
                bAnonimDb(H2000DB.TERME, TABLETYPETERME.APPANAG, lstAnonimApp)
                bAnonimDb(H2000DB.TERME, TABLETYPETERME.APPPREN, lstAnonimAppPren)
            End If
            If bTermeSetting(GDPRANONIMI & ANONIMITERME.ANONIMAPPSTO) Then
                WriteLog("ANONIMIZZAZIONE STORICO APPUNTAMENTI TERME", False)
                ShowMessage("Anonimizzazione Storico Appuntamenti", "Stato Anonimizzazione Dati", MessageType.Information, True)
                ' Each history version is written by its own DATAMOD.
                AnonimAppSto(dtSignedRulesTerme, dtSignedRulesTmp, TABLETYPETERME.APPANAGSTO, H2000DB.TERME, lstAnonimAppSto, iCodCli, bOblio)
                ' The history list carries clsTermeAppSto items, so this bAnonimDb takes the list
                ' of ID and DATAMOD pairs instead of plain IDs.
                bAnonimDb(H2000DB.TERME, TABLETYPETERME.APPANAGSTO, lstAnonimAppSto)
            End If
            If bTermeSetting(GDPRANONIMI & ANONIMITERME.ANONIMCLI) Then
                WriteLog("ANONIMIZZAZIONE CLIENTI TERME", False)
                ShowMessage("Anonimizzazione Clienti", "Stato Anonimizzazione Dati", MessageType.Information, True)
                ' Clients run last; their check uses the newest appointment end date attached by
                ' UpdateCliLink.
                AnonimCli(dtSignedRulesTerme, TABLETYPETERME.CLI, H2000DB.TERME, lstAnonimCli, iCodCli, bOblio)
                bAnonimDb(H2000DB.TERME, TABLETYPETERME.CLI, lstAnonimCli)
            End If

            WriteLog("ANONIMIZZAZIONE TERME TERMINATA", False)
            ShowMessage("Anonimizzazione Terminata", "Attenzione!", MessageType.Notice, False)

        Catch ex As Exception
            WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Decides whether XML clearing is enabled for the current mode. The Terme setting is parsed as
    ''' an integer into a Boolean: the parsed value is copied back, so any nonzero number reads as
    ''' True and then matches the -1 comparison. Empty or non-numeric text gives False.
    ''' </summary>
    Private Function bStartFreeFile() As Boolean
        Dim bTmp As Boolean
        If m_bTerme Then
            bTmp = False
            Dim sVal As String = sTermeDes("GDPRFREEXMLON")
            If Len(sVal) > 0 Then Integer.TryParse(sVal, bTmp)
            Return (bTmp = -1 Or bTmp = 1)
        Else
            ' The H2000 mode reads the flag directly; an absent key gives False.
            Return bH2000Setting("GDPRFREEXMLON")
        End If
    End Function

    ''' <summary>
    ''' Clears every registered folder when the interval from GDPRGGFREEXML has passed since the
    ''' stored date for dbtype. It reloads the H2000 settings first, so the switch and the interval
    ''' always come from H2000 settings, even in Terme mode. Returns False if any folder reports
    ''' failure or anything throws.
    ''' </summary>
    Public Function bFreeFileXml(dbtype As H2000DB, Optional iCodPsSto As Integer = -1) As Boolean
        Dim dtLastDate As Nullable(Of DateTime)
        Dim bTmp As Boolean = True

        Try
            LoadConfigH2000()
            dtLastDate = GetLastFreeXmlDate(dbtype)
            If bFreeXmlStart(dtLastDate) Then
                WriteLog("CANCELLAZIONE STORICO XML", False)
                ShowMessage("Anonimizzazione Dati Iniziata", "Attenzione!", MessageType.Notice, False)

                If bH2000Setting("GDPRFREEXMLON") Then
                    Dim tmpClsFolder As clsFreeFolder
                    Dim i As Integer
                    ' Every folder is tried even after one fails; a failure only turns the overall
                    ' result to False.
                    For i = 0 To m_lstFoldersToFree.Count - 1
                        tmpClsFolder = m_lstFoldersToFree(i)
                        WriteLog("CANCELLAZIONE PATH:" & tmpClsFolder.FolderPath, False)
                        If Not tmpClsFolder.bClearFolder() Then
                            WriteLog("CANCELLAZIONE ERRORE PATH:" & tmpClsFolder.FolderPath, True)
                            bTmp = False
                        End If
                        WriteLog("CANCELLAZIONE ESEGUITA PATH:" & tmpClsFolder.FolderPath, False)
                        ShowMessage("Anonimizzazione Dati Iniziata", "Attenzione!", MessageType.Notice, False)
                    Next
                End If

                WriteLog("CANCELLAZIONE STORICO XML TERMINATA", False)
                ShowMessage("Anonimizzazione Dati Iniziata", "Attenzione!", MessageType.Notice, False)
            End If
        Catch ex As Exception
            WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            Return False
        End Try
        Return bTmp
    End Function

    ''' <summary>
    ''' Grants access to the database folder, then registers a JET 4.0 OleDb connection for dbType
    ''' built from the given path. The connection is created but not opened here. Returns False and
    ''' logs if either step throws.
    ''' </summary>
    Public Function AddDbConn(dbType As H2000DB, sDbPath As String) As Boolean
        Try
            AddAllSecurePathAccess(IO.Path.GetDirectoryName(sDbPath))
            AddDbConnection(dbType) = New OleDbConnection("Provider=Microsoft.JET.OLEDB.4.0;Data Source=" & sDbPath & ";Persist Security Info=False;")
        Catch ex As Exception
            WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reports whether a connection is registered for dbType; any exception from the lookup is
    ''' treated as not registered.
    ''' </summary>
    Public Function bCheckConndb(dbType As H2000DB) As Boolean
        Try
            Return Not IsNothing(GetDbConnection(dbType))
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Replaces both H2000 dictionaries together under the lock, so another loader never
    ''' interleaves between the settings and the descriptions.
    ''' </summary>
    Private Sub LoadConfigH2000()
        SyncLock m_objLock
            m_dicOpzH2000 = LoadSettingsH2000()
            m_dicDescrH2000 = LoadDescriptionH2000()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the Terme settings dictionary under the same lock used for the H2000 dictionaries.
    ''' </summary>
    Private Sub LoadConfigTerme()
        SyncLock m_objLock
            m_dicOpzTerme = LoadSettingsTerme()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Registers a folder for XML clearing unless an entry with the same path already exists; the
    ''' first registration wins, so a later call with a different filter for the same path is
    ''' ignored.
    ''' </summary>
    Public Sub AddFreeFilePathFolder(sPath As String, sFilesFilter As String, bAllFile As Boolean)
        Dim lstTmp As New List(Of clsFreeFolder)
        If Not IsNothing(m_lstFoldersToFree) Then
            Try
                ' If the lookup throws, lstTmp stays empty and the folder is added anyway.
                lstTmp = m_lstFoldersToFree.Where(Function(obj) obj.FolderPath = sPath).Select(Function(obj) obj).ToList
            Catch ex As Exception

            End Try
            If lstTmp.Count <= 0 Then
                m_lstFoldersToFree.Add(New clsFreeFolder(sPath, sFilesFilter, bAllFile))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Checks every loaded card of one table kind and collects accepted PROGEXT values. A PROGEXT
    ''' already in lstAnonim is skipped, so duplicates are checked once. A refused PROGEXT is
    ''' recorded in lstNotAnonim only when bOblio is set, and only once.
    ''' </summary>
    Private Sub AnonimSchede(dtSignedRules As DataTable, schType As TABLETYPEH2000, hdb As H2000DB, lstAnonim As List(Of Integer), lstNotAnonim As List(Of Integer), iCodPsSto As Integer, bOblio As Boolean, Optional iProgext As Integer = -1)
        Dim dtTable As DataTable = LoadSchedeToAnonim(schType, hdb, iCodPsSto, iProgext)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            If lstAnonim.Contains(iIntField(dtTable.Rows(i).Item("PROGEXT"))) Then Continue For
            If bCheckAnonimSchede(dtTable.Rows(i), dtSignedRules, schType, bOblio) Then
                lstAnonim.Add(iIntField(dtTable.Rows(i).Item("PROGEXT")))
            Else
                If bOblio Then
                    If Not lstNotAnonim.Contains(iIntField(dtTable.Rows(i).Item("PROGEXT"))) Then
                        lstNotAnonim.Add(iIntField(dtTable.Rows(i).Item("PROGEXT")))
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Two passes over registry persons, keyed by CODICE. The first applies the full check; only
    ''' the rows it refuses go to the second pass, which applies the document-only check. Within one
    ''' call a CODICE therefore lands in at most one of the two accept lists.
    ''' </summary>
    Private Sub AnonimPsSto(dbType As H2000DB, dtSignedRules As DataTable, lstAnonim As List(Of Integer), lstNotAnonim As List(Of Integer), lstAnonimDoc As List(Of Integer), lstNotAnonimDoc As List(Of Integer), iCodPsSto As Integer, bOblio As Boolean)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)

        dtTable = LoadPsStoToAnonim(dbType, iCodPsSto)
        ' These columns start as DBNull and are filled by UpdatePsStoSchedeLink; rows with no
        ' linked card keep DBNull, and the checks skip null dates.
        dtTable.Columns.Add("DATA_P_SCH", GetType(DateTime))
        dtTable.Columns.Add("DATAMODIF_SCH", GetType(DateTime))
        dtTable.Columns.Add("PROGEXT_SCH", GetType(Integer))
        dtTable.Columns.Add("PSSTOCODICE_SCH", GetType(Integer))
        UpdatePsStoSchedeLink(dtTable, iCodPsSto)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            ' A CODICE already accepted (for example from an earlier duplicate row) is not checked
            ' again.
            If lstAnonim.Contains(iIntField(dtTable.Rows(i).Item("CODICE"))) Then Continue For
            If bCheckAnonimPsSto(dtTable.Rows(i), dtSignedRules, bOblio, False) Then
                lstAnonim.Add(iIntField(dtTable.Rows(i).Item("CODICE")))
            Else
                If bOblio Then
                    If Not lstNotAnonim.Contains(iIntField(dtTable.Rows(i).Item("CODICE"))) Then
                        lstNotAnonim.Add(iIntField(dtTable.Rows(i).Item("CODICE")))
                    End If
                End If
                ' Only refused rows go on to the document-only pass.
                lstTmp.Add(dtTable.Rows(i))
            End If
        Next

        For i = 0 To lstTmp.Count - 1
            ' The document-only pass skips CODICE values already accepted into the document list.
            If lstAnonimDoc.Contains(iIntField(lstTmp(i).Item("CODICE"))) Then Continue For
            If bCheckAnonimPsSto(lstTmp(i), dtSignedRules, bOblio, True) Then
                lstAnonimDoc.Add(iIntField(lstTmp(i).Item("CODICE")))
            Else
                If bOblio Then
                    If Not lstNotAnonimDoc.Contains(iIntField(lstTmp(i).Item("CODICE"))) Then
                        lstNotAnonimDoc.Add(iIntField(lstTmp(i).Item("CODICE")))
                    End If
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Attaches to each person row the newest linked card, taken from deleted cards in SAVE,
    ''' deleted cards in GBDB, waiting cards and live cards, in that order. lstTmp holds the same
    ''' DataRow objects as the table, so writes made by SetValuePsStoSchede land in dtPsStoToAnonim.
    ''' </summary>
    Private Sub UpdatePsStoSchedeLink(ByRef dtPsStoToAnonim As DataTable, iCodPsSto As Integer)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)

        lstTmp = dtPsStoToAnonim.AsEnumerable().ToList

        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.SAVE, iCodPsSto)
        SetValuePsStoSchede(dtTable, lstTmp, TABLETYPEH2000.DELSCHEDE)
        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.GBDB, iCodPsSto)
        SetValuePsStoSchede(dtTable, lstTmp, TABLETYPEH2000.DELSCHEDE)
        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.WSCHEDE, H2000DB.GBDB, iCodPsSto)
        SetValuePsStoSchede(dtTable, lstTmp, TABLETYPEH2000.WSCHEDE)
        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.SCHEDE, H2000DB.GBDB, iCodPsSto)
        SetValuePsStoSchede(dtTable, lstTmp, TABLETYPEH2000.SCHEDE)

    End Sub

    ''' <summary>
    ''' For each person row, finds cards whose CODICEPSSTO equals the row's CODICE, sorts them
    ''' newest first, and copies the top card's date, PROGEXT and CODICEPSSTO into the _SCH columns.
    ''' It skips the copy when the stored DATA_P_SCH is later than the top card's DATA_P_GEN.
    ''' Deleted cards fill DATAMODIF_SCH, while live and waiting cards fill DATA_P_SCH.
    ''' </summary>
    Private Sub SetValuePsStoSchede(ByRef dtSchede As DataTable, ByRef lstPsTmp As List(Of DataRow), tbType As TABLETYPEH2000)
        Dim i As Integer
        Dim iCodPsSto As Integer
        Dim dtRowTmp As DataRow
        Dim dtTable As DataTable
        Dim lstTmpSecond As New List(Of DataRow)

        For i = 0 To lstPsTmp.Count - 1
            dtRowTmp = lstPsTmp(i)
            iCodPsSto = iIntField(dtRowTmp.Item("CODICE"))

            ' Reset per row so a failed query leaves an empty match instead of the previous row's
            ' cards.
            lstTmpSecond = New List(Of DataRow)
            Try
                ' Equals on the boxed field matches only when the column holds an Int32 equal to
                ' the code; DBNull values never match.
                lstTmpSecond = dtSchede.AsEnumerable().Where(Function(dtRow) dtRow.Item("CODICEPSSTO").Equals(iCodPsSto)).Select(Function(dtRow) dtRow).ToList
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            End Try

            If lstTmpSecond.Count > 0 Then
                ' CopyToDataTable copies the matches, so sorting them leaves dtSchede untouched.
                ' SortDatatable swaps in a new sorted table, and row 0 is then the newest.
                dtTable = lstTmpSecond.CopyToDataTable
                Select Case tbType
                    Case TABLETYPEH2000.WSCHEDE, TABLETYPEH2000.SCHEDE
                        SortDatatable(dtTable, "DATA_P_GEN DESC")
                    Case TABLETYPEH2000.DELSCHEDE
                        SortDatatable(dtTable, "DATAMODIF DESC")
                End Select

                Dim bContinue As Boolean = True

                If Not IsDBNull(dtRowTmp.Item("DATA_P_SCH")) Then
                    ' Example: a stored DATA_P_SCH ten days after the top card's DATA_P_GEN keeps
                    ' the earlier link; an equal date lets the new card overwrite it.
                    If dtDateField(dtRowTmp.Item("DATA_P_SCH")) > dtDateField(dtTable.Rows(0).Item("DATA_P_GEN")) Then
                        bContinue = False
                    End If
                End If

                If bContinue Then
                    Select Case tbType
                        Case TABLETYPEH2000.WSCHEDE, TABLETYPEH2000.SCHEDE
                            dtRowTmp.Item("DATA_P_SCH") = dtTable.Rows(0).Item("DATA_P_GEN")
                        Case TABLETYPEH2000.DELSCHEDE
                            dtRowTmp.Item("DATAMODIF_SCH") = dtTable.Rows(0).Item("DATAMODIF")
                    End Select
                    ' PROGEXT_SCH and PSSTOCODICE_SCH always come from the same top row as the
                    ' date, so they never mix values from different cards.
                    dtRowTmp.Item("PROGEXT_SCH") = dtTable.Rows(0).Item("PROGEXT")
                    dtRowTmp.Item("PSSTOCODICE_SCH") = dtTable.Rows(0).Item("CODICEPSSTO")
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Same as the person pass but keyed by PROGEXT, with a single check and no document-only
    ''' split. The consent check uses the registry code of the linked card found by
    ''' UpdateMaturatiSchedeLink.
    ''' </summary>
    Private Sub AnonimMaturati(dtSignedRules As DataTable, lstAnonim As List(Of Integer), lstNotAnonim As List(Of Integer), iCodPsSto As Integer, bOblio As Boolean)
        Dim dtTable As DataTable

        dtTable = LoadMaturatiToAnonim()
        dtTable.Columns.Add("DATA_P_SCH", GetType(DateTime))
        dtTable.Columns.Add("DATAMODIF_SCH", GetType(DateTime))
        dtTable.Columns.Add("PROGEXT_SCH", GetType(Integer))
        dtTable.Columns.Add("PSSTOCODICE_SCH", GetType(Integer))
        ' iCodPsSto only narrows the card loaders here; LoadMaturatiToAnonim itself takes no
        ' filter.
        UpdateMaturatiSchedeLink(dtTable, iCodPsSto)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            ' Skips a PROGEXT already accepted in this call.
            If lstAnonim.Contains(iIntField(dtTable.Rows(i).Item("PROGEXT"))) Then Continue For
            If bCheckAnonimMaturati(dtTable.Rows(i), dtSignedRules, bOblio) Then
                lstAnonim.Add(iIntField(dtTable.Rows(i).Item("PROGEXT")))
            Else
                If bOblio Then
                    If Not lstNotAnonim.Contains(iIntField(dtTable.Rows(i).Item("PROGEXT"))) Then
                        lstNotAnonim.Add(iIntField(dtTable.Rows(i).Item("PROGEXT")))
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same four-source linking as UpdatePsStoSchedeLink, in the same order, but the matching is
    ''' done by PROGEXT in SetValueMaturatiSchede.
    ''' </summary>
    Private Sub UpdateMaturatiSchedeLink(ByRef dtPsStoToAnonim As DataTable, iCodPsSto As Integer)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)

        lstTmp = dtPsStoToAnonim.AsEnumerable().ToList

        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.SAVE, iCodPsSto)
        SetValueMaturatiSchede(dtTable, lstTmp, TABLETYPEH2000.DELSCHEDE)
        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.GBDB, iCodPsSto)
        SetValueMaturatiSchede(dtTable, lstTmp, TABLETYPEH2000.DELSCHEDE)
        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.WSCHEDE, H2000DB.GBDB, iCodPsSto)
        SetValueMaturatiSchede(dtTable, lstTmp, TABLETYPEH2000.WSCHEDE)
        dtTable = LoadSchedePsStoSchede(TABLETYPEH2000.SCHEDE, H2000DB.GBDB, iCodPsSto)
        SetValueMaturatiSchede(dtTable, lstTmp, TABLETYPEH2000.SCHEDE)

    End Sub

    ''' <summary>
    ''' Mirrors SetValuePsStoSchede but matches cards to the row by PROGEXT instead of the registry
    ''' code; the sorting, the date guard and the copied columns are the same.
    ''' </summary>
    Private Sub SetValueMaturatiSchede(ByRef dtSchede As DataTable, ByRef lstPsTmp As List(Of DataRow), tbType As TABLETYPEH2000)
        Dim i As Integer
        Dim progext As Integer
        Dim dtRowTmp As DataRow
        Dim dtTable As DataTable
        Dim lstTmpSecond As New List(Of DataRow)

        For i = 0 To lstPsTmp.Count - 1
            dtRowTmp = lstPsTmp(i)
            progext = iIntField(dtRowTmp.Item("PROGEXT"))

            lstTmpSecond = New List(Of DataRow)
            Try
                ' Equals on the boxed PROGEXT matches only Int32 values equal to progext.
                lstTmpSecond = dtSchede.AsEnumerable().Where(Function(dtRow) dtRow.Item("PROGEXT").Equals(progext)).Select(Function(dtRow) dtRow).ToList
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            End Try

            If lstTmpSecond.Count > 0 Then
                dtTable = lstTmpSecond.CopyToDataTable
                Select Case tbType
                    Case TABLETYPEH2000.WSCHEDE, TABLETYPEH2000.SCHEDE
                        SortDatatable(dtTable, "DATA_P_GEN DESC")
                    Case TABLETYPEH2000.DELSCHEDE
                        SortDatatable(dtTable, "DATAMODIF DESC")
                End Select

                Dim bContinue As Boolean = True

                If Not IsDBNull(dtRowTmp.Item("DATA_P_SCH")) Then
                    If dtDateField(dtRowTmp.Item("DATA_P_SCH")) > dtDateField(dtTable.Rows(0).Item("DATA_P_GEN")) Then
                        bContinue = False
                    End If
                End If

                If bContinue Then
                    Select Case tbType
                        Case TABLETYPEH2000.WSCHEDE, TABLETYPEH2000.SCHEDE
                            dtRowTmp.Item("DATA_P_SCH") = dtTable.Rows(0).Item("DATA_P_GEN")
                        Case TABLETYPEH2000.DELSCHEDE
                            dtRowTmp.Item("DATAMODIF_SCH") = dtTable.Rows(0).Item("DATAMODIF")
                    End Select
                    dtRowTmp.Item("PROGEXT_SCH") = dtTable.Rows(0).Item("PROGEXT")
                    dtRowTmp.Item("PSSTOCODICE_SCH") = dtTable.Rows(0).Item("CODICEPSSTO")
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Two-pass check of PS rows keyed by CODICE: full check first, then the document-only check
    ''' for the rows the full check refused. iCodPs is forwarded to the loader, and the call in
    ''' bGdprAnonimH2000 passes -1.
    ''' </summary>
    Private Sub AnonimPs(dtSignedRules As DataTable, lstAnonim As List(Of Integer), lstNotAnonim As List(Of Integer), lstAnonimOnlyDoc As List(Of Integer), lstNotAnonimOnlyDoc As List(Of Integer), iCodPsSto As Integer, bOblio As Boolean, Optional iCodPs As Integer = -1)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)

        dtTable = LoadPsToAnonim(iCodPsSto, iCodPs)
        dtTable.Columns.Add("DATA_P_SCH", GetType(DateTime))
        dtTable.Columns.Add("PROGEXT_SCH", GetType(Integer))
        dtTable.Columns.Add("PSSTOCODICE_SCH", GetType(Integer))
        ' Only PS rows adds no DATAMODIF_SCH column, since their link comes only from DATA_P_GEN.
        UpdatePsSchedeLink(dtTable)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            ' A CODICE already accepted is not checked again.
            If lstAnonim.Contains(iIntField(dtTable.Rows(i).Item("CODICE"))) Then Continue For

            If bCheckAnonimPs(dtTable.Rows(i), dtSignedRules, bOblio, False) Then
                lstAnonim.Add(iIntField(dtTable.Rows(i).Item("CODICE")))
            Else
                If bOblio Then
                    If Not lstNotAnonim.Contains(iIntField(dtTable.Rows(i).Item("CODICE"))) Then
                        lstNotAnonim.Add(iIntField(dtTable.Rows(i).Item("CODICE")))
                    End If
                End If
                ' Refused rows are kept for the document-only pass.
                lstTmp.Add(dtTable.Rows(i))
            End If
        Next

        For i = 0 To lstTmp.Count - 1
            If lstAnonimOnlyDoc.Contains(iIntField(lstTmp(i).Item("CODICE"))) Then Continue For
            If bCheckAnonimPs(lstTmp(i), dtSignedRules, bOblio, True) Then
                lstAnonimOnlyDoc.Add(iIntField(lstTmp(i).Item("CODICE")))
            Else
                If bOblio Then
                    If Not lstNotAnonimOnlyDoc.Contains(iIntField(lstTmp(i).Item("CODICE"))) Then
                        lstNotAnonimOnlyDoc.Add(iIntField(lstTmp(i).Item("CODICE")))
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Links only PS rows whose TIPOSC is set, trying deleted cards in SAVE, then in GBDB, then
    ''' live cards. There is no date guard, so a later source overwrites an earlier one whenever it
    ''' finds a match. If the row filter throws, lstTmp stays empty and no row is linked.
    ''' </summary>
    Private Sub UpdatePsSchedeLink(ByRef dtPsToAnonim As DataTable)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)

        Try
            ' The typed range variable casts each element back to DataRow.
            lstTmp = (From dtRow As DataRow In dtPsToAnonim.Rows.Cast(Of Object)()
                      Where (Not IsDBNull(dtRow.Item("TIPOSC")))
                      Select dtRow).ToList
        Catch ex As Exception
        End Try
        If lstTmp.Count > 0 Then
            dtTable = LoadPsSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.SAVE)
            SetValuePsSched(dtTable, lstTmp)
            dtTable = LoadPsSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.GBDB)
            SetValuePsSched(dtTable, lstTmp)
            dtTable = LoadPsSchede(TABLETYPEH2000.SCHEDE, H2000DB.GBDB)
            SetValuePsSched(dtTable, lstTmp)
        End If

    End Sub

    ''' <summary>
    ''' Matches PS rows to cards by type. TIPOSC "P" matches PROGRESSIVO equal to PROG with PROG_S
    ''' null; "S" matches PROG_S equal to PROG; any other type finds nothing. The match with the
    ''' lowest PROGEXT is chosen. Example: PROG 42, type "S", cards with PROGEXT 310 and 305 both
    ''' having PROG_S 42 gives 305.
    ''' </summary>
    Private Sub SetValuePsSched(ByRef dtSchede As DataTable, ByRef lstPsTmp As List(Of DataRow))
        Dim i As Integer
        Dim iProg As Integer
        Dim sTipoSc As String
        Dim dtRowTmp As DataRow
        Dim dtTable As DataTable
        Dim lstTmpSecond As New List(Of DataRow)

        For i = 0 To lstPsTmp.Count - 1
            dtRowTmp = lstPsTmp(i)
            iProg = iIntField(dtRowTmp.Item("PROG"))
            sTipoSc = sStringField(dtRowTmp.Item("TIPOSC"))
            ' Reset per row so an unmatched type or a failed query does not reuse the previous
            ' row's matches.
            lstTmpSecond = New List(Of DataRow)
            Try
                Select Case sTipoSc
                    Case "P"
                        lstTmpSecond = (From dtRow As DataRow In dtSchede.Rows.Cast(Of Object)()
                                        Where dtRow.Item("TIPOSC").Equals(sTipoSc) And dtRow.Item("PROGRESSIVO").Equals(iProg) And IsDBNull(dtRow.Item("PROG_S"))
                                        Select dtRow).ToList
                    Case "S"
                        lstTmpSecond = (From dtRow As DataRow In dtSchede.Rows.Cast(Of Object)()
                                        Where dtRow.Item("TIPOSC").Equals(sTipoSc) And dtRow.Item("PROG_S").Equals(iProg)
                                        Select dtRow).ToList
                End Select
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            End Try

            If lstTmpSecond.Count > 0 Then
                dtTable = lstTmpSecond.CopyToDataTable
                ' The ascending sort puts the lowest PROGEXT in row 0.
                SortDatatable(dtTable, "PROGEXT ASC")

                dtRowTmp.Item("DATA_P_SCH") = dtTable.Rows(0).Item("DATA_P_GEN")
                dtRowTmp.Item("PROGEXT_SCH") = dtTable.Rows(0).Item("PROGEXT")
                dtRowTmp.Item("PSSTOCODICE_SCH") = dtTable.Rows(0).Item("CODICEPSSTO")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Checks rooming rows keyed by ID. The date comes from the linked card, and the consents come
    ''' from the row's own PSSTO_CODICE.
    ''' </summary>
    Private Sub AnonimRoaming(dtSignedRules As DataTable, lstAnonim As List(Of Integer), lstNotAnonim As List(Of Integer), iCodPsSto As Integer, bOblio As Boolean)
        Dim dtTable As DataTable

        dtTable = LoadRoamingToAnonim(iCodPsSto)
        dtTable.Columns.Add("DATA_P_SCH", GetType(DateTime))
        dtTable.Columns.Add("PROGEXT_SCH", GetType(Integer))
        dtTable.Columns.Add("PSSTOCODICE_SCH", GetType(Integer))
        ' Only DATA_P_SCH, PROGEXT_SCH and PSSTOCODICE_SCH are filled; rooming rows have no
        ' DATAMODIF_SCH.
        UpdateRoamingSchedeLink(dtTable)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            ' Skips an ID already accepted in this call.
            If lstAnonim.Contains(iIntField(dtTable.Rows(i).Item("ID"))) Then Continue For
            If bCheckAnonimRoaming(dtTable.Rows(i), dtSignedRules, bOblio) Then
                lstAnonim.Add(iIntField(dtTable.Rows(i).Item("ID")))
            Else
                If bOblio Then
                    If Not lstNotAnonim.Contains(iIntField(dtTable.Rows(i).Item("ID"))) Then
                        lstNotAnonim.Add(iIntField(dtTable.Rows(i).Item("ID")))
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Links rows that carry a PROGEXT to deleted cards in SAVE, then in GBDB, then live cards. A
    ''' later source overwrites an earlier match, so a live card wins when one exists.
    ''' </summary>
    Private Sub UpdateRoamingSchedeLink(ByRef dtRoamingToAnonim As DataTable)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)

        Try
            lstTmp = (From dtRow As DataRow In dtRoamingToAnonim.Rows.Cast(Of Object)()
                      Where (Not IsDBNull(dtRow.Item("PROGEXT")))
                      Select dtRow).ToList
        Catch ex As Exception
        End Try
        If lstTmp.Count > 0 Then
            dtTable = LoadPsSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.SAVE)
            SetValueRoamingSched(dtTable, lstTmp)
            dtTable = LoadPsSchede(TABLETYPEH2000.DELSCHEDE, H2000DB.GBDB)
            SetValueRoamingSched(dtTable, lstTmp)
            dtTable = LoadPsSchede(TABLETYPEH2000.SCHEDE, H2000DB.GBDB)
            SetValueRoamingSched(dtTable, lstTmp)
        End If

    End Sub

    ''' <summary>
    ''' Finds the cards with the row's PROGEXT and copies the first one's DATA_P_GEN, PROGEXT and
    ''' CODICEPSSTO. All matches share the same PROGEXT, so the sort does not choose among different
    ''' values.
    ''' </summary>
    Private Sub SetValueRoamingSched(ByRef dtSchede As DataTable, ByRef lstPsTmp As List(Of DataRow))
        Dim i As Integer
        Dim progext As Integer
        Dim dtRowTmp As DataRow
        Dim dtTable As DataTable
        Dim lstTmpSecond As New List(Of DataRow)

        For i = 0 To lstPsTmp.Count - 1
            dtRowTmp = lstPsTmp(i)
            progext = iIntField(dtRowTmp.Item("PROGEXT"))

            Try
                lstTmpSecond = (From dtRow As DataRow In dtSchede.Rows.Cast(Of Object)()
                                Where dtRow.Item("PROGEXT").Equals(progext)
                                Select dtRow).ToList
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            End Try

            If lstTmpSecond.Count > 0 Then
                dtTable = lstTmpSecond.CopyToDataTable
                SortDatatable(dtTable, "PROGEXT ASC")

                dtRowTmp.Item("DATA_P_SCH") = dtTable.Rows(0).Item("DATA_P_GEN")
                dtRowTmp.Item("PROGEXT_SCH") = dtTable.Rows(0).Item("PROGEXT")
                dtRowTmp.Item("PSSTOCODICE_SCH") = dtTable.Rows(0).Item("CODICEPSSTO")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Collects reservation IDs to anonymize. The loaded table can hold several joined rows per
    ''' reservation, so IDs are made distinct first, and each ID is judged on all of its rows
    ''' together. One blocking row refuses the whole reservation.
    ''' </summary>
    Private Sub AnonimPrenOfferte(dtSignedRules As DataTable, lstAnonim As List(Of Integer), lstNotAnonim As List(Of Integer), iCodPsSto As Integer, bOblio As Boolean)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of Integer)

        dtTable = LoadPrenEdeaToAnonim(iCodPsSto)
        dtTable.Columns.Add("DATA_P_SCH", GetType(DateTime))
        dtTable.Columns.Add("PROGEXT_SCH", GetType(Integer))
        dtTable.Columns.Add("PSSTOCODICE_SCH", GetType(Integer))
        UpdatePrenOfferteLink(dtTable)
        ' The column is literally named "PREN.ID" in the loaded table.
        lstTmp = (From dtRow As DataRow In dtTable.AsEnumerable
                  Select iIntField(dtRow.Item("PREN.ID"))).Distinct.ToList

        Dim i As Integer
        For i = 0 To lstTmp.Count - 1
            If Not lstAnonim.Contains(lstTmp(i)) Then
                If bCheckAnonimPrenOfferta(dtTable, lstTmp(i), dtSignedRules, bOblio) Then
                    lstAnonim.Add(lstTmp(i))
                Else
                    If bOblio Then
                        If Not lstNotAnonim.Contains(lstTmp(i)) Then
                            lstNotAnonim.Add(lstTmp(i))
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Attaches card data to reservation rows that have a PROGEXT. Non-waiting rows are matched
    ''' against live cards, and waiting rows against waiting cards and then offers, with offers
    ''' overwriting on a match.
    ''' </summary>
    Private Sub UpdatePrenOfferteLink(ByRef dtPrenOfferteToAnonim As DataTable)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)
        Dim lstPrenOff As New List(Of DataRow)

        'Riunisco Le Schede In tutti i database, ultima modifica pari ad ultima pren/weboff
        Try
            lstTmp = (From dtRow As DataRow In dtPrenOfferteToAnonim.Rows.Cast(Of Object)()
                      Where (Not IsDBNull(dtRow.Item("PROGEXT"))) _
                      Select dtRow).ToList
        Catch ex As Exception
        End Try
        'Per le Prenotazioni
        Try
            ' bBooleanField turns the WAITING field into a Boolean, and Equals(False) keeps the
            ' rows that are not waiting; a throw leaves lstPrenOff as it was before.
            lstPrenOff = (From dtRow As DataRow In lstTmp
                          Where bBooleanField(dtRow.Item("WAITING")).Equals(False) _
                          Select dtRow).ToList
        Catch ex As Exception
        End Try

        dtTable = LoadSchede(TABLETYPEH2000.SCHEDE, H2000DB.GBDB, -1)
        SetValuePrenOfferteSched(dtTable, lstPrenOff)

        'Per le Offerte di Edea
        Try
            ' Waiting rows feed both the waiting-card and the offer lookups below.
            lstPrenOff = (From dtRow As DataRow In lstTmp
                          Where bBooleanField(dtRow.Item("WAITING")).Equals(True) _
                          Select dtRow).ToList
        Catch ex As Exception
        End Try
        dtTable = LoadSchede(TABLETYPEH2000.WSCHEDE, H2000DB.GBDB, -1)
        SetValuePrenOfferteSched(dtTable, lstPrenOff)
        dtTable = LoadSchede(TABLETYPEH2000.WOFFERTE, H2000DB.GBDB, -1)
        SetValuePrenOfferteSched(dtTable, lstPrenOff)

    End Sub

    ''' <summary>
    ''' Copies the DATA_P_GEN, PROGEXT and CODICEPSSTO of the card whose PROGEXT equals the row's.
    ''' All matches share that PROGEXT, so the descending sort only fixes which duplicate is read.
    ''' </summary>
    Private Sub SetValuePrenOfferteSched(ByRef dtSchede As DataTable, ByRef lstPsTmp As List(Of DataRow))
        Dim i As Integer
        Dim iProgext As Integer
        Dim dtRowTmp As DataRow
        Dim dtTable As DataTable
        Dim lstTmpSecond As New List(Of DataRow)

        For i = 0 To lstPsTmp.Count - 1
            dtRowTmp = lstPsTmp(i)
            iProgext = iIntField(dtRowTmp.Item("PROGEXT"))
            Try
                lstTmpSecond = (From dtRow As DataRow In dtSchede.Rows.Cast(Of Object)()
                                Where dtRow.Item("PROGEXT").Equals(iProgext)
                                Select dtRow).ToList
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            End Try

            If lstTmpSecond.Count > 0 Then
                dtTable = lstTmpSecond.CopyToDataTable
                SortDatatable(dtTable, "PROGEXT DESC")

                dtRowTmp.Item("DATA_P_SCH") = dtTable.Rows(0).Item("DATA_P_GEN")
                dtRowTmp.Item("PROGEXT_SCH") = dtTable.Rows(0).Item("PROGEXT")
                dtRowTmp.Item("PSSTOCODICE_SCH") = dtTable.Rows(0).Item("CODICEPSSTO")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Checks current appointments keyed by ID. Each accepted appointment also queues its APPPRENID
    ''' once, so the reservation is anonymized together with it. Refused appointments are not
    ''' recorded anywhere, since the Terme side keeps no not-anonymized lists.
    ''' </summary>
    Private Sub AnonimApp(dtSignedRules As DataTable, dtSignedRulesH2000 As DataTable, schType As TABLETYPETERME, hdb As H2000DB, lstAnonim As List(Of Integer), lstAnonimAppPren As List(Of Integer), iCodCli As Integer, bOblio As Boolean)
        Dim dtTable As DataTable = LoadAppToAnonim(schType, hdb, iCodCli)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            If lstAnonim.Contains(iIntField(dtTable.Rows(i).Item("ID"))) Then Continue For
            If bCheckAnonimApp(dtTable.Rows(i), dtSignedRules, dtSignedRulesH2000, schType, bOblio) Then
                lstAnonim.Add(iIntField(dtTable.Rows(i).Item("ID")))
                If Not lstAnonimAppPren.Contains(iIntField(dtTable.Rows(i).Item("APPPRENID"))) Then
                    lstAnonimAppPren.Add(iIntField(dtTable.Rows(i).Item("APPPRENID")))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks appointment history row by row. The identity is the pair of ID and DATAMOD, so each
    ''' stored version is judged and queued separately. Example: ID 7 with two DATAMOD values can
    ''' add two entries, while an exact repeat of one pair is skipped.
    ''' </summary>
    Private Sub AnonimAppSto(dtSignedRules As DataTable, dtSignedRulesH2000 As DataTable, schType As TABLETYPETERME, hdb As H2000DB, lstAnonim As List(Of clsTermeAppSto), iCodCli As Integer, bOblio As Boolean)
        Dim dtTable As DataTable = LoadAppToAnonim(schType, hdb, iCodCli)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            Dim iID As Integer = iIntField(dtTable.Rows(i).Item("ID"))
            Dim dtDATAMOD As Date = dtDateField(dtTable.Rows(i).Item("DATAMOD"))
            If Not lstAnonim.Any(Function(obj) obj.APPID = iID And obj.APPMOD = dtDATAMOD) Then
                If bCheckAnonimApp(dtTable.Rows(i), dtSignedRules, dtSignedRulesH2000, schType, bOblio) Then
                    lstAnonim.Add(New clsTermeAppSto(iID, dtDATAMOD))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks clients keyed by ID, after attaching the end date and modification date of their
    ''' appointments through UpdateCliLink.
    ''' </summary>
    Private Sub AnonimCli(dtSignedRules As DataTable, schType As TABLETYPETERME, hdb As H2000DB, lstAnonim As List(Of Integer), iCodCli As Integer, bOblio As Boolean)
        Dim dtTable As DataTable = LoadCliToAnonim(hdb, iCodCli)

        dtTable.Columns.Add("FINEAPP", GetType(DateTime))
        dtTable.Columns.Add("DATAMODAPP", GetType(DateTime))
        dtTable.Columns.Add("APPID", GetType(Integer))
        ' The three added columns start as DBNull; clients without appointments keep them null,
        ' and the FINEAPP test is then skipped.
        UpdateCliLink(dtTable)

        Dim i As Integer
        For i = 0 To dtTable.Rows.Count - 1
            If lstAnonim.Contains(iIntField(dtTable.Rows(i).Item("ID"))) Then Continue For
            If bCheckAnonimCli(dtTable.Rows(i), dtSignedRules, schType, bOblio) Then
                lstAnonim.Add(iIntField(dtTable.Rows(i).Item("ID")))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Links each client to its appointments, first current ones by latest FINE, then history by
    ''' latest DATAMOD. APPID ends up holding the ID from the last pass that wrote it.
    ''' </summary>
    Private Sub UpdateCliLink(ByRef dtCliToAnonim As DataTable)
        Dim dtTable As DataTable
        Dim lstTmp As New List(Of DataRow)

        lstTmp = dtCliToAnonim.AsEnumerable.ToList
        dtTable = LoadApp(TABLETYPETERME.APPANAG, H2000DB.TERME)
        SetValueCliApp(dtTable, lstTmp, TABLETYPETERME.APPANAG)
        dtTable = LoadApp(TABLETYPETERME.APPANAGSTO, H2000DB.TERME)
        SetValueCliApp(dtTable, lstTmp, TABLETYPETERME.APPANAGSTO)
    End Sub

    ''' <summary>
    ''' Matches appointments to the client through CODICECLI equal to the client's ID. It writes the
    ''' newest FINE (current table) or DATAMOD (history) unless the stored value is already equal or
    ''' later. The two dates go to separate columns, so the history pass compares only with
    ''' DATAMODAPP.
    ''' </summary>
    Private Sub SetValueCliApp(ByRef dtApp As DataTable, ByRef lstPsTmp As List(Of DataRow), tbType As TABLETYPETERME)
        Dim i As Integer
        Dim iID As Integer
        Dim dtRowTmp As DataRow
        Dim dtTable As DataTable
        Dim lstTmpSecond As New List(Of DataRow)

        For i = 0 To lstPsTmp.Count - 1
            dtRowTmp = lstPsTmp(i)
            iID = iIntField(dtRowTmp.Item("ID"))

            Try
                ' Equals on the boxed CODICECLI matches only Int32 values equal to the client ID.
                lstTmpSecond = dtApp.AsEnumerable().Where(Function(dtRow) dtRow.Item("CODICECLI").Equals(iID)).Select(Function(dtRow) dtRow).ToList
            Catch ex As Exception
                WriteLog("Message : " & ex.Message & "---" & ex.StackTrace, True)
            End Try

            If lstTmpSecond.Count > 0 Then
                dtTable = lstTmpSecond.CopyToDataTable

                Dim bContinue As Boolean = True
                Select Case tbType
                    Case TABLETYPETERME.APPANAG
                        SortDatatable(dtTable, "FINE DESC")
                        If Not IsDBNull(dtRowTmp.Item("FINEAPP")) Then
                            ' Late-bound comparison of the two boxed dates; an equal date also
                            ' keeps the stored value.
                            If dtRowTmp.Item("FINEAPP") >= dtTable.Rows(0).Item("FINE") Then
                                bContinue = False
                            End If
                        End If
                    Case TABLETYPETERME.APPANAGSTO
                        SortDatatable(dtTable, "DATAMOD DESC")
                        If Not IsDBNull(dtRowTmp.Item("DATAMODAPP")) Then
                            If dtRowTmp.Item("DATAMODAPP") >= dtTable.Rows(0).Item("DATAMOD") Then
                                bContinue = False
                            End If
                        End If
                End Select

                If bContinue Then
                    Select Case tbType
                        Case TABLETYPETERME.APPANAG
                            dtRowTmp.Item("FINEAPP") = dtTable.Rows(0).Item("FINE")
                        Case TABLETYPETERME.APPANAGSTO
                            dtRowTmp.Item("DATAMODAPP") = dtTable.Rows(0).Item("DATAMOD")
                    End Select

                    ' APPID is written together with whichever date was updated, so after both
                    ' passes it belongs to the last table that found a newer appointment.
                    dtRowTmp.Item("APPID") = dtTable.Rows(0).Item("ID")
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Reads and writes the process identifier held by the module functions; the class keeps no
    ''' copy of it.
    ''' </summary>
    Public Property PROCESSIDENTIFIER() As String
        Get
            Return sGetProcessId()
        End Get
        Set(value As String)
            SetProcessIdentifier(value)
        End Set
    End Property

    ''' <summary>
    ''' Selects Terme mode. The worker fixes its database type when it starts but reads this flag
    ''' again on each pass, so set it before GdprThreadStartAsync.
    ''' </summary>
    Public Property ISTERME() As Boolean
        Get
            Return m_bTerme
        End Get
        Set(value As Boolean)
            m_bTerme = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts a reservation only if every one of its rows passes. Each row's reservation date and
    ''' linked card date must be more than GDPRGGPERS days old. An archival refusal must not be in
    ''' force in the newest consent of the reservation's person, nor in that of the linked card's
    ''' person. With bOblio set, it returns True before any of these checks.
    ''' </summary>
    Private Function bCheckAnonimPrenOfferta(dtTable As DataTable, iPrenId As Integer, dtSignedRules As DataTable, bOblio As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim dtRowPren As DataRow
        Dim dtDatasign As Object
        Dim lstTmp As New List(Of DataRow)
        Dim iCheckGg As Integer

        If bOblio Then
            iCheckGg = 0
        Else
            Integer.TryParse(sH2000Des("GDPRGGPERS"), iCheckGg)
        End If

        If bOblio Then Return True

        Try
            lstTmp = dtTable.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("PREN.ID").Equals(iPrenId)) _
                .Select(Function(dtRowTmp) dtRowTmp).ToList
        Catch ex As Exception
        End Try

        Dim i As Integer
        For i = 0 To lstTmp.Count - 1

            dtRowPren = lstTmp(i)

            If Not IsDBNull(dtRowPren.Item("PREN_DATA_P_GEN")) Then
                ' DateValue(Now) is today at midnight. For example, with GDPRGGPERS 30 and a date
                ' on day D, the row passes from day D+31 on.
                If Not DateValue(Now) > CDate(dtRowPren.Item("PREN_DATA_P_GEN")).AddDays(iCheckGg) Then Return False
            End If
            If Not IsDBNull(dtRowPren.Item("DATA_P_SCH")) Then
                If Not DateValue(Now) > CDate(dtRowPren.Item("DATA_P_SCH")).AddDays(iCheckGg) Then Return False
            End If

            If Not IsDBNull(dtRowPren.Item("PREN_PSSTO_CODICE")) Then
                ' Finds the newest signing date for the person. Max over an empty selection
                ' returns Nothing, which the next test treats as no consent.
                dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRowPren.Item("PREN_PSSTO_CODICE")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
                If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                    ' All rules signed at that newest date are kept, ordered so row 0 has the
                    ' highest IDSIGN; that row's SIGNGG sets how long the consent stays in force.
                    dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRowPren.Item("PREN_PSSTO_CODICE")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                        .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                    If dtTmp.Rows.Count > 0 Then
                        ' The refusal blocks only while today is not after DATASIGN plus SIGNGG
                        ' days. Example: with SIGNGG 730, an archival SIGN of -1 blocks for 730
                        ' days after signing and is ignored afterwards.
                        If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                            For j = 0 To dtTmp.Rows.Count - 1
                                Select Case iIntField(dtTmp.Rows(j).Item("FKCODRULES"))
                                    Case RULES.RULEARCHIVIAZIONE
                                        If dtTmp.Rows(j).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If

            ' The same consent test is then repeated for the person linked through the card, so
            ' either person can block the reservation.
            If Not IsDBNull(dtRowPren.Item("PSSTOCODICE_SCH")) Then
                dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRowPren.Item("PSSTOCODICE_SCH")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
                If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                    dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRowPren.Item("PSSTOCODICE_SCH")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                        .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                    If dtTmp.Rows.Count > 0 Then
                        If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                            For j = 0 To dtTmp.Rows.Count - 1
                                Select Case iIntField(dtTmp.Rows(j).Item("FKCODRULES"))
                                    Case RULES.RULEARCHIVIAZIONE
                                        If dtTmp.Rows(j).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Checks one card. It must be older than GDPRGGPERS days, measured from DATAMODIF for deleted
    ''' cards and from DATA_P_GEN for the others. Unless the conto-fatto option is on, a live card
    ''' must have CONTO_FATTO set. Finally, the newest consent of its registry person must not carry
    ''' an archival refusal still in force.
    ''' </summary>
    Private Function bCheckAnonimSchede(dtRow As DataRow, dtSignedRules As DataTable, schType As TABLETYPEH2000, bOblio As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim dtDatasign As Object
        Dim iCheckGg As Integer

        If bOblio Then
            ' With bOblio set the day limit is zero, so a card dated before today passes the date
            ' test and one dated today does not.
            iCheckGg = 0
        Else
            Integer.TryParse(sH2000Des("GDPRGGPERS"), iCheckGg)
        End If
        Select Case schType
            Case TABLETYPEH2000.DELSCHEDE
                If Not IsDBNull(dtRow.Item("DATAMODIF")) Then
                    If Not DateValue(Now) > CDate(dtRow.Item("DATAMODIF")).AddDays(iCheckGg) Then Return False
                End If
            Case Else
                If Not IsDBNull(dtRow.Item("DATA_P_GEN")) Then
                    If Not DateValue(Now) > CDate(dtRow.Item("DATA_P_GEN")).AddDays(iCheckGg) Then Return False
                End If
        End Select

        If Not bH2000Setting(GDPRANONIMI & ANONIMIH2000.ANONIMISCHEDECONTOFATTO) Then
            If schType.Equals(TABLETYPEH2000.SCHEDE) Then
                ' Equals(True) on the boxed field fails for DBNull or any non-Boolean value, so
                ' such live cards are kept.
                If Not dtRow.Item("CONTO_FATTO").Equals(True) Then Return False
            End If
        End If

        ' With bOblio set, the date and conto-fatto rules still apply, but consents are not
        ' consulted.
        If bOblio Then Return True

        If Not IsDBNull(dtRow.Item("CODICEPSSTO")) Then
            dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("CODICEPSSTO")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
            If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("CODICEPSSTO")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                    .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                If dtTmp.Rows.Count > 0 Then
                    If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                        For i = 0 To dtTmp.Rows.Count - 1
                            Select Case iIntField(dtTmp.Rows(i).Item("FKCODRULES"))
                                Case RULES.RULEARCHIVIAZIONE
                                    If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                            End Select
                        Next
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks one registry person. The linked card dates must be past the day limit; then, unless
    ''' bOblio is set, so must the creation date. Finally, the newest consent must be out of force
    ''' or must not refuse the relevant rules. The full check blocks on an archival or marketing
    ''' refusal, while the document-only check blocks only on a keep-document refusal.
    ''' </summary>
    Private Function bCheckAnonimPsSto(dtRow As DataRow, dtSignedRules As DataTable, bOblio As Boolean, bOnlyDoc As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim dtDatasign As Object
        Dim iCheckGg As Integer

        If bOblio Then
            iCheckGg = 0
        Else
            Integer.TryParse(sH2000Des("GDPRGGPERS"), iCheckGg)
        End If
        If Not IsDBNull(dtRow.Item("DATA_P_SCH")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("DATA_P_SCH")).AddDays(iCheckGg) Then Return False
        End If

        If Not IsDBNull(dtRow.Item("DATAMODIF_SCH")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("DATAMODIF_SCH")).AddDays(iCheckGg) Then Return False
        End If

        ' With bOblio set, DATACREA and consents are skipped, so only the linked card dates can
        ' refuse the person.
        If bOblio Then Return True

        If Not IsDBNull(dtRow.Item("DATACREA")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("DATACREA")).AddDays(iCheckGg) Then Return False
        End If

        ' The person's own CODICE is the consent key here, not a code taken from a card.
        dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("CODICE")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
        If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
            dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("CODICE")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
            If dtTmp.Rows.Count > 0 Then
                If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                    ' The same consent rows give opposite verdicts in the two modes. For example,
                    ' a person who refused marketing but not document keeping is refused by the
                    ' full check and accepted by the document-only check.
                    If Not bOnlyDoc Then
                        For i = 0 To dtTmp.Rows.Count - 1
                            Select Case iIntField(dtTmp.Rows(i).Item("FKCODRULES"))
                                Case RULES.RULEARCHIVIAZIONE
                                    If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                Case RULES.RULEMARKETING
                                    If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                            End Select
                        Next
                    Else
                        For i = 0 To dtTmp.Rows.Count - 1
                            Select Case iIntField(dtTmp.Rows(i).Item("FKCODRULES"))
                                Case RULES.RULEKEEPDOC
                                    If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                            End Select
                        Next
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks one Maturati row. The linked card dates must pass the day limit, and, unless bOblio
    ''' is set, the linked card's registry person must have no archival refusal still in force.
    ''' </summary>
    Private Function bCheckAnonimMaturati(dtRow As DataRow, dtSignedRules As DataTable, bOblio As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim dtDatasign As Object
        Dim iCheckGg As Integer

        If bOblio Then
            iCheckGg = 0
        Else
            Integer.TryParse(sH2000Des("GDPRGGPERS"), iCheckGg)
        End If

        If Not IsDBNull(dtRow.Item("DATA_P_SCH")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("DATA_P_SCH")).AddDays(iCheckGg) Then Return False
        End If

        If Not IsDBNull(dtRow.Item("DATAMODIF_SCH")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("DATAMODIF_SCH")).AddDays(iCheckGg) Then Return False
        End If

        If bOblio Then Return True

        ' Without a linked card there is no consent key, so only the date tests can refuse the
        ' row.
        If Not IsDBNull(dtRow.Item("PSSTOCODICE_SCH")) Then
            dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("PSSTOCODICE_SCH")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
            If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("PSSTOCODICE_SCH")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                    .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                If dtTmp.Rows.Count > 0 Then
                    If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                        For i = 0 To dtTmp.Rows.Count - 1
                            Select Case iIntField(dtTmp.Rows(i).Item("FKCODRULES"))
                                Case RULES.RULEARCHIVIAZIONE
                                    If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                            End Select
                        Next
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks one PS row with two limits. GDPRGGPERS applies to the card date and to the stay date
    ''' (departure, or arrival when departure is null). The full check also requires the stay date
    ''' to be older than GDPRGGPSISTAT days. Consents are then tested for both the row's person and
    ''' the card's person, with the rule chosen by bAnonimDoc.
    ''' </summary>
    Private Function bCheckAnonimPs(dtRow As DataRow, dtSignedRules As DataTable, bOblio As Boolean, bAnonimDoc As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim dtDatasign As Object
        Dim iCheckGg As Integer
        Dim iCheckGgPsStatistk As Integer

        If bOblio Then
            iCheckGg = 0
        Else
            Integer.TryParse(sH2000Des("GDPRGGPERS"), iCheckGg)
        End If
        ' Read even when bOblio is set, so a request with bOblio set still waits GDPRGGPSISTAT
        ' days for the full check. Example: GDPRGGPERS 30 and GDPRGGPSISTAT 3650, departure on day
        ' D: the document-only check passes from D+31, the full check only from D+3651.
        Integer.TryParse(sH2000Des("GDPRGGPSISTAT"), iCheckGgPsStatistk)
        If Not IsDBNull(dtRow.Item("DATA_P_SCH")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("DATA_P_SCH")).AddDays(iCheckGg) Then Return False
        End If
        'gdpr non eseguire la query con range di data di arrivo e partenza
        If Not IsDBNull(dtRow.Item("PARTENZA")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("PARTENZA")).AddDays(iCheckGg) Then Return False
        ElseIf Not IsDBNull(dtRow.Item("ARRIVO")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("ARRIVO")).AddDays(iCheckGg) Then Return False
        End If

        ' The statistics limit applies only to the full check, which is why a stay can reach the
        ' ONLYDOC list years before the PS list.
        If Not bAnonimDoc Then
            If Not IsDBNull(dtRow.Item("PARTENZA")) Then
                If Not DateValue(Now) > CDate(dtRow.Item("PARTENZA")).AddDays(iCheckGgPsStatistk) Then Return False
            ElseIf Not IsDBNull(dtRow.Item("ARRIVO")) Then
                If Not DateValue(Now) > CDate(dtRow.Item("ARRIVO")).AddDays(iCheckGgPsStatistk) Then Return False
            End If
        End If

        If bOblio Then Return True

        ' First consent test uses the PS row's own registry code.
        If Not IsDBNull(dtRow.Item("PSSTOCODICE")) Then
            dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("PSSTOCODICE")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
            If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("PSSTOCODICE")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                    .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                If dtTmp.Rows.Count > 0 Then
                    If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                        If Not bAnonimDoc Then
                            For i = 0 To dtTmp.Rows.Count - 1
                                Select Case CInt(dtTmp.Rows(i).Item("FKCODRULES"))
                                    Case RULES.RULEARCHIVIAZIONE
                                        If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        Else
                            For i = 0 To dtTmp.Rows.Count - 1
                                Select Case CInt(dtTmp.Rows(i).Item("FKCODRULES"))
                                    Case RULES.RULEKEEPDOC
                                        If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If
        End If

        ' Second consent test uses the registry code of the linked card, so a refusal by either
        ' person blocks.
        If Not IsDBNull(dtRow.Item("PSSTOCODICE_SCH")) Then
            dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("PSSTOCODICE_SCH")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
            If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("PSSTOCODICE_SCH")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                    .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                If dtTmp.Rows.Count > 0 Then
                    If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                        If Not bAnonimDoc Then
                            For i = 0 To dtTmp.Rows.Count - 1
                                Select Case CInt(dtTmp.Rows(i).Item("FKCODRULES"))
                                    Case RULES.RULEARCHIVIAZIONE
                                        If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        Else
                            For i = 0 To dtTmp.Rows.Count - 1
                                Select Case CInt(dtTmp.Rows(i).Item("FKCODRULES"))
                                    Case RULES.RULEKEEPDOC
                                        If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks one rooming row. The linked card date must pass the day limit, and, unless bOblio is
    ''' set, the row's PSSTO_CODICE must have no archival refusal still in force.
    ''' </summary>
    Private Function bCheckAnonimRoaming(dtRow As DataRow, dtSignedRules As DataTable, bOblio As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim dtDatasign As Object
        Dim iCheckGg As Integer

        If bOblio Then
            iCheckGg = 0
        Else
            Integer.TryParse(sH2000Des("GDPRGGPERS"), iCheckGg)
        End If

        If Not IsDBNull(dtRow.Item("DATA_P_SCH")) Then
            If Not DateValue(Now) > CDate(dtRow.Item("DATA_P_SCH")).AddDays(iCheckGg) Then Return False
        End If

        If bOblio Then Return True

        If Not IsDBNull(dtRow.Item("PSSTO_CODICE")) Then
            dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("PSSTO_CODICE")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
            If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("PSSTO_CODICE")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                    .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                If dtTmp.Rows.Count > 0 Then
                    If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                        For i = 0 To dtTmp.Rows.Count - 1
                            Select Case iIntField(dtTmp.Rows(i).Item("FKCODRULES"))
                                Case RULES.RULEARCHIVIAZIONE
                                    If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                            End Select
                        Next
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks one Terme appointment against Terme settings. Unless the conto-fatto option is on, a
    ''' current appointment needs CONTOFATTO equal to -1. History rows use DATAMOD and current rows
    ''' use FINE for the day limit, and the client's newest consent must not refuse archiving while
    ''' in force.
    ''' </summary>
    Private Function bCheckAnonimApp(dtRow As DataRow, dtSignedRules As DataTable, dtSignedRulesH2000 As DataTable, schType As TABLETYPETERME, bOblio As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim iCheckGg As Integer

        If bOblio Then
            iCheckGg = 0
        Else
            Integer.TryParse(sTermeDes("GDPRGGPERS"), iCheckGg)
        End If

        If Not bTermeSetting(GDPRANONIMI & ANONIMITERME.ANONIMAPPCONTO) Then
            If schType.Equals(TABLETYPETERME.APPANAG) Then
                ' Equals(-1) on the boxed field matches only an Int32 -1; any other value,
                ' including DBNull, refuses the row.
                If Not dtRow.Item("CONTOFATTO").Equals(-1) Then Return False
            End If
        End If

        Select Case schType
            Case TABLETYPETERME.APPANAGSTO
                If Not IsDBNull(dtRow.Item("DATAMOD")) Then
                    ' Compares with Now, not today's date, so the time of day counts. Example:
                    ' FINE at 18:00 on day D with 10 days passes only after 18:00 on day D+10.
                    If Now <= CDate(dtRow.Item("DATAMOD")).AddDays(iCheckGg) Then Return False
                End If
            Case Else
                If Not IsDBNull(dtRow.Item("FINE")) Then
                    If Now <= CDate(dtRow.Item("FINE")).AddDays(iCheckGg) Then Return False
                End If
        End Select

        If bOblio Then Return True

        If Not IsDBNull(dtRow.Item("CODICECLI")) Then
            ' Client codes of zero or less have no consent lookup, so only the dates can refuse
            ' such rows.
            If iIntField(dtRow.Item("CODICECLI")) > 0 Then
                ' Terme consents are keyed by client code in FKPS_STO.
                Dim dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("CODICECLI")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
                If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                    dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("CODICECLI")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                        .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                    If dtTmp.Rows.Count > 0 Then
                        If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                            For i = 0 To dtTmp.Rows.Count - 1
                                Select Case iIntField(dtTmp.Rows(i).Item("FKCODRULES"))
                                    Case RULES.RULEARCHIVIAZIONE
                                        If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks one Terme client. The end of its newest appointment must be past the day limit.
    ''' Unless bOblio is set, its creation date must also be past it, and its newest consent must
    ''' not refuse archiving or marketing while in force. The conto-fatto rule applies only when
    ''' schType is APPANAG.
    ''' </summary>
    Private Function bCheckAnonimCli(dtRow As DataRow, dtSignedRules As DataTable, schType As TABLETYPETERME, bOblio As Boolean) As Boolean
        Dim dtTmp As DataTable
        Dim iCheckGg As Integer

        If bOblio Then
            iCheckGg = 0
        Else
            Integer.TryParse(sTermeDes("GDPRGGPERS"), iCheckGg)
        End If

        If Not IsDBNull(dtRow.Item("FINEAPP")) Then
            ' FINEAPP comes from UpdateCliLink; a client with no current appointment has DBNull
            ' here and skips this test.
            If Now <= CDate(dtRow.Item("FINEAPP")).AddDays(iCheckGg) Then Return False
        End If

        If Not bTermeSetting(GDPRANONIMI & ANONIMITERME.ANONIMAPPCONTO) Then
            If schType.Equals(TABLETYPETERME.APPANAG) Then
                If Not dtRow.Item("CONTOFATTO").Equals(-1) Then Return False
            End If
        End If

        If bOblio Then Return True

        ' With bOblio set this test is skipped, so a freshly created client can be anonymized on
        ' request.
        If Not IsDBNull(dtRow.Item("DATACREA")) Then
            If Now <= CDate(dtRow.Item("DATACREA")).AddDays(iCheckGg) Then Return False
        End If

        If Not IsDBNull(dtRow.Item("ID")) Then
            If iIntField(dtRow.Item("ID")) > 0 Then
                Dim dtDatasign = dtSignedRules.Select("FKPS_STO = " & dtRow.Item("ID")).Max(Function(dtRowTmp) dtRowTmp.Item("DATASIGN"))
                If Not (IsDBNull(dtDatasign) Or IsNothing(dtDatasign)) Then
                    dtTmp = dtSignedRules.AsEnumerable.Where(Function(dtRowTmp) dtRowTmp.Item("FKPS_STO").Equals(dtRow.Item("ID")) And dtRowTmp.Item("DATASIGN").Equals(dtDatasign)) _
                        .OrderByDescending(Function(dtRowTmp) dtRowTmp.Item("DATASIGN")).ThenByDescending(Function(dtRowTmp) dtRowTmp.Item("IDSIGN")).Select(Function(dtRowTmp) dtRowTmp).CopyToDataTable
                    If dtTmp.Rows.Count > 0 Then
                        If Not DateValue(Now) > CDate(dtTmp.Rows(0).Item("DATASIGN")).AddDays(iIntField(dtTmp.Rows(0).Item("SIGNGG"))) Then
                            For i = 0 To dtTmp.Rows.Count - 1
                                Select Case iIntField(dtTmp.Rows(i).Item("FKCODRULES"))
                                    Case RULES.RULEARCHIVIAZIONE
                                        If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                    Case RULES.RULEMARKETING
                                        If dtTmp.Rows(i).Item("SIGN") = -1 Then Return False
                                End Select
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the H2000 description text for a name, or an empty string when the settings are not
    ''' loaded or the name is absent. The callers' Integer.TryParse turns that empty string into 0
    ''' days.
    ''' </summary>
    Private Function sH2000Des(sDesName As String) As String
        Dim sTmp As String = ""
        If Not IsNothing(m_dicDescrH2000) Then
            If m_dicDescrH2000.ContainsKey(sDesName) Then sTmp = m_dicDescrH2000.Item(sDesName)
        End If

        Return sTmp
    End Function

    ''' <summary>
    ''' Returns an H2000 flag, or False when the settings are not loaded or the key is absent, so
    ''' every section stays off until LoadConfigH2000 has run.
    ''' </summary>
    Private Function bH2000Setting(sSettingName As String) As Boolean
        Dim btmp As Boolean = False
        If Not IsNothing(m_dicOpzH2000) Then
            If m_dicOpzH2000.ContainsKey(sSettingName) Then btmp = m_dicOpzH2000.Item(sSettingName)
        End If

        Return btmp
    End Function

    ''' <summary>
    ''' Val turns the text into a Double, which is compared with True, whose numeric value is -1. So
    ''' only text whose value is -1 enables the option: "-1" gives True, while "1" and "" give
    ''' False.
    ''' </summary>
    Private Function bTermeSetting(sSettingName As String) As Boolean
        Dim btmp As Boolean = False
        If Not IsNothing(m_dicOpzTerme) Then
            If m_dicOpzTerme.ContainsKey(sSettingName) Then btmp = (Val(m_dicOpzTerme.Item(sSettingName)) = True)
        End If

        Return btmp
    End Function

    ''' <summary>
    ''' Reads the Terme dictionary as text; the same dictionary also backs bTermeSetting.
    ''' </summary>
    Private Function sTermeDes(sSettingName As String) As String
        Dim sTmp As String = ""
        If Not IsNothing(m_dicOpzTerme) Then
            If m_dicOpzTerme.ContainsKey(sSettingName) Then sTmp = m_dicOpzTerme.Item(sSettingName)
        End If

        Return sTmp
    End Function

    ''' <summary>
    ''' Due when no run is recorded or at least 24 hours have passed since the last one; a last date
    ''' in the future gives a negative difference and is not due.
    ''' </summary>
    Private Function bAnonimStart(dtLastAnonim As Nullable(Of DateTime)) As Boolean
        If Not dtLastAnonim.HasValue Then Return True
        If DateDiff(DateInterval.Hour, dtLastAnonim.Value, Now) >= 24 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The interval is GDPRGGFREEXML days converted to hours, for example "7" gives 168 hours. An
    ''' absent or non-numeric value gives 0, which makes clearing due on every check.
    ''' </summary>
    Private Function bFreeXmlStart(dtLastAnonim As Nullable(Of DateTime)) As Boolean
        If Not dtLastAnonim.HasValue Then Return True

        If DateDiff(DateInterval.Hour, dtLastAnonim.Value, Now) >= (Val(sH2000Des("GDPRGGFREEXML")) * 24) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Replaces the caller's table with a new sorted copy through ByRef, so the caller's row 0
    ''' afterwards is the first row in sort order; the original table is not reordered.
    ''' </summary>
    Private Sub SortDatatable(ByRef dtTable As DataTable, sSort As String)
        Dim dvView As DataView = New DataView(dtTable)
        dvView.Sort = sSort
        dtTable = dvView.ToTable
    End Sub

    ''' <summary>
    ''' Joins one message per non-empty not-anonymized list with "|". Example: only the PS and
    ''' rooming lists non-empty gives two messages separated by one "|". The PS and PS-only-document
    ''' lists share the same text, so that message can appear twice.
    ''' </summary>
    Public Function sMessageNotAnonim() As String
        Dim sTmp As String = ""
        If m_lstNotAnonimPs.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le PS collegate all'anagrafica!"
        End If
        If m_lstNotAnonimPsOnlyDoc.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le PS collegate all'anagrafica!"
        End If
        If m_lstNotAnonimRoaming.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le Rooming List collegate all'anagrafica!"
        End If
        If m_lstNotAnonimPsSto.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le Anagrafiche!"
        End If
        If m_lstNotAnonimPsSto32.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le Anagrafiche nel PsSto32!"
        End If
        If m_lstNotAnonimPsStoOnlyDoc.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le Anagrafiche!"
        End If
        If m_lstNotAnonimPsSto32OnlyDoc.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le Anagrafiche nel PsSto32!"
        End If
        If m_lstNotAnonimSchede.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le schede di prenotazione collegate all'anagrafica!"
        End If
        If m_lstNotAnonimDelSchede.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le schede di prenotazione cancellate collegate all'anagrafica!"
        End If
        If m_lstNotAnonimDelSchedeSave.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le schede di prenotazione cancellate nel Save collegate all'anagrafica!"
        End If
        If m_lstNotAnonimWSchede.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le schede di prenotazione in Waiting collegate all'anagrafica!"
        End If
        If m_lstNotAnonimWOfferte.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le Offerte di Edea collegate all'anagrafica!"
        End If
        If m_lstNotPrenOfferte.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutte le Prenotazioni di Edea collegate all'anagrafica!"
        End If
        If m_lstNotMaturati.Count > 0 Then
            If sTmp.Length > 0 Then sTmp += "|"
            sTmp += "Non è stato possibile anonimizzare tutti Maturati collegate all'anagrafica!"
        End If

        Return sTmp
    End Function

    ''' <summary>
    ''' Replaces every not-anonymized list with an empty one, so the next sMessageNotAnonim reports
    ''' only IDs refused after this call.
    ''' </summary>
    Public Sub ClearNotAnonim()
        m_lstNotAnonimPs = New List(Of Integer)
        m_lstNotAnonimPsOnlyDoc = New List(Of Integer)
        m_lstNotAnonimRoaming = New List(Of Integer)
        m_lstNotAnonimPsSto = New List(Of Integer)
        m_lstNotAnonimPsSto32 = New List(Of Integer)
        m_lstNotAnonimPsStoOnlyDoc = New List(Of Integer)
        m_lstNotAnonimPsSto32OnlyDoc = New List(Of Integer)
        m_lstNotAnonimSchede = New List(Of Integer)
        m_lstNotAnonimDelSchede = New List(Of Integer)
        m_lstNotAnonimDelSchedeSave = New List(Of Integer)
        m_lstNotAnonimWSchede = New List(Of Integer)
        m_lstNotAnonimWOfferte = New List(Of Integer)
        m_lstNotPrenOfferte = New List(Of Integer)
        m_lstNotMaturati = New List(Of Integer)
    End Sub

End Class
