' Each method runs one numbered step against the zzdomind work table for a single codditt
' (strDitta), and then fills zzfabpri and ttstlocs from it. The CreaDomind8_* steps delete rows,
' remap warehouses, normalise dates and codes, and collect warnings into a caller-owned strErr.
' Some methods return a DataTable that the caller walks row by row. CreaDomind8_25_1 and 8_26_1
' then update one row, matched by tti_progr. All SQL goes through Execute or OpenRecordset on
' DBTIPO.PRJ1, and any exception is rethrown as an NTSException that carries the statement held in
' sSQL.
Imports SytaVan.CLE__APP
Imports SytaVan.CLN__STD
Imports System.Data.Common
Imports System.Data.OleDb


Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    ''' <summary>
    ''' Deletes the zzdomind rows whose warehouse row in tabmaga has tb_consmrp = 'N'. Rows whose
    ''' tti_codmaga has no tabmaga match fail the inner join and are kept.
    ''' </summary>
    Public Overridable Function CreaDomind8_17(ByVal strDitta As String, ByRef lRow As Integer) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE zzdomind FROM zzdomind INNER JOIN tabmaga ON zzdomind.codditt = tabmaga.codditt AND zzdomind.tti_codmaga = tabmaga.tb_codmaga WHERE tabmaga.codditt = " & CStrSQL(strDitta) & " AND tabmaga.tb_consmrp = 'N'"

            ' lRow is the caller's running counter passed ByRef, so the value returned by Execute
            ' is subtracted from it in place.
            lRow = lRow - Execute(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            ' sSQL still holds the statement built last, so GestError receives the failing SQL
            ' text. Every method in this class repeats this pattern.
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Removes zero-quantity rows. With bNuovaGestROP, a zero-quantity row whose five keys
    ''' tti_numord, tti_progrlp, tti_progrpv, tti_progrol and tti_taskid are all 0 survives.
    ''' CreaDomind8_19 later reads those rows.
    ''' </summary>
    Public Overridable Function CreaDomind8_18(ByVal strDitta As String, ByVal bNuovaGestROP As Boolean, ByRef lRow As Integer) As Boolean
        Dim strAND As String = ""
        Dim sSQL As String = ""

        Try
            strAND = ""
            If bNuovaGestROP = True Then strAND = " AND Not(tti_numord = 0 AND tti_progrlp = 0 AND tti_progrpv = 0 AND tti_progrol = 0 AND tti_taskid = 0)"
            sSQL = "DELETE FROM zzdomind WHERE codditt = " & CStrSQL(strDitta) & " AND tti_quant = 0" & strAND
            lRow = lRow - Execute(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Moves rows to the tb_magass warehouse wherever tabmaga gives a nonzero one. With
    ''' bNuovaGestROP, each moved row is also marked tti_progrpv = 1, and tti_lotto is then copied
    ''' onto the moved rows.
    ''' </summary>
    Public Overridable Function CreaDomind8_19(ByVal strDitta As String, ByVal bNuovaGestROP As Boolean) As Boolean

        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim i As Integer

        Try
            sSQL = ""

            ' sSQL briefly holds only the optional SET fragment, which is spliced into the UPDATE
            ' built on the next statement.
            If bNuovaGestROP = True Then sSQL = " , tti_progrpv = 1"

            sSQL = " UPDATE zzdomind SET tti_codmaga = tb_magass" & sSQL & " FROM zzdomind" & _
                        " INNER JOIN tabmaga ON tabmaga.codditt = zzdomind.codditt AND tabmaga.tb_codmaga = zzdomind.tti_codmaga" & _
                        " WHERE tabmaga.codditt = " & CStrSQL(strDitta) & " AND tb_magass <> 0 "

            Execute(sSQL, DBTIPO.PRJ1, Nothing)


            ' The SELECT must run after the UPDATE. Moved rows now have tti_progrpv = 1, so the
            ' all-zero-key filter returns only rows left in place. Each such row then pushes its
            ' tti_lotto onto the moved rows with the same article, warehouse, tti_faseterz and
            ' tti_commeca. Example: a row left in warehouse 2 with lotto 5 sets lotto 5 on a row
            ' moved from warehouse 7 to 2. If several unmoved rows share those four keys, the last
            ' one read wins.
            If bNuovaGestROP = True Then
                sSQL = " SELECT tti_codart, tti_codmaga, tti_faseterz, tti_commeca, tti_lotto " & _
                         " FROM zzdomind  WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND tti_numord = 0 AND tti_progrlp = 0 AND tti_progrpv = 0 AND tti_progrol = 0 AND tti_taskid = 0"

                dt = OpenRecordset(sSQL, DBTIPO.PRJ1, Nothing)

                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow
                    For i = 0 To dt.Rows.Count - 1
                        dr = dt.Rows(i)

                        sSQL = " UPDATE zzdomind SET tti_lotto = " & NTSCInt(dr("tti_lotto")) & _
                                " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND tti_codart = " & CStrSQL(dr("tti_codart")) & _
                                " AND tti_codmaga = " & NTSCInt(dr("tti_codmaga")) & _
                                " AND tti_faseterz = " & NTSCInt(dr("tti_faseterz")) & _
                                " AND tti_commeca = " & NTSCInt(dr("tti_commeca")) & _
                                " AND tti_progrpv = 1"
                        Execute(sSQL, DBTIPO.PRJ1, Nothing)
                        dr = Nothing
                    Next

                End If
                dt.Clear()
                dt.Dispose()
            End If

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Rewrites tti_datcons, and for tipork 'Y' and 'X' rows also tti_datord, according to the
    ''' three integer option flags. Each flag counts as set only when it equals 1.
    ''' </summary>
    Public Overridable Function CreaDomind8_20(ByVal strDitta As String, _
                                               ByVal nckNonConsidDateDomInd As Integer, _
                                               ByVal strDatelab As String, _
                                               ByVal nckPosticipaDateAnte As Integer, _
                                               ByVal nchkNonconsDatImp As Integer, _
                                               ByVal strDatadisp As String) As Boolean
        Dim sSQL As String = ""

        Try
            'Tratto la data consegna secondo valori delle opzioni
            If nckNonConsidDateDomInd = 1 Then
                ' This option overrides the other two: every row of the company gets strDatelab,
                ' whatever its tipork.
                sSQL = " UPDATE zzdomind SET tti_datcons = " & CDataSQL(strDatelab) & " WHERE codditt = " & CStrSQL(strDitta)
                Execute(sSQL, DBTIPO.PRJ1, Nothing)
            Else
                If nckPosticipaDateAnte = 1 Then
                    ' Rows whose date is earlier than strDatelab are raised to it, and later dates
                    ' stay. The 'Y' and 'X' rows are left to the branches below.
                    sSQL = " UPDATE zzdomind  SET tti_datcons = " & CDataSQL(strDatelab) & _
                           " WHERE codditt = " & CStrSQL(strDitta) & " AND tti_datcons < " & _
                           CDataSQL(strDatelab) & " AND tti_tipork <> 'Y' AND tti_tipork <> 'X' "
                    Execute(sSQL, DBTIPO.PRJ1, Nothing)
                End If

                ' The outer test admits exactly the cases one of the inner branches handles. When
                ' neither flag is 1, the 'Y' and 'X' rows keep their dates.
                If nchkNonconsDatImp = 1 Or (nchkNonconsDatImp = 0 And nckPosticipaDateAnte = 1) Then
                    If nchkNonconsDatImp = 1 Then
                        ' tti_datcons and tti_datord are both set to strDatelab unconditionally.
                        ' This takes precedence over the floor-to-strDatadisp branch.
                        sSQL = " UPDATE zzdomind  SET tti_datcons = " & CDataSQL(strDatelab) & " , tti_datord = " & CDataSQL(strDatelab) & _
                               " WHERE codditt = " & CStrSQL(strDitta) & " AND (tti_tipork = 'Y' OR tti_tipork = 'X') "
                        Execute(sSQL, DBTIPO.PRJ1, Nothing)

                    ElseIf nckPosticipaDateAnte = 1 Then
                        ' The two dates are floored independently. For example, with strDatadisp
                        ' later than tti_datcons but earlier than tti_datord, only tti_datcons
                        ' changes.
                        sSQL = " UPDATE zzdomind  SET tti_datcons = " & CDataSQL(strDatadisp) & _
                               " WHERE codditt = " & CStrSQL(strDitta) & " AND tti_datcons < " & _
                               CDataSQL(strDatadisp) & " AND (tti_tipork = 'Y' OR tti_tipork = 'X') "
                        Execute(sSQL, DBTIPO.PRJ1, Nothing)
                        sSQL = " UPDATE zzdomind  SET tti_datord = " & CDataSQL(strDatadisp) & _
                               " WHERE codditt = " & CStrSQL(strDitta) & " AND tti_datord < " & _
                               CDataSQL(strDatadisp) & " AND (tti_tipork = 'Y' OR tti_tipork = 'X') "
                        Execute(sSQL, DBTIPO.PRJ1, Nothing)

                    End If

                End If
            End If

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Copies ar_coddb from artico onto matching rows. Rows whose article has a NULL ar_coddb, or
    ''' no artico row at all, keep their current tti_coddb.
    ''' </summary>
    Public Overridable Function CreaDomind8_21(ByVal strDitta As String) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE zzdomind  SET tti_coddb = ar_coddb " & _
                    " FROM zzdomind INNER JOIN artico ON zzdomind.codditt = artico.codditt AND zzdomind.tti_codart = artico.ar_codart " & _
                    " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_coddb IS NOT NULL"
            Execute(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Blanks tti_commeca and tti_subcommeca for articles with ar_gescomm = 'N'. Rows with a
    ''' nonzero tti_taskid are left alone.
    ''' </summary>
    Public Overridable Function CreaDomind8_22(ByVal strDitta As String, ByVal bModLEX As Boolean) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE zzdomind  SET tti_commeca = 0, tti_subcommeca = ' ' " & _
                        " FROM zzdomind INNER JOIN artico ON artico.codditt = zzdomind.codditt AND artico.ar_codart = zzdomind.tti_codart " & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND artico.ar_gescomm = 'N' AND tti_taskid = 0"
            Execute(sSQL, DBTIPO.PRJ1, Nothing)

            ' When bModLEX is False, the inserted "1=1" makes the test true for both ar_gesfasi
            ' 'N' and 'S'. When it is True, "1=0" limits the reset to 'N'. Articles with any other
            ' ar_gesfasi value are never touched.
            sSQL = " UPDATE zzdomind  SET tti_faseterz = 0 " & _
                      " FROM zzdomind INNER JOIN artico ON artico.codditt = zzdomind.codditt AND artico.ar_codart = zzdomind.tti_codart " & _
                      " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                      " AND (artico.ar_gesfasi = 'N' OR (artico.ar_gesfasi = 'S' AND " & NTSCStr(IIf(bModLEX = False, "1=1", "1=0")) & "))"
            Execute(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Only validates, changing no data. It appends one line to strErr for each distinct article
    ''' whose ar_tipoopz is neither blank nor 'O' while ar_gescomm or ar_gesfasi is 'S'. It returns
    ''' True regardless, so the caller must inspect strErr.
    ''' </summary>
    Public Overridable Function CreaDomind8_23(ByVal strDitta As String, ByRef strErr As String) As Boolean
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim i As Integer

        Try
            sSQL = " SELECT DISTINCT tti_codart FROM zzdomind" & _
                                    " INNER JOIN artico ON zzdomind.codditt = artico.codditt AND zzdomind.tti_codart = artico.ar_codart " & _
                                    " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_tipoopz <> ' ' AND ar_tipoopz <> 'O' AND (ar_gescomm = 'S' OR ar_gesfasi ='S')"
            dt = OpenRecordset(sSQL, DBTIPO.PRJ1, Nothing)

            If dt.Rows.Count > 0 Then
                Dim dr As DataRow
                For i = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(i)

                    ' Each message begins with vbCrLf, so a strErr that was empty ends up starting
                    ' with a line break.
                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: un articolo " & Chr(39) & NTSCStr(dr("tti_codart")) & Chr(39) & " fittizio (tipo opzione) non può essere gestito a fasi/commesse, correggere l'anagrafica articoli."

                    dr = Nothing
                Next

            End If
            dt.Clear()
            dt.Dispose()

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Warns for each distinct article and tti_commeca pair, among articles with ar_gescomm = 'S',
    ''' whose tti_commeca is above lCommessaPredef. Example: with lCommessaPredef = 100, a row with
    ''' tti_commeca 150 adds a message and a row with 80 does not.
    ''' </summary>
    Public Overridable Function CreaDomind8_24(ByVal strDitta As String, ByVal lCommessaPredef As Integer, ByRef strErr As String) As Boolean
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim i As Integer

        Try
            sSQL = " SELECT DISTINCT tti_codart, tti_commeca FROM zzdomind" & _
                                    " INNER JOIN artico ON zzdomind.codditt = artico.codditt AND zzdomind.tti_codart = artico.ar_codart " & _
                                    " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND tti_commeca > " & lCommessaPredef & " AND ar_gescomm = 'S'"
            dt = OpenRecordset(sSQL, DBTIPO.PRJ1, Nothing)

            If dt.Rows.Count > 0 Then
                Dim dr As DataRow
                For i = 0 To dt.Rows.Count - 1
                    dr = dt.Rows(i)

                    strErr = strErr & vbCrLf & "ATTENZIONE, è presente l'opzione \Bsdbemrp\Opzioni\ConsideraCommessaPredef = -1 e \Bsdbemrp\Opzioni\CommessaPredefinita = " & lCommessaPredef & " mentre esistono fabbisogni sull'articolo " & Chr(39) & NTSCStr(dr("tti_codart")) & Chr(39) & ", commessa " & NTSCStr(dr("tti_commeca")) & ". La commessa predefinita (stock) deve avere sempre un codice più elevato delle commesse reali perchè operi correttamente."

                    dr = Nothing
                Next

            End If
            dt.Clear()
            dt.Dispose()

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Returns tti_progr, tti_datcons and ar_fpfence for tipork 'R' rows whose article has a
    ''' nonzero ar_fpfence. The caller works out any new date and writes it back through
    ''' CreaDomind8_25_1.
    ''' </summary>
    Public Overridable Function CreaDomind8_25(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT tti_progr, tti_datcons, ar_fpfence FROM zzdomind" & _
                                  " INNER JOIN artico ON zzdomind.codditt = artico.codditt AND zzdomind.tti_codart = artico.ar_codart " & _
                                  " WHERE zzdomind.codditt = " & CStrSQL(strDitta) & _
                                  " AND zzdomind.tti_tipork = 'R' AND artico.ar_fpfence <> 0"
            ' dttTmp is ByRef, so the caller's reference is replaced by the table OpenRecordset
            ' returns, not filled in place.
            dttTmp = OpenRecordset(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Sets tti_datcons on the row identified by tti_progr within the company. The caller supplies
    ''' a date string that CDataSQL can format.
    ''' </summary>
    Public Overridable Function CreaDomind8_25_1(ByVal strDitta As String, ByVal strDatcons As String, ByVal nProgr As Integer) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE zzdomind  SET tti_datcons = " & CDataSQL(strDatcons) & _
                                       " WHERE codditt = " & CStrSQL(strDitta) & _
                                       " AND tti_progr =  " & nProgr
            Execute(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Covers articles with ar_gesfasi = 'N'. The LEFT JOIN keeps rows that have no artmaga entry,
    ''' so the am_* columns can be NULL while the ar_* values are still present.
    ''' </summary>
    Public Overridable Function CreaDomind8_26(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT tti_progr, tti_codart, tti_codmaga, tti_datcons, ar_perragg, ar_ggragg, am_perragg, am_ggragg" & _
                    " FROM (zzdomind INNER JOIN artico ON zzdomind.codditt = artico.codditt AND zzdomind.tti_codart = artico.ar_codart)" & _
                    " LEFT JOIN artmaga ON zzdomind.codditt = artmaga.codditt AND zzdomind.tti_codart = artmaga.am_codart AND zzdomind.tti_codmaga = artmaga.am_codmaga" & _
                    " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND artico.ar_gesfasi = 'N'"
            dttTmp = OpenRecordset(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Writes strDatcons to the row identified by nProgr unless the effective value is "G". A
    ''' non-empty artmaga value (strAmPerragg) decides on its own, and the artico value
    ''' (strArPerragg) counts only when the artmaga value is "". Example: am "" with ar "G" skips
    ''' the update, while any other non-empty am value with ar "G" updates.
    ''' </summary>
    Public Overridable Function CreaDomind8_26_1(ByVal strDitta As String, _
                                                 ByVal strAmPerragg As String, _
                                                 ByVal strArPerragg As String, _
                                                 ByVal strDatcons As String, _
                                                 ByVal nProgr As Integer) As Boolean
        Dim sSQL As String = ""

        Try
            If Not (strAmPerragg = "G" Or (strAmPerragg = "" And strArPerragg = "G")) Then
                sSQL = " UPDATE zzdomind  SET tti_datcons = " & CDataSQL(strDatcons) & _
                       " WHERE codditt = " & CStrSQL(strDitta) & " AND tti_progr =  " & nProgr
                Execute(sSQL, DBTIPO.PRJ1, Nothing)
            End If

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Phase-managed counterpart of CreaDomind8_26: it covers ar_gesfasi = 'S' and adds
    ''' tti_faseterz. The artfasi join is inner, so rows whose tti_faseterz has no artfasi entry are
    ''' not returned. artmaga is matched on the phase as well as the warehouse.
    ''' </summary>
    Public Overridable Function CreaDomind8_27(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT tti_progr, tti_codart, tti_faseterz, tti_codmaga, tti_datcons, ar_perragg, ar_ggragg, am_perragg, am_ggragg" & _
                    " FROM ((zzdomind INNER JOIN artico ON zzdomind.codditt = artico.codditt AND zzdomind.tti_codart = artico.ar_codart) " & _
                    " INNER JOIN artfasi ON zzdomind.codditt = artfasi.codditt AND zzdomind.tti_codart = artfasi.af_codart AND zzdomind.tti_faseterz = artfasi.af_fase)" & _
                    " LEFT JOIN artmaga ON zzdomind.codditt = artmaga.codditt AND zzdomind.tti_codart = artmaga.am_codart AND zzdomind.tti_faseterz = artmaga.am_fase AND zzdomind.tti_codmaga = artmaga.am_codmaga" & _
                    " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND artico.ar_gesfasi = 'S'"
            dttTmp = OpenRecordset(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Empties zzfabpri for the company. CreaFabPri8_2 only inserts, so without this step a
    ''' repeated run would append the same rows again.
    ''' </summary>
    Public Overridable Function CreaFabPri8_1(ByVal strDitta As String) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE FROM zzfabpri WHERE codditt = " & CStrSQL(strDitta)
            Execute(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
   
    ''' <summary>
    ''' Copies rows with tti_tipoopz blank or 'O' into zzfabpri. The ttl_colass, ttl_quantass,
    ''' ttl_colnett and ttl_quantnett columns all start at 0.
    ''' </summary>
    Public Overridable Function CreaFabPri8_2(ByVal strDitta As String, ByVal bTcp As Boolean) As Boolean
        Dim sSQL As String = ""
        Dim nIdx As Integer = 0

        Try
            ' This first pass takes only tti_tcindtagl = 0 and does not filter on quantity, so
            ' zero-quantity rows are copied too.
            sSQL = " INSERT INTO zzfabpri (codditt, instid, ttl_codart, ttl_codmaga, ttl_datcons, ttl_tipork, ttl_anno, ttl_serie, ttl_numord, ttl_riga, ttl_progrlp, ttl_progrpv, ttl_unmis, ttl_ump, ttl_colli, ttl_quant, ttl_commeca, ttl_subcommeca, ttl_lotto, ttl_codclie, ttl_colass, ttl_quantass, ttl_colnett, ttl_quantnett, ttl_datord, ttl_descr1, ttl_misura1, ttl_misura2, ttl_misura3, ttl_progrol, ttl_fase1, ttl_fase2, ttl_taskid, ttl_faseterz)" & _
                " SELECT " & CStrSQL(strDitta) & _
                ", instid, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, 0, 0, 0, 0, tti_datord, tti_descr1, tti_misura1, tti_misura2, tti_misura3, tti_progrol, tti_fase1, tti_fase2, tti_taskid, tti_faseterz" & _
                " FROM zzdomind WHERE zzdomind.codditt = " & CStrSQL(strDitta) & " AND (tti_tipoopz = ' ' OR tti_tipoopz = 'O') AND tti_tcindtagl = 0 ORDER BY tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv"

            Execute(sSQL, DBTIPO.PRJ1, Nothing)

            ' With bTcp, one INSERT per tti_tcindtagl value from 1 to 24 also carries tti_tctaglia
            ' and tti_tcindtagl, and skips zero quantities. Rows with any other tti_tcindtagl
            ' value are never copied.
            If bTcp Then
                For nIdx = 1 To 24

                    sSQL = " INSERT INTO zzfabpri (codditt, instid, ttl_codart, ttl_codmaga, ttl_datcons, ttl_tipork, ttl_anno, ttl_serie, ttl_numord, ttl_riga, ttl_progrlp, ttl_progrpv, ttl_unmis, ttl_ump, ttl_colli, ttl_quant, ttl_commeca, ttl_subcommeca, ttl_lotto, ttl_codclie, ttl_colass, ttl_quantass, ttl_colnett, ttl_quantnett, ttl_datord, ttl_descr1, ttl_misura1, ttl_misura2, ttl_misura3, ttl_progrol, ttl_fase1, ttl_fase2, ttl_taskid, ttl_faseterz, ttl_tctaglia, ttl_tcindtagl)" & _
                    " SELECT " & CStrSQL(strDitta) & _
                    ", instid, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, 0, 0, 0, 0, tti_datord, tti_descr1, tti_misura1, tti_misura2, tti_misura3, tti_progrol, tti_fase1, tti_fase2, tti_taskid, tti_faseterz, tti_tctaglia, tti_tcindtagl" & _
                    " FROM zzdomind WHERE zzdomind.codditt = " & CStrSQL(strDitta) & _
                    " AND (tti_tipoopz = ' ' OR tti_tipoopz = 'O') AND tti_tcindtagl = " & nIdx & " AND tti_quant <> 0 ORDER BY tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv"

                    Execute(sSQL, DBTIPO.PRJ1, Nothing)

                Next
            End If

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Returns the complement of CreaFabPri8_2's filter: every column of rows whose tti_tipoopz is
    ''' neither blank nor 'O'. They are sorted by the same key sequence for the caller to process in
    ''' order.
    ''' </summary>
    Public Overridable Function CreaFabPri8_3(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT * FROM zzdomind WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND tti_tipoopz <> ' ' AND tti_tipoopz <> 'O' ORDER BY tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv"
            dttTmp = OpenRecordset(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Adds one ttstlocs row per distinct article and mo_fase pair found on order lines with
    ''' mo_tipork 'R', mo_flevas not 'S', nonzero quantity and mo_magaz2 = 0. Only articles with
    ''' ar_consmrp = 'S' qualify, and each row is tagged with instid lIITTstlocs.
    ''' </summary>
    Public Overridable Function CreaListaArticoli_1(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByVal bIncludiArtNoInventario As Boolean, ByVal bImpegniFilt As Boolean, ByVal strSQLWHEREFiltICODBC As String) As Boolean
        Dim sSQL As String = ""

        Try
            ' tt_magaz is fixed at 9999 and tt_lotto receives mo_fase. The inner join to anagra
            ' drops lines whose order header's td_conto has no anagra row.
            sSQL = " INSERT INTO ttstlocs (codditt, instid, tt_codart, tt_magaz, tt_lotto) " & _
                        " SELECT DISTINCT " & CStrSQL(strDitta) & ", " & lIITTstlocs & ", mo_codart, 9999, mo_fase " & _
                        " FROM anagra INNER JOIN (artico INNER JOIN (testord INNER JOIN movord ON (testord.codditt = movord.codditt) AND (testord.td_numord = movord.mo_numord) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) AND (testord.td_tipork = movord.mo_tipork)) ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) ON anagra.codditt = testord.codditt AND anagra.an_conto = testord.td_conto " & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_consmrp = 'S' AND mo_tipork = 'R' AND mo_flevas <> 'S' AND mo_quant <> 0 AND mo_magaz2 = 0 "

            ' The caller's WHERE fragment is appended only when bImpegniFilt is True and the
            ' fragment is not blank after trimming.
            If bImpegniFilt = True And Trim(strSQLWHEREFiltICODBC) <> "" Then sSQL = sSQL & " AND " & strSQLWHEREFiltICODBC & " "

            Execute(sSQL, DBTIPO.PRJ1, Nothing)

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

End Class
