' Stand-in for the Jet OLE DB provider (Microsoft.JET.OLEDB.4.0), which exists only on Windows.
' Each "Access database" is an SQLite file at the connection string's Data Source, reached through
' Mono.Data.Sqlite. Only the members that modDati and clsFenleTo call are here, and only the Jet
' SQL that they send is translated. src/FenleTo.vbproj compiles this file only off Windows.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Private ReadOnly m_sDataSource As String
        Friend ReadOnly SqliteConnection As SqliteConnection

        Public Sub New(sConnectionString As String)
            m_sDataSource = Regex.Match(sConnectionString, "Data Source=([^;]*)").Groups(1).Value
            ' Jet does not create a database file that is missing.
            SqliteConnection = New SqliteConnection("Data Source=" & m_sDataSource & ";FailIfMissing=True")
        End Sub

        Public ReadOnly Property DataSource As String
            Get
                Return m_sDataSource
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return SqliteConnection.State
            End Get
        End Property

        Public Sub Open()
            SqliteConnection.Open()
        End Sub

        Public Sub Close()
            SqliteConnection.Close()
        End Sub
    End Class

    Friend Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection

        Public Function ExecuteNonQuery() As Integer
            Using cmdSqlite As SqliteCommand = SqliteCommand()
                Return cmdSqlite.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(SqliteCommand().ExecuteReader())
        End Function

        Friend Function SqliteCommand() As SqliteCommand
            Return New SqliteCommand(sJetToSqlite(CommandText), Connection.SqliteConnection)
        End Function

        ''' <summary>
        ''' Jet's date literals #MM/dd/yyyy HH:mm:ss# and #MM/dd/yyyy# become the text in which the
        ''' dates are stored, True and False become Jet's -1 and 0, and the column DEFAULT, a
        ''' keyword in SQLite, is bracketed. Quoted strings are left as they are.
        ''' </summary>
        Private Shared Function sJetToSqlite(sSql As String) As String
            Dim sParts() As String = sSql.Split("'"c)
            For i As Integer = 0 To sParts.Length - 1 Step 2
                Dim sPart As String = Regex.Replace(sParts(i), "#(\d{2})/(\d{2})/(\d{4})( \d{2}:\d{2}:\d{2})?#",
                    Function(m) "'" & m.Groups(3).Value & "-" & m.Groups(1).Value & "-" & m.Groups(2).Value & If(m.Groups(4).Success, m.Groups(4).Value, " 00:00:00") & "'")
                sPart = Regex.Replace(sPart, "\bTrue\b", "-1", RegexOptions.IgnoreCase)
                sPart = Regex.Replace(sPart, "\bFalse\b", "0", RegexOptions.IgnoreCase)
                sParts(i) = sPart.Replace("PRENOFFERTA.DEFAULT", "PRENOFFERTA.[DEFAULT]")
            Next
            Return String.Join("'", sParts)
        End Function
    End Class

    Friend Class OleDbDataReader
        Private ReadOnly m_rdrSqlite As SqliteDataReader

        Friend Sub New(rdrSqlite As SqliteDataReader)
            m_rdrSqlite = rdrSqlite
        End Sub

        Public Function Read() As Boolean
            Return m_rdrSqlite.Read()
        End Function

        Default Public ReadOnly Property Item(sName As String) As Object
            Get
                Return m_rdrSqlite(sName)
            End Get
        End Property

        Default Public ReadOnly Property Item(iIndex As Integer) As Object
            Get
                Return m_rdrSqlite(iIndex)
            End Get
        End Property

        Public Sub Close()
            m_rdrSqlite.Close()
        End Sub
    End Class

    Friend Class OleDbDataAdapter
        Private ReadOnly m_cmdCommand As OleDbCommand

        Public Sub New(cmdCommand As OleDbCommand)
            m_cmdCommand = cmdCommand
        End Sub

        ''' <summary>
        ''' A result column whose name occurs more than once is named TABLE.COLUMN, as Jet names it.
        ''' </summary>
        Public Function Fill(dtTable As DataTable) As Integer
            Using rdrSqlite As SqliteDataReader = m_cmdCommand.SqliteCommand().ExecuteReader()
                Dim dtSchema As DataTable = rdrSqlite.GetSchemaTable()
                Dim lstNames As New List(Of String)
                For i As Integer = 0 To rdrSqlite.FieldCount - 1
                    lstNames.Add(rdrSqlite.GetName(i))
                Next
                For i As Integer = 0 To lstNames.Count - 1
                    Dim sName As String = lstNames(i)
                    If lstNames.FindAll(Function(s) s.Equals(sName, StringComparison.OrdinalIgnoreCase)).Count > 1 Then
                        sName = dtSchema.Rows(i).Item("BaseTableName") & "." & sName
                    End If
                    dtTable.Columns.Add(sName, rdrSqlite.GetFieldType(i))
                Next
                Dim iRows As Integer = 0
                Do While rdrSqlite.Read()
                    Dim objValues(rdrSqlite.FieldCount - 1) As Object
                    rdrSqlite.GetValues(objValues)
                    dtTable.Rows.Add(objValues)
                    iRows += 1
                Loop
                Return iRows
            End Using
        End Function
    End Class

End Namespace
