''' <summary>
''' The library's example: puts a small bill into the database (a bicycle of a frame and two
''' wheels, the frame of tubes, the wheels of spokes and tubes) and prints the low-level codes
''' that CLDDBEMRP computes for it.
''' </summary>
Module Program

    Private Const DITTA As String = "ESEMPIO"

    Sub Main()
        Dim oCld As New CLDDBEMRP
        Using conn As New MySqlConnection(CLDDBTRDB.StringaConnessione())
            conn.Open()
            ' Clearing the company's items and bills first lets the example run again without
            ' adding duplicate rows.
            Esegui(conn, "DELETE FROM artico WHERE codditt = @ditta")
            Esegui(conn, "DELETE FROM distbas WHERE codditt = @ditta")
            Esegui(conn, "DELETE FROM movdis WHERE codditt = @ditta")
            For Each strArticolo In {"BICI", "TELAIO", "RUOTA", "RAGGIO", "TUBO"}
                ' Only BICI, TELAIO and RUOTA have a bill. Each of them gets its own code as
                ' ar_coddb, makebuy 'M' and a distbas header. RAGGIO and TUBO get Nothing as
                ' ar_coddb and makebuy 'B'.
                Dim bDistinta As Boolean = {"BICI", "TELAIO", "RUOTA"}.Contains(strArticolo)
                Esegui(conn, "INSERT INTO artico (codditt, ar_codart, ar_coddb, ar_gesvar, ar_gesfasi, ar_makebuy) VALUES (@ditta, @a, @b, 'N', 'N', @mb)", _
                       strArticolo, If(bDistinta, strArticolo, Nothing), If(bDistinta, "M", "B"))
                If bDistinta Then Esegui(conn, "INSERT INTO distbas (codditt, db_coddb) VALUES (@ditta, @a)", strArticolo)
            Next
            ' Each pair is parent then child. TUBO sits under both TELAIO and RUOTA.
            For Each oLegame In {("BICI", "TELAIO"), ("BICI", "RUOTA"), ("TELAIO", "TUBO"), ("RUOTA", "RAGGIO"), ("RUOTA", "TUBO")}
                Esegui(conn, "INSERT INTO movdis (codditt, md_coddb, md_codfigli) VALUES (@ditta, @a, @b)", oLegame.Item1, oLegame.Item2)
            Next
        End Using

        ' The levels, as the MRP run computes them: one level a call until bEsci.
        Dim bEsci As Boolean = False
        oCld.CalcolaLLCPrimoGiroInizio(DITTA)
        Dim nLLC As Integer = 0
        ' nLLC is passed as 0, 1, 2 and so on. bEsci is handed to every call and is the loop's
        ' only exit.
        Do Until bEsci
            oCld.CalcolaLLC(DITTA, nLLC, bEsci)
            nLLC += 1
        Loop
        oCld.CalcolaLLCPrimoGiroFine(DITTA, False)
        oCld.AggiornaLLC(DITTA, True)
        oCld.AggiornaLLC(DITTA, False)

        Using conn As New MySqlConnection(CLDDBTRDB.StringaConnessione())
            conn.Open()
            ' Results are sorted by level first and then by item code.
            Using cmd As New MySqlCommand("SELECT zln_codart, zln_llcode FROM zzllcnew WHERE codditt = @ditta ORDER BY zln_llcode, zln_codart", conn)
                cmd.Parameters.AddWithValue("@ditta", DITTA)
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    Console.WriteLine("article  low-level code (9999: bought, not planned by level)")
                    While rd.Read()
                        ' PadRight(9) aligns codes of up to eight characters. Longer codes are not
                        ' cut.
                        Console.WriteLine(rd.GetString(0).PadRight(9) & rd.GetInt32(1))
                    End While
                End Using
            End Using
        End Using
    End Sub

    Private Sub Esegui(ByVal conn As MySqlConnection, ByVal strSQL As String, Optional ByVal oA As Object = Nothing, Optional ByVal oB As Object = Nothing, _
                       Optional ByVal oMakeBuy As Object = Nothing)
        Using cmd As New MySqlCommand(strSQL, conn)
            cmd.Parameters.AddWithValue("@ditta", DITTA)
            cmd.Parameters.AddWithValue("@a", oA)
            cmd.Parameters.AddWithValue("@b", oB)
            cmd.Parameters.AddWithValue("@mb", oMakeBuy)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
