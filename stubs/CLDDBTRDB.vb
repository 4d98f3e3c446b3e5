' Stand-in for the host framework's data-access base class (CLDDBTRDB). It runs the data layer's
' SQL Server statements on MariaDB (see README.md): OpenRecordset and Execute turn the few T-SQL
' forms that MariaDB lacks into MariaDB's before running them.
Public Class CLDDBTRDB

    Public oApp As New CLE__APP
    Public CustomClass As Object = Nothing

    Private m_trans As DbTransaction = Nothing

    ''' <summary>The connection string: the database of stubs/db.sh on this machine, after its settings MRP_DB_PORT and MRP_DB_NAME.</summary>
    Public Shared Function StringaConnessione() As String
        Dim strPorta As String = Environment.GetEnvironmentVariable("MRP_DB_PORT")
        Dim strNome As String = Environment.GetEnvironmentVariable("MRP_DB_NAME")
        Return "Server=127.0.0.1;Port=" & If(strPorta = "", "3307", strPorta) & ";Database=" & If(strNome = "", "mrp", strNome) & ";User ID=mrp;Password=mrp"
    End Function

    Public Overridable Function ApriDB() As DbConnection
        Dim conn As New MySqlConnection(StringaConnessione())
        conn.Open()
        Using cmd As New MySqlCommand("SET SESSION sql_mode = CONCAT(@@sql_mode, ',SIMULTANEOUS_ASSIGNMENT,NO_BACKSLASH_ESCAPES')", conn)
            cmd.ExecuteNonQuery()
        End Using
        Return conn
    End Function

    Public Overridable Sub ApriTrans(ByVal conn As DbConnection)
        m_trans = conn.BeginTransaction()
    End Sub

    Public Overridable Sub ChiudiTrans()
        m_trans.Commit()
        m_trans = Nothing
    End Sub

    Public Overridable Sub AnnullaTrans()
        m_trans.Rollback()
        m_trans = Nothing
    End Sub

    Public ReadOnly Property IsInTrans() As Boolean
        Get
            Return m_trans IsNot Nothing
        End Get
    End Property

    ''' <summary>Runs strSQL on conn (inside its open transaction), or on a connection of its own.</summary>
    Private Function Comando(ByVal strSQL As String, ByVal conn As DbConnection) As MySqlCommand
        Dim cmd As New MySqlCommand(TraduciSQL(strSQL), If(conn, ApriDB()))
        If m_trans IsNot Nothing AndAlso m_trans.Connection Is cmd.Connection Then cmd.Transaction = m_trans
        Return cmd
    End Function

    Private Sub Chiudi(ByVal cmd As MySqlCommand, ByVal conn As DbConnection)
        If conn Is Nothing Then cmd.Connection.Close()
        cmd.Dispose()
    End Sub

    Public Overridable Function OpenRecordset(ByVal strSQL As String, Optional ByVal nDbTipo As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, _
                                              Optional ByVal conn As DbConnection = Nothing) As DataTable
        Dim cmd As MySqlCommand = Comando(strSQL, conn)
        Try
            Dim dtt As New DataTable
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dtt)
            End Using
            Return dtt
        Finally
            Chiudi(cmd, conn)
        End Try
    End Function

    ''' <summary>Returns the rows the statement matched.</summary>
    Public Overridable Function Execute(ByVal strSQL As String, Optional ByVal nDbTipo As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, _
                                        Optional ByVal conn As DbConnection = Nothing) As Integer
        Dim cmd As MySqlCommand = Comando(strSQL, conn)
        Try
            Return cmd.ExecuteNonQuery()
        Finally
            Chiudi(cmd, conn)
        End Try
    End Function

    ''' <summary>Empties the rows of instance lInstId of a work table (every row with bTutti).</summary>
    Public Overridable Sub ResetTblInstId(ByVal strTabella As String, ByVal bTutti As Boolean, ByVal lInstId As Integer)
        Execute("DELETE FROM " & strTabella & If(bTutti, "", " WHERE instid = " & lInstId))
    End Sub

    ''' <summary>The next number of a numbering: the last one stored, plus 1.</summary>
    Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, _
                                        ByVal bSoloLettura As Boolean) As Integer
        Dim cmd As MySqlCommand = ComandoNuma("SELECT IFNULL(MAX(nm_ultimo), 0) + 1 FROM numera", strDitta, strTipo, strSerie, nAnno, Nothing)
        Try
            Return Convert.ToInt32(cmd.ExecuteScalar())
        Finally
            Chiudi(cmd, Nothing)
        End Try
    End Function

    ''' <summary>Stores lNumero as the last number used of a numbering, on conn when given.</summary>
    Public Overridable Sub AggNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer, _
                                   ByVal lNumero As Integer, ByVal bForza As Boolean, ByVal bControlla As Boolean, _
                                   Optional ByVal nDbTipo As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, Optional ByVal conn As DbConnection = Nothing)
        Dim cmd As MySqlCommand = ComandoNuma("DELETE FROM numera", strDitta, strTipo, strSerie, nAnno, conn)
        Try
            cmd.ExecuteNonQuery()
            cmd.CommandText = "INSERT INTO numera (codditt, nm_tipo, nm_serie, nm_anno, nm_ultimo) VALUES (@ditta, @tipo, @serie, @anno, @numero)"
            cmd.Parameters.AddWithValue("@numero", lNumero)
            cmd.ExecuteNonQuery()
        Finally
            Chiudi(cmd, conn)
        End Try
    End Sub

    Private Function ComandoNuma(ByVal strSQL As String, ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, _
                                 ByVal nAnno As Integer, ByVal conn As DbConnection) As MySqlCommand
        Dim cmd As MySqlCommand = Comando(strSQL & " WHERE codditt = @ditta AND nm_tipo = @tipo AND nm_serie = @serie AND nm_anno = @anno", conn)
        cmd.Parameters.AddWithValue("@ditta", strDitta)
        cmd.Parameters.AddWithValue("@tipo", strTipo)
        cmd.Parameters.AddWithValue("@serie", strSerie)
        cmd.Parameters.AddWithValue("@anno", nAnno)
        Return cmd
    End Function

    ' ---- T-SQL forms into MariaDB's ----

    Private Shared ReadOnly aParoleSQL As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CALL", "SET", "CREATE", "DROP", "ALTER", "TRUNCATE", "WITH", "REPLACE", "SHOW"}

    ''' <summary>Turns SELECT TOP, ISNULL, DELETE FROM t FROM, UPDATE t SET … FROM and bare procedure calls into MariaDB's forms.</summary>
    Public Shared Function TraduciSQL(ByVal strSQL As String) As String
        Const ic As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim s As String = Regex.Replace(strSQL.Trim(), "\bISNULL\s*\(", "IFNULL(", ic)
        Dim m As Match = Regex.Match(s, "^SELECT\s+TOP\s+(\d+)\s", ic)
        If m.Success Then s = "SELECT " & s.Substring(m.Length) & " LIMIT " & m.Groups(1).Value
        s = Regex.Replace(s, "^DELETE\s+FROM\s+(\w+)\s+FROM\s", "DELETE $1 FROM ", ic)
        m = Regex.Match(s, "^UPDATE\s+(\w+)\s+SET\s", ic)
        If m.Success Then
            Dim nFrom As Integer = PosParola(s, "FROM", m.Length)
            If nFrom >= 0 Then
                Dim nWhere As Integer = PosParola(s, "WHERE", nFrom)
                If nWhere < 0 Then nWhere = s.Length
                Dim strTarget As String = m.Groups(1).Value
                Dim strFrom As String = s.Substring(nFrom + 4, nWhere - nFrom - 4).Trim()
                ' The target must stand in the FROM as a table, not only in a column's name.
                If Not Regex.IsMatch(" " & strFrom, "(\s|,|\(|\bJOIN)\s*" & strTarget & "\b(?!\s*\.)", ic) Then strFrom = strTarget & ", " & strFrom
                s = "UPDATE " & strFrom & " SET " & s.Substring(m.Length, nFrom - m.Length) & s.Substring(nWhere)
            End If
        End If
        m = Regex.Match(s, "^(\w+)(\s+(.*))?$", ic)
        If m.Success AndAlso Array.IndexOf(aParoleSQL, m.Groups(1).Value.ToUpperInvariant()) < 0 Then
            s = "CALL " & m.Groups(1).Value & "(" & m.Groups(3).Value & ")"
        End If
        Return s
    End Function

    ''' <summary>Where the keyword stands in s from nDa on, outside brackets and quotes; -1 when it does not.</summary>
    Private Shared Function PosParola(ByVal s As String, ByVal strParola As String, ByVal nDa As Integer) As Integer
        Dim nLivello As Integer = 0
        Dim bStringa As Boolean = False
        For i As Integer = nDa To s.Length - strParola.Length
            Dim c As Char = s(i)
            If c = "'"c Then
                bStringa = Not bStringa
            ElseIf Not bStringa Then
                If c = "("c Then nLivello += 1
                If c = ")"c Then nLivello -= 1
                If nLivello = 0 AndAlso String.Compare(s, i, strParola, 0, strParola.Length, StringComparison.OrdinalIgnoreCase) = 0 _
                   AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(s(i - 1)) AndAlso s(i - 1) <> "_"c) _
                   AndAlso (i + strParola.Length = s.Length OrElse Not Char.IsLetterOrDigit(s(i + strParola.Length)) AndAlso s(i + strParola.Length) <> "_"c) Then
                    Return i
                End If
            End If
        Next
        Return -1
    End Function

End Class
