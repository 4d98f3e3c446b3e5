' Finds rows of ttorlist that share the same grouping key and deletes single rows of such groups,
' along with their linked records in zzdispsca, zzassdisp, ttzzatt and ttzzass. The 'O' and 'H'
' row types each get two queries. The first lists every key group holding more than one row, with
' summed ol_colli and ol_quant. The second lists the ol_progr values of one such group, using the
' same key columns and optional columns. Deletion methods remove one ol_progr at a time and add
' the deleted row counts to a counter the caller passes in, while CreaOrdListLLC8_1_1 rewrites the
' value fields of one row. Each method builds its SQL by concatenation through CStrSQL, CDblSQL
' and CDataSQL, returns True when it succeeds and rethrows any failure as an NTSException.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLASS
Imports SytaVan.CLE__APP
Imports SytaVan.CLN_MAGAZ
Imports SytaVan.CLN_GRPRD
Imports SytaVan.COD_MAGA
Imports SytaVan.CLN_CLFO
Imports SytaVan.CLN_IVA
Imports SytaVan.CLN_CLAU
Imports SytaVan.CLN_SCCL
Imports SytaVan.CLN_PAGA
Imports SytaVan.CLN_CATR
Imports SytaVan.CLN_CODL
Imports SytaVan.CLN_PERS
Imports SytaVan.CLN_CAMB
Imports SytaVan.CLN_CASP
Imports SytaVan.CLN_TIVA
Imports SytaVan.CLN_LIST
Imports SytaVan.CLN_ULQT
Imports SytaVan.CLN_DITT
Imports SytaVan.MGD_DOCU
Imports SytaVan.CLN_MULTIAZ
Imports SytaVan.CLN_CRS
Imports SytaVan.CLN__AZIE
Imports SytaVan.CLN_ESBO
Imports SytaVan.CLN_ARTI

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    ''' <summary>
    ''' Overwrites the fields of the single ttorlist row identified by codditt, instid and ol_progr.
    ''' Whatever the inputs, ol_commen is set to 0, ol_stasino to 'S' and ol_ricimp to 'N'. ol_colli
    ''' is replaced but ol_quant is not touched.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal nProgr As Integer, ByVal lConto As Integer, ByVal strDesart As String, ByVal dPrezzo As Decimal, ByVal dScont1 As Decimal, ByVal dScont2 As Decimal, ByVal dScont3 As Decimal, ByVal nCodciva As Integer, ByVal dPrezzoVal As Decimal, ByVal strNote As String, ByVal lConcove As Integer, ByVal dPrezzolist As Decimal, ByVal strFamprod As String, ByVal dValore As Decimal, ByVal lContocontr As Integer, ByVal strDesint As String, ByVal nCodvalu As Integer, ByVal strStato As String, ByVal dPerqta As Decimal, ByVal dValorev As Decimal, ByVal dScont4 As Decimal, ByVal dScont5 As Decimal, ByVal dScont6 As Decimal, ByVal dtDtord As Date, ByVal lCodcena As Integer, ByVal strUmprz As String, ByVal strUnmis As String, ByVal dColli As Decimal, ByVal dCambio As Decimal, ByVal strPrzNet As String) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = " UPDATE ttorlist SET" & _
                    " ol_conto = " & lConto & "," & _
                    " ol_descr = " & CStrSQL(strDesart) & "," & _
                    " ol_prezzo = " & CDblSQL(dPrezzo) & "," & _
                    " ol_scont1 = " & CDblSQL(dScont1) & "," & _
                    " ol_scont2 = " & CDblSQL(dScont2) & "," & _
                    " ol_scont3 = " & CDblSQL(dScont3) & "," & _
                    " ol_codiva = " & nCodciva & "," & _
                    " ol_prezvalc = " & CDblSQL(dPrezzoVal) & "," & _
                    " ol_commen = 0," & _
                    " ol_note = " & CStrSQL(strNote) & "," & _
                    " ol_controp = " & lConcove & "," & _
                    " ol_stasino = 'S'," & _
                    " ol_prelist = " & CDblSQL(dPrezzolist) & "," & _
                    " ol_codcfam = " & CStrSQL(strFamprod) & "," & _
                    " ol_valore = " & CDblSQL(dValore) & "," & _
                    " ol_contocontr = " & lContocontr & "," & _
                    " ol_desint = " & CStrSQL(strDesint) & "," & _
                    " ol_codvalu = " & nCodvalu & "," & _
                    " ol_stato = " & CStrSQL(strStato) & "," & _
                    " ol_ricimp = 'N'," & _
                    " ol_perqta = " & CDblSQL(dPerqta) & "," & _
                    " ol_valorev = " & CDblSQL(dValorev) & "," & _
                    " ol_scont4 = " & CDblSQL(dScont4) & "," & _
                    " ol_scont5 = " & CDblSQL(dScont5) & "," & _
                    " ol_scont6 = " & CDblSQL(dScont6) & "," & _
                    " ol_datord = " & CDataSQL(dtDtord) & "," & _
                    " ol_codcena = " & lCodcena & "," & _
                    " ol_umprz = " & CStrSQL(strUmprz) & "," & _
                    " ol_unmis = " & CStrSQL(strUnmis) & "," & _
                    " ol_colli = " & CDblSQL(dColli) & "," & _
                    " ol_cambio = " & CDblSQL(dCambio) & "," & _
                    " ol_flprznet = " & CStrSQL(strPrzNet) & _
                    " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = " & lIIOrlist & _
                    " AND ol_progr = " & nProgr
            ' The result of Execute is not checked, so the method returns True even when no row
            ' matched the key.
            Execute(strSQL)

            Return True

        Catch ex As Exception
            ' strSQL is passed to GestError so the error report carries the statement that failed.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Returns in dttTmp one row per key group of 'O' rows with ol_offreq 'S' that has more than
    ''' one member, because of HAVING Count(*) &gt; 1. A row with a unique key never appears. Each
    ''' result row carries exactly the key values that CreaOrdListLLC8_2_1 expects as its filter
    ''' parameters.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_2(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            ' The same nested IIf is repeated in SELECT, GROUP BY and ORDER BY so that the extra
            ' selected columns are also grouping columns. Change one copy without the others and
            ' the query fails. The measure flag wins over the sub-job flag: with both True the
            ' text is ", ol_misura1, ol_misura2, ol_misura3" and ol_subcommeca is left out. With
            ' both False nothing is added.
            strSQL = " SELECT ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_ump " & _
                     " , ol_pmtaskid" & _
                     NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                     " ol_misura3", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca", ""))) & _
                     " , Sum(ol_colli) AS Colli, Sum(ol_quant) AS Quant " & _
                     " FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_tipork = 'O' AND ol_offreq = 'S' " & _
                     " GROUP BY ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_ump, " & _
                     " ol_pmtaskid " & _
                     NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                     " ol_misura3 ", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca ", ""))) & _
                     " HAVING Count(*) > 1 " & _
                     " ORDER BY ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_ump, " & _
                     " ol_pmtaskid " & _
                     NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                     " ol_misura3 ", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca ", "")))
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Lists, in ascending ol_progr order, the 'O' rows of one key group found by
    ''' CreaOrdListLLC8_2, so the first row returned has the lowest progressive. The measure
    ''' parameters are ignored unless bConsideraMisureNeiRaggrupp is True. strSubCommeca is ignored
    ''' unless only bNonRaggSeSubCommDiv is True.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_2_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dtDatcons As Date, ByVal nMagaz As Integer, ByVal nCommeca As Integer, ByVal strUnmis As String, ByVal strUmp As String, ByVal nTaskid As Integer, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubCommeca As String, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT ol_progr FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_tipork = 'O' AND ol_offreq = 'S' " & _
                     " AND ol_codart = " & CStrSQL(strCodart) & _
                     " AND ol_fase = " & nFase & _
                     " AND ol_datcons = " & CDataSQL(dtDatcons) & _
                     " AND ol_magaz = " & nMagaz & _
                     " AND ol_commeca = " & nCommeca & _
                     " AND ol_unmis = " & CStrSQL(strUnmis) & _
                     " AND ol_ump = " & CStrSQL(strUmp) & _
                     " AND ol_pmtaskid = " & nTaskid & _
                     " "

            ' Uses the same precedence as CreaOrdListLLC8_2, so the filter matches the group that
            ' query produced. If the flags differ between the two calls, the group may not be
            ' found.
            If bConsideraMisureNeiRaggrupp Then
                strSQL &= " AND ol_misura1 = " & CDblSQL(dMisura1) & _
                          " AND ol_misura2 = " & CDblSQL(dMisura2) & _
                          " AND ol_misura3 = " & CDblSQL(dMisura3) & _
                          " "
            ElseIf bNonRaggSeSubCommDiv Then
                strSQL &= " AND ol_subcommeca = " & CStrSQL(strSubCommeca) & " "
            End If
            strSQL &= "ORDER BY ol_progr"

            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Deletes one row, ol_progr nProgr, and its zzdispsca records of types 'H' and 'J'. When
    ''' bTrattaZZAssDisp is True, zzassdisp records of kind 'O' that pointed to nProgr are
    ''' redirected to lOlsost instead of being left pointing to the deleted progressive.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_2_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal nProgr As Integer, ByVal bTrattaZZAssDisp As Boolean, ByVal lOlsost As Integer, ByRef lOrdlistdel As Integer) As Boolean

        Dim strSQL As String = ""

        Try

            ' This filter uses only codditt and ttd_progrol, with no instid, so it matches records
            ' of that progressive whatever the instance.
            strSQL = " DELETE FROM zzdispsca " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND ttd_tipo IN ('H','J')" & _
                     " AND ttd_progrol = " & nProgr
            Execute(strSQL)

            strSQL = " DELETE FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_progr = " & nProgr
            ' lOrdlistdel is added to rather than assigned, so the caller must set it to zero
            ' before the first call. It then collects the total across repeated calls, for example
            ' 1 + 1 + 1 = 3 after three single-row deletes.
            lOrdlistdel += Execute(strSQL)

            If bTrattaZZAssDisp Then
                strSQL = " UPDATE zzassdisp " & _
                         " SET tta_dstprogrol = " & lOlsost & _
                         " WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND tta_dstipork = 'O'" & _
                         " AND tta_dstprogrol = " & nProgr
                Execute(strSQL)
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Same grouping as CreaOrdListLLC8_2 but for 'H' rows, with ol_magimp in the key where the 'O'
    ''' version uses ol_ump. Each result row again supplies the filter values for
    ''' CreaOrdListLLC8_3_1 and CreaOrdListLLC8_3_1_1.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_3(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_magimp " & _
                     " , ol_pmtaskid" & _
                     NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                     " ol_misura3", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca", ""))) & _
                     " , Sum(ol_colli) AS Colli, Sum(ol_quant) AS Quant " & _
                     " FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_tipork = 'H' AND ol_offreq = 'S' " & _
                     " GROUP BY ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_magimp, " & _
                     " ol_pmtaskid " & _
                     NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                     " ol_misura3 ", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca ", ""))) & _
                     " HAVING Count(*) > 1 " & _
                     " ORDER BY ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_magimp, " & _
                     " ol_pmtaskid " & _
                     NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                     " ol_misura3 ", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca ", "")))
            ' Result rows are ordered by the same columns they are grouped by, so equal keys never
            ' appear twice and groups come out sorted by article first.
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Lists the ol_progr values of one 'H' key group in ascending order. It follows the same
    ''' filter and flag precedence as CreaOrdListLLC8_2_1, except that ol_magimp replaces ol_ump.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_3_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dtDatcons As Date, ByVal nMagaz As Integer, ByVal nCommeca As Integer, ByVal strUnmis As String, ByVal nMagimp As Integer, ByVal nTaskid As Integer, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubCommeca As String, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT ol_progr FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_tipork = 'H' AND ol_offreq = 'S' " & _
                     " AND ol_codart = " & CStrSQL(strCodart) & _
                     " AND ol_fase = " & nFase & _
                     " AND ol_datcons = " & CDataSQL(dtDatcons) & _
                     " AND ol_magaz = " & nMagaz & _
                     " AND ol_commeca = " & nCommeca & _
                     " AND ol_unmis = " & CStrSQL(strUnmis) & _
                     " AND ol_magimp = " & nMagimp & _
                     " AND ol_pmtaskid = " & nTaskid & _
                     " "

            If bConsideraMisureNeiRaggrupp Then
                strSQL &= " AND ol_misura1 = " & CDblSQL(dMisura1) & _
                          " AND ol_misura2 = " & CDblSQL(dMisura2) & _
                          " AND ol_misura3 = " & CDblSQL(dMisura3) & _
                          " "
            ElseIf bNonRaggSeSubCommDiv Then
                strSQL &= " AND ol_subcommeca = " & CStrSQL(strSubCommeca) & " "
            End If
            strSQL &= "ORDER BY ol_progr"

            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Collects the 'Y' rows whose ol_olprogr points to any 'H' row of the given group. It groups
    ''' them by their own key columns and returns Sum(ol_colli), Sum(ol_quant) and the lowest
    ''' progressive as ProgrY. There is no HAVING clause, so a key with only one 'Y' row is returned
    ''' as well.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_3_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal dtDatcons As Date, ByVal nMagaz As Integer, ByVal nCommeca As Integer, ByVal strUnmis As String, ByVal nMagImp As Integer, ByVal nTaskid As Integer, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubCommeca As String, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            ' Example: the 'H' group holds progressives 10 and 12. 'Y' rows 20 and 21 point to 10
            ' and 'Y' row 22 points to 12, all three with the same key. The result is one row with
            ' ProgrY 20 and the colli and quant of 20, 21 and 22 added together.
            strSQL = " SELECT ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_magimp, " & _
                     " ol_pmtaskid " & _
                     NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                     " ol_misura3", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca", ""))) & _
                     ", Sum(ol_colli) AS Colli, Sum(ol_quant) AS Quant" & _
                     ", Min(ol_progr) AS ProgrY " & _
                     " FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_tipork = 'Y' AND ol_offreq = 'S' " & _
                     " AND ol_olprogr IN " & _
                     " (SELECT ol_progr FROM ttorlist  " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & " " & _
                     " AND instid = " & lIIOrlist & " " & _
                     " AND ol_tipork = 'H' AND ol_offreq = 'S'  " & _
                     " AND ol_codart = " & CStrSQL(strCodart) & " " & _
                     " AND ol_fase = " & nFase & " " & _
                     " AND ol_datcons = " & CDataSQL(dtDatcons) & " " & _
                     " AND ol_magaz = " & nMagaz & " " & _
                     " AND ol_commeca = " & nCommeca & " " & _
                     " AND ol_unmis = " & CStrSQL(strUnmis) & " " & _
                     " AND ol_magimp = " & nMagImp & " " & _
                     " AND ol_pmtaskid = " & nTaskid & " "

            If bConsideraMisureNeiRaggrupp Then
                strSQL &= " AND ol_misura1 = " & CDblSQL(dMisura1) & _
                          " AND ol_misura2 = " & CDblSQL(dMisura2) & _
                          " AND ol_misura3 = " & CDblSQL(dMisura3) & _
                          " "
            ElseIf bNonRaggSeSubCommDiv Then
                strSQL &= " AND ol_subcommeca = " & CStrSQL(strSubCommeca) & " "
            End If

            ' Closes the IN subquery opened above, so the optional measure or sub-job filters added
            ' just above limit only the H rows in the subquery. The Y rows themselves are grouped
            ' by their own columns below.
            strSQL &= " ) GROUP BY ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_magimp, " & _
                      " ol_pmtaskid  " & _
                      NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                      " ol_misura3 ", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca ", ""))) & _
                      " ORDER BY ol_codart, ol_fase, ol_datcons, ol_magaz, ol_commeca, ol_unmis, ol_magimp, " & _
                      " ol_pmtaskid  " & _
                      NTSCStr(IIf(bConsideraMisureNeiRaggrupp, ", ol_misura1, ol_misura2, " & _
                      " ol_misura3 ", IIf(bNonRaggSeSubCommDiv, ", ol_subcommeca ", "")))
            ' The result replaces whatever DataTable dttTmp held before. On failure dttTmp is left
            ' as it was and the exception is raised.
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Deletes 'H' row nProgr and what depends on it. First its zzdispsca records of types 'I' and
    ''' 'K', then the 'T' records of its 'Y' rows, then the row itself, then those 'Y' rows, then
    ''' its ttzzatt and ttzzass records. Both ttorlist deletes add their counts to lOrdlistdel.
    ''' </summary>
    Public Overridable Function CreaOrdListLLC8_3_1_2(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal nProgr As Integer, ByVal lIIzzatt As Integer, ByVal lIIzzass As Integer, ByRef lOrdlistdel As Integer) As Boolean

        Dim strSQL As String = ""

        Try

            ' Like the 'H'/'J' delete in CreaOrdListLLC8_2_1_1, this matches on codditt and
            ' ttd_progrol only, not on instid.
            strSQL = " DELETE FROM zzdispsca " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND ttd_tipo IN ('I','K')" & _
                     " AND ttd_progrol = " & nProgr
            Execute(strSQL)

            ' The 'T' records are found through the Y rows that point to this H row, so this
            ' delete has to run before those Y rows are removed below; run it later and the
            ' subquery finds nothing and the 'T' records are left behind.
            strSQL = " DELETE FROM zzdispsca " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND ttd_tipo ='T'" & _
                     " AND ttd_progrol IN " & _
                     " ( SELECT ol_progr FROM ttorlist   " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & "  " & _
                     " AND instid = " & lIIOrlist & "  " & _
                     " AND ol_tipork = 'Y' AND ol_olprogr = " & nProgr & _
                     ")"
            Execute(strSQL)

            strSQL = " DELETE FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_progr = " & nProgr
            lOrdlistdel += Execute(strSQL)

            ' Removes the Y rows whose ol_olprogr points to the removed H row. The subquery
            ' filters on ol_olprogr, not on the H row itself, so it still finds them after the
            ' H row delete above. The count is added to lOrdlistdel too.
            strSQL = " DELETE FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_progr IN " & _
                     " ( SELECT ol_progr FROM ttorlist   " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & "  " & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_tipork = 'Y' AND ol_olprogr = " & nProgr & _
                     ")"
            lOrdlistdel += Execute(strSQL)


            ' ttzzatt and ttzzass are matched by their own instance ids, lIIzzatt and lIIzzass,
            ' and their progressive columns at_progr and as_progr equal to nProgr. Their deleted
            ' rows are not counted in lOrdlistdel.
            strSQL = "DELETE FROM ttzzatt WHERE codditt = " & CStrSQL(strDitta) & _
                     "AND instid = " & lIIzzatt & _
                     " AND at_progr = " & nProgr
            Execute(strSQL)

            strSQL = "DELETE FROM ttzzass WHERE codditt = " & CStrSQL(strDitta) & _
                     "AND instid = " & lIIzzass & _
                     " AND as_progr = " & nProgr
            Execute(strSQL)

            Return True

        Catch ex As Exception
            ' Any failure in the sequence stops the remaining deletes. Statements that already ran
            ' stay applied unless the caller's transaction undoes them.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

End Class
