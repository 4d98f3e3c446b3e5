' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of every test class: empties every table before each test and gives the test a
''' CLDDBEMRP on the database of stubs/db.sh, with helpers that insert and read rows with
''' parameters.
''' </summary>
Public MustInherit Class DbTest

    Protected Const DITTA As String = "D1"
    Protected ReadOnly oCld As New CLDDBEMRP

    Protected Sub New()
        Using conn As New MySqlConnection(CLDDBTRDB.StringaConnessione())
            conn.Open()
            Dim strSQL As String = ""
            Using cmd As New MySqlCommand("SELECT table_name FROM information_schema.tables WHERE table_schema = DATABASE() AND table_type = 'BASE TABLE'", conn)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        strSQL &= "DELETE FROM " & rd.GetString(0) & ";"
                    End While
                End Using
            End Using
            Using cmd As New MySqlCommand(strSQL, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Inserts one row: aCampi holds column names and values in pairs.</summary>
    Protected Sub Ins(ByVal strTabella As String, ByVal ParamArray aCampi() As Object)
        Dim aNomi As New List(Of String), aPar As New List(Of String), aValori As New List(Of Object)
        For i As Integer = 0 To aCampi.Length - 1 Step 2
            aNomi.Add(aCampi(i))
            aPar.Add("@p" & aValori.Count)
            aValori.Add(aCampi(i + 1))
        Next
        Esegui("INSERT INTO " & strTabella & " (" & String.Join(", ", aNomi) & ") VALUES (" & String.Join(", ", aPar) & ")", aValori.ToArray())
    End Sub

    ''' <summary>Reads rows; aValori are the values of @p0, @p1, ….</summary>
    Protected Function Leggi(ByVal strSQL As String, ByVal ParamArray aValori() As Object) As DataTable
        Dim dtt As New DataTable
        Using conn As New MySqlConnection(CLDDBTRDB.StringaConnessione())
            conn.Open()
            Using cmd As MySqlCommand = Comando(strSQL, conn, aValori)
                dtt.Load(cmd.ExecuteReader())
            End Using
        End Using
        Return dtt
    End Function

    ''' <summary>The first column of the first row of a query.</summary>
    Protected Function Valore(ByVal strSQL As String, ByVal ParamArray aValori() As Object) As Object
        Return Leggi(strSQL, aValori).Rows(0)(0)
    End Function

    ''' <summary>The first column of every row of a query, joined by commas.</summary>
    Protected Function Colonna(ByVal strSQL As String, ByVal ParamArray aValori() As Object) As String
        Return String.Join(",", Leggi(strSQL, aValori).Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r(0))))
    End Function

    Protected Sub Esegui(ByVal strSQL As String, ByVal ParamArray aValori() As Object)
        Using conn As New MySqlConnection(CLDDBTRDB.StringaConnessione())
            conn.Open()
            Using cmd As MySqlCommand = Comando(strSQL, conn, aValori)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function Comando(ByVal strSQL As String, ByVal conn As MySqlConnection, ByVal aValori() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(strSQL, conn)
        For i As Integer = 0 To aValori.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, aValori(i))
        Next
        Return cmd
    End Function

End Class
