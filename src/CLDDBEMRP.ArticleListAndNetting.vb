' Builds the working tables for a netting run, one company (codditt) at a time, through a series
' of SQL statements. Articles are first collected into ttstlocs under one instance id, either from
' production lists or from article filters. Low-level codes are rebuilt in zzllcnew from
' bill-of-materials levels and then copied onto ttstlocs. Requirement rows in zzfabpri are pruned
' to the listed articles and copied into zzfabsec, which is then read back one level at a time.
' zzllcnew must be filled before CreaListaArticoliAddLLC_1 and CreaNetFabSecLowLevelCode8_3 run,
' because both join on it. Every method returns True on success and otherwise throws an
' NTSException built by GestError from the failing SQL text.
Imports SytaVan.CLN__STD
Imports SytaVan.CLDTABLESDL
Imports SytaVan.CLE__CLN_MATR
Imports System.Data.SqlClient
Imports SytaVan.CLE__APP


Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    ''' <summary>
    ''' Adds to instance lIITTstlocs the distinct article/fase pairs of production lists whose code
    ''' lies in the inclusive range lFiltDaLista..lFiltALista, for articles with ar_consmrp = 'S'
    ''' only. If the lower bound is greater than the upper, BETWEEN matches nothing and no rows are
    ''' added. tt_magaz starts at 9999. CreaListaArticoliAddLLC_1 later replaces it wherever a
    ''' zzllcnew row matches. The NOT EXISTS clause skips pairs already in the instance, so the
    ''' method can run after other fill steps without duplicating keys.
    ''' </summary>
    Public Overridable Function CreaListaArticoli_2(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByVal bIncludiArtNoInventario As Boolean, _
    ByVal lFiltDaLista As Integer, ByVal lFiltALista As Integer) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = " INSERT INTO ttstlocs (codditt, instid, tt_codart, tt_magaz, tt_lotto) " & _
                    " SELECT DISTINCT " & CStrSQL(strDitta) & ", " & lIITTstlocs & ", lp_codart, 9999, lp_fase " & _
                    " FROM listprod INNER JOIN artico ON listprod.codditt = artico.codditt AND listprod.lp_codart = artico.ar_codart " & _
                    " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_consmrp = 'S'" & _
                    " AND (lp_codlpro BETWEEN " & lFiltDaLista & " AND " & lFiltALista & ") " & _
                    " AND NOT EXISTS (SELECT tt_codart FROM ttstlocs AS T1 WHERE T1.instid = " & lIITTstlocs & _
                    " AND T1.tt_codart = listprod.lp_codart AND T1.tt_lotto = listprod.lp_fase)"

            Execute(sSQL)
            CreaListaArticoli_2 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Adds every article with ar_consmrp = 'S' and a nonzero ar_codtagl, keyed by its ar_ultfase,
    ''' to instance lIITTstlocs. Each optional filter narrows the selection only when it is nonzero
    ''' or non-empty. For example, nAnnoTCO = 0 and nCodStag = 5 append just " AND ar_codstag = 5".
    ''' There is no NOT EXISTS guard here, so a pair already in the instance is inserted again.
    ''' </summary>
    Public Overridable Function CreaListaArticoli_3(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByVal nAnnoTCO As Integer, _
    ByVal nCodStag As Integer, ByVal strCodvar1 As String, ByVal strValvar1 As String) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = " INSERT INTO ttstlocs (codditt, instid, tt_codart, tt_magaz, tt_lotto) " & _
                    " SELECT " & CStrSQL(strDitta) & ", " & lIITTstlocs & ", ar_codart, 9999, ar_ultfase " & _
                    " FROM artico " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & " AND ar_consmrp = 'S' AND ar_codtagl <> 0"
            If nAnnoTCO <> 0 Then
                sSQL = sSQL & " AND ar_anno = " & nAnnoTCO
            End If
            If nCodStag <> 0 Then
                sSQL = sSQL & " AND ar_codstag = " & nCodStag
            End If
            ' strCodvar1 is matched against ar_flmod and strValvar1 against ar_codvar1, so the two
            ' filters work independently of each other.
            If strCodvar1 <> "" Then
                sSQL = sSQL & " AND ar_flmod = " & CStrSQL(strCodvar1)
            End If
            If strValvar1 <> "" Then
                sSQL = sSQL & " AND ar_codvar1 = " & CStrSQL(strValvar1)
            End If

            Execute(sSQL)
            CreaListaArticoli_3 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Sets tt_lotto to 0 for listed articles with ar_gesfasi = 'N'. CreaLLCDaFasLiv8_1 gives such
    ''' articles zzllcnew rows with zln_fase 0, so after this step the fase join in
    ''' CreaListaArticoliAddLLC_1 can find them. Rows for articles with ar_gesfasi = 'S' keep their
    ''' fase.
    ''' </summary>
    Public Overridable Function CreaListaArticoli_4(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE ttstlocs " & _
                    " SET tt_lotto = 0 " & _
                    " FROM ttstlocs INNER JOIN artico ON artico.codditt = ttstlocs.codditt AND artico.ar_codart = ttstlocs.tt_codart " & _
                    " WHERE ttstlocs.codditt = " & CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & " AND artico.ar_gesfasi = 'N'"

            Execute(sSQL)
            CreaListaArticoli_4 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Copies each article/fase low-level code from zzllcnew into tt_magaz of the given instance.
    ''' Pairs with no zzllcnew row keep their previous tt_magaz, 9999 when CreaListaArticoli_2 or _3
    ''' inserted them. lTrov receives the value returned by Execute for this update.
    ''' </summary>
    Public Overridable Function CreaListaArticoliAddLLC_1(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByRef lTrov As Integer) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE ttstlocs SET ttstlocs.tt_magaz = zzllcnew.zln_llcode FROM ttstlocs " & _
                "INNER JOIN zzllcnew ON ttstlocs.codditt = zzllcnew.codditt AND ttstlocs.tt_codart = zzllcnew.zln_codart " & _
                "AND ttstlocs.tt_lotto = zzllcnew.zln_fase WHERE ttstlocs.codditt = " & CStrSQL(strDitta) & " AND ttstlocs.instid = " & lIITTstlocs
            lTrov = Execute(sSQL)
            CreaListaArticoliAddLLC_1 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds zzllcnew for the company from scratch. Articles with a bill of materials get a
    ''' fase-0 row whose level is ar_livmindb when bDaArtico is set, otherwise db_fascialiv. When
    ''' bModLex is false, only articles with ar_gesfasi = 'N' get that row. When bModLex is true,
    ''' every article with a bill gets it, and articles with ar_gesfasi = 'S' also get one row per
    ''' artfasi fase. The last insert gives the remaining articles level 9999, fase 0.
    ''' </summary>
    Public Overridable Function CreaLLCDaFasLiv8_1(ByVal strDitta As String, ByVal bDaArtico As Boolean, ByVal bModLex As Boolean) As Boolean
        Dim sSQL As String = ""

        Try
            ' The delete comes first so that rows from an earlier run, or from the other level
            ' source, do not mix with the new ones.
            sSQL = "DELETE FROM zzllcnew WHERE codditt = " & CStrSQL(strDitta)
            Execute(sSQL)

            If bDaArtico Then
                sSQL = " INSERT INTO zzllcnew (codditt, zln_codart, zln_llcode, zln_fase) SELECT DISTINCT " & CStrSQL(strDitta) & ", ar_codart, ar_livmindb, 0 " & _
                        "FROM artico INNER JOIN distbas ON artico.codditt = distbas.codditt AND artico.ar_coddb = distbas.db_coddb " & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & NTSCStr(IIf(bModLex, "", " AND ar_gesfasi = 'N'"))
                Execute(sSQL)
            Else
                sSQL = " INSERT INTO zzllcnew (codditt, zln_codart, zln_llcode, zln_fase) SELECT DISTINCT " & CStrSQL(strDitta) & ", ar_codart, db_fascialiv, 0 " & _
                        "FROM artico INNER JOIN distbas ON artico.codditt = distbas.codditt AND artico.ar_coddb = distbas.db_coddb " & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & NTSCStr(IIf(bModLex, "", " AND ar_gesfasi = 'N'"))
                Execute(sSQL)
            End If


            'Se il modulo integrato Lex accetta più codici elem., per ogni codart considera ogni fasciaLv. di default
            If bModLex Then
                ' Each phase row takes its level from af_livmindb and its fase from af_fase. An
                ' article therefore can hold several levels, one per fase, beside its fase-0 row.
                sSQL = " INSERT INTO zzllcnew (codditt, zln_codart, zln_llcode, zln_fase) SELECT DISTINCT " & CStrSQL(strDitta) & ", ar_codart, af_livmindb, af_fase " & _
                        "FROM (artico INNER JOIN distbas ON artico.codditt = distbas.codditt AND artico.ar_coddb = distbas.db_coddb) INNER JOIN artfasi ON artico.codditt = artfasi.codditt AND artico.ar_codart = artfasi.af_codart" & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & " AND ar_gesfasi = 'S'"
                Execute(sSQL)
            End If

            ' NOT EXISTS checks the article code only. An article that already has a row for any
            ' fase gets no 9999 row. Example: article A without a bill of materials ends as (A,
            ' 9999, 0). Article B with a bill and ar_gesfasi = 'S', with bModLex false, also ends
            ' as (B, 9999, 0).
            sSQL = " INSERT INTO zzllcnew (codditt, zln_codart, zln_llcode, zln_fase) SELECT " & CStrSQL(strDitta) & ", ar_codart, 9999, 0 " & _
                    "FROM artico WHERE codditt = " & CStrSQL(strDitta) & " AND NOT EXISTS (SELECT T1.zln_codart FROM zzllcnew AS T1 WHERE T1.codditt = " & CStrSQL(strDitta) & " AND T1.zln_codart = ar_codart)"
            Execute(sSQL)

            CreaLLCDaFasLiv8_1 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Empties zzfabsec and zzsuggaz for the company. It then calls ResetTblInstId for the four
    ''' temporary tables, passing each table's own instance id, so the netting steps that follow
    ''' start from empty working data.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_1(ByVal strDitta As String, ByVal lIIzzatt As Integer, ByVal lIIzzass As Integer, _
    ByVal lIIOrlist As Integer, ByVal lIIOrlisttc As Integer) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = "DELETE FROM zzfabsec WHERE codditt = " & CStrSQL(strDitta)
            Execute(sSQL)

            sSQL = "DELETE FROM zzsuggaz  WHERE codditt = " & CStrSQL(strDitta)
            Execute(sSQL)

            ResetTblInstId("TTZZATT", False, lIIzzatt)
            ResetTblInstId("TTZZASS", False, lIIzzass)
            ResetTblInstId("TTORLIST", False, lIIOrlist)
            ResetTblInstId("TTORLISTTC", False, lIIOrlisttc)

            CreaNetFabSecLowLevelCode8_1 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Deletes zzdomind and zzfabpri rows whose article and fase have no matching article/lotto
    ''' pair in the ttstlocs instance. Only listed articles then reach the copy into zzfabsec.
    ''' Because CreaListaArticoli_4 zeroes tt_lotto for non-fase articles, their rows survive here
    ''' only when they carry fase 0.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_2(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE FROM zzdomind" & _
                    " WHERE zzdomind.codditt = " & CStrSQL(strDitta) & _
                    " AND NOT EXISTS (SELECT tt_codart FROM ttstlocs WHERE ttstlocs.codditt = " & CStrSQL(strDitta) & _
                    " AND instid = " & lIITTstlocs & " AND zzdomind.tti_codart = ttstlocs.tt_codart AND zzdomind.tti_faseterz = ttstlocs.tt_lotto)"
            Execute(sSQL)

            sSQL = " DELETE FROM zzfabpri" & _
                    " WHERE zzfabpri.codditt = " & CStrSQL(strDitta) & _
                    " AND NOT EXISTS (SELECT tt_codart FROM ttstlocs WHERE ttstlocs.codditt = " & CStrSQL(strDitta) & _
                    " AND instid = " & lIITTstlocs & " AND zzfabpri.ttl_codart = ttstlocs.tt_codart AND zzfabpri.ttl_faseterz = ttstlocs.tt_lotto)"
            Execute(sSQL)

            CreaNetFabSecLowLevelCode8_2 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Copies zzfabpri into zzfabsec in two passes. Articles without a bill of materials (ar_coddb
    ''' IS NULL) get ttn_tipo 'MP'; the others get 'SL'. The inner join on zzllcnew supplies
    ''' ttn_fascialiv from zln_llcode. A requirement whose article/fase has no zzllcnew row is not
    ''' copied at all.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_3(ByVal strDitta As String) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = "INSERT INTO zzfabsec (codditt,  instid, ttn_codart,  ttn_codmaga,  ttn_datcons,  ttn_tipmaga, " & _
                    "ttn_datord,  ttn_unmis,  ttn_ump,  ttn_colli,  ttn_quant,  ttn_commeca,  ttn_subcommeca, " & _
                    "ttn_datval,  ttn_codclie,  ttn_colass,  ttn_qtaass,  ttn_colnett,  ttn_qtanett,  ttn_magimp, " & _
                    "ttn_tipo,  ttn_progfabsec,  ttn_rifriga,  ttn_qtaneces,  ttn_misura1,  ttn_misura2,  ttn_misura3, " & _
                    "ttn_fascialiv,  ttn_commecaord,  ttn_subcommeord,  ttn_codpadre,  ttn_codpadref, " & _
                    "ttn_tipork, ttn_anno, ttn_serie, ttn_numord, ttn_riga, ttn_progrlp, ttn_progrpv, ttn_progrol, " & _
                    "ttn_descr1, ttn_fase1, ttn_fase2, ttn_taskid, ttn_faseterz, ttn_totgg, ttn_tctaglia, " & _
                    "ttn_tcindtagl, ttn_tctagliap, ttn_tcindtaglp , ttn_tctagliapf, ttn_tcindtaglpf ) "
            ' In this column mapping, ttn_datval repeats ttl_datord and ttn_totgg takes ttl_lotto.
            ' The four assigned/net colli and quantity columns start at 0. Both parent codes are
            ' set to the article itself. The same ttl_tctaglia/ttl_tcindtagl pair fills all three
            ' cut pairs (base, p and pf). instid comes from zzfabpri, not from a parameter.
            sSQL = sSQL & " SELECT " & CStrSQL(strDitta) & _
                    ", zzfabpri.instid, ttl_codart,  ttl_codmaga,  ttl_datcons, 'P',   ttl_datord, " & _
                    "  ttl_unmis,  ttl_ump,  ttl_colli,  ttl_quant,  ttl_commeca,  ttl_subcommeca, ttl_datord, " & _
                    "  ttl_codclie,  0,  0,  0,  0, ttl_codmaga, 'MP', 0, 0, 0, ttl_misura1,   ttl_misura2,  ttl_misura3, zln_llcode, " & _
                    "ttl_commeca, ttl_subcommeca, ttl_codart, ttl_codart, " & _
                    "ttl_tipork, ttl_anno, ttl_serie, ttl_numord, ttl_riga, ttl_progrlp, ttl_progrpv, ttl_progrol, " & _
                    "ttl_descr1, ttl_fase1, ttl_fase2, ttl_taskid, ttl_faseterz, ttl_lotto, ttl_tctaglia, ttl_tcindtagl, " & _
                    "ttl_tctaglia, ttl_tcindtagl, ttl_tctaglia, ttl_tcindtagl " & _
                    "  FROM ((zzfabpri INNER JOIN artico ON zzfabpri.codditt = artico.codditt AND zzfabpri.ttl_codart = artico.ar_codart) " & _
                    "INNER JOIN zzllcnew ON zzfabpri.codditt = zzllcnew.codditt AND zzfabpri.ttl_codart = zzllcnew.zln_codart " & _
                    "AND zzfabpri.ttl_faseterz = zzllcnew.zln_fase)  " & _
                    "WHERE zzfabpri.codditt = " & CStrSQL(strDitta) & " AND ar_coddb IS NULL"

            Execute(sSQL)


            ' Same mapping as the first pass except ttn_tipo 'SL'. Keep both column lists in step
            ' with each other when adding a field.
            sSQL = "INSERT INTO zzfabsec (codditt, instid, ttn_codart,  ttn_codmaga,  ttn_datcons,  ttn_tipmaga, " & _
                "ttn_datord,  ttn_unmis,  ttn_ump,  ttn_colli,  ttn_quant,  ttn_commeca,  ttn_subcommeca, " & _
                "ttn_datval,  ttn_codclie,  ttn_colass,  ttn_qtaass,  ttn_colnett,  ttn_qtanett,  ttn_magimp, " & _
                "ttn_tipo,  ttn_progfabsec,  ttn_rifriga,  ttn_qtaneces,  ttn_misura1,  ttn_misura2,  ttn_misura3, " & _
                "ttn_fascialiv,  ttn_commecaord,  ttn_subcommeord,  ttn_codpadre,  ttn_codpadref, " & _
                "ttn_tipork, ttn_anno, ttn_serie, ttn_numord, ttn_riga, ttn_progrlp, ttn_progrpv, ttn_progrol, " & _
                "ttn_descr1, ttn_fase1, ttn_fase2, ttn_taskid, ttn_faseterz , ttn_totgg, ttn_tctaglia, ttn_tcindtagl, " & _
                "ttn_tctagliap, ttn_tcindtaglp, ttn_tctagliapf, ttn_tcindtaglpf) "
            sSQL = sSQL & " SELECT " & CStrSQL(strDitta) & _
                    ", zzfabpri.instid, ttl_codart,  ttl_codmaga,  ttl_datcons, 'P',   ttl_datord, " & _
                    "  ttl_unmis,  ttl_ump,  ttl_colli,  ttl_quant,  ttl_commeca,  ttl_subcommeca, ttl_datord, " & _
                    "  ttl_codclie, 0, 0, 0, 0, ttl_codmaga, 'SL', 0, 0, 0, ttl_misura1,   ttl_misura2,  ttl_misura3, zln_llcode, " & _
                    "ttl_commeca, ttl_subcommeca, ttl_codart, ttl_codart, " & _
                    "ttl_tipork, ttl_anno, ttl_serie, ttl_numord, ttl_riga, ttl_progrlp, ttl_progrpv, ttl_progrol, " & _
                    "ttl_descr1, ttl_fase1, ttl_fase2, ttl_taskid, ttl_faseterz, ttl_lotto, ttl_tctaglia, ttl_tcindtagl, " & _
                    "ttl_tctaglia, ttl_tcindtagl, ttl_tctaglia, ttl_tcindtagl " & _
                    "  FROM ((zzfabpri INNER JOIN artico ON zzfabpri.codditt = artico.codditt AND zzfabpri.ttl_codart = artico.ar_codart) " & _
                    "INNER JOIN zzllcnew ON zzfabpri.codditt = zzllcnew.codditt AND zzfabpri.ttl_codart = zzllcnew.zln_codart " & _
                    "AND zzfabpri.ttl_faseterz = zzllcnew.zln_fase)  " & _
                    "WHERE zzfabpri.codditt = " & CStrSQL(strDitta) & " AND ar_coddb IS NOT NULL"
            Execute(sSQL)

            CreaNetFabSecLowLevelCode8_3 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Reads all zzfabsec rows of the company in ttn_progr order. ttn_progr is not in the column
    ''' lists of CreaNetFabSecLowLevelCode8_3, so its value is whatever the table assigns to each
    ''' inserted row.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_4(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT *  FROM zzfabsec  WHERE codditt = " & CStrSQL(strDitta) & " ORDER BY ttn_progr "
            dttTmp = OpenRecordset(sSQL)
            CreaNetFabSecLowLevelCode8_4 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Updates the single zzfabsec row whose ttn_progr equals nProgr. In an SQL UPDATE every
    ''' right-hand column reference reads the row's value from before the update. So ttn_codmagapadr
    ''' and ttn_magnorm keep the original warehouse while ttn_codmaga and ttn_magroot become
    ''' nMagazTransit. Example: ttn_codmaga 3 and nMagazTransit 7 give codmaga 7, magroot 7,
    ''' codmagapadr 3, magnorm 3. ttn_rigaprogr points the row at itself, and ttn_liv and
    ''' ttn_ultmagapadr start at 0.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_4_1(ByVal strDitta As String, ByVal nUltMaga As Integer, ByVal strTipoRoot As String, _
    ByVal strTipoPadr As String, ByVal strGesvarRoot As String, ByVal strGesvarPadr As String, _
    ByVal strUMP As String, ByVal nMagazTransit As Integer, ByVal dtData1 As DateTime, ByVal nProgr As Integer) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE zzfabsec set ttn_ultmaga = " & nUltMaga & _
                    " , ttn_tiporoot = " & CStrSQL(strTipoRoot) & _
                    ", ttn_tipopadr = " & CStrSQL(strTipoPadr) & _
                    " , ttn_gesvarroot = " & CStrSQL(strGesvarRoot) & _
                    ", ttn_gesvarpadr = " & CStrSQL(strGesvarPadr) & _
                    " , ttn_ump = " & CStrSQL(strUMP) & _
                    ", ttn_interralb = 'N', ttn_proven ='M', ttn_codmagapadr = ttn_codmaga " & _
                    " , ttn_magroot = " & nMagazTransit & _
                    ", ttn_ultmagapadr = 0, ttn_codmaga= " & nMagazTransit & _
                    " , ttn_datiniz = " & CDataSQL(dtData1) & _
                    ", ttn_liv = 0, ttn_rigaprogr = ttn_progr " & _
                    ", ttn_ordmax = " & CDataSQL(IntSetDate("31/12/2099")) & _
                    ", ttn_magnorm = ttn_codmaga" & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND ttn_progr = " & nProgr
            Execute(sSQL)

            CreaNetFabSecLowLevelCode8_4_1 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Returns each distinct low-level code of the company once, in ascending order. The 9999 level
    ''' given to articles without a bill of materials therefore comes last. Example: codes {2, 0,
    ''' 9999, 2} yield 0, 2, 9999.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_5(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT DISTINCT zln_llcode  FROM ZZLLCNEW  WHERE codditt = " & CStrSQL(strDitta) & " ORDER BY zln_llcode"
            dttTmp = OpenRecordset(sSQL)
            CreaNetFabSecLowLevelCode8_5 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Returns the zzfabsec rows with positive quantity at level nFascialiv, joined with article
    ''' planning fields. Articles with ar_gesfasi = 'N' match artmaga by article and warehouse only.
    ''' Articles with ar_gesfasi = 'S' must also have an artfasi row for ttn_faseterz and match
    ''' artmaga by fase too. The LEFT JOIN leaves am_perragg and am_ggragg null when no artmaga row
    ''' exists. strX is inserted verbatim, so it must be empty or start with " AND".
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_5_1(ByVal strDitta As String, ByVal nFascialiv As Integer, _
    ByVal strX As String, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT zzfabsec.*, ar_rrfence, ar_fcorrlt, ar_gescomm, ar_gesfasi, ar_ggant, ar_codvar1, ar_codtagl, " & _
                    "ar_perragg, ar_ggragg, am_perragg, am_ggragg  FROM (zzfabsec INNER JOIN artico ON zzfabsec.codditt = artico.codditt AND zzfabsec.ttn_codart = artico.ar_codart) " & _
                    "LEFT JOIN artmaga ON zzfabsec.codditt = artmaga.codditt AND zzfabsec.ttn_codart = artmaga.am_codart AND zzfabsec.ttn_codmaga = artmaga.am_codmaga " & _
                    "WHERE zzfabsec.codditt = " & CStrSQL(strDitta) & " AND ttn_quant > 0" & strX & " AND ttn_fascialiv = " & nFascialiv & " AND ar_gesfasi = 'N' " & _
                    " UNION  SELECT zzfabsec.*, ar_rrfence, ar_fcorrlt, ar_gescomm, ar_gesfasi, ar_ggant, ar_codvar1, ar_codtagl, " & _
                    "ar_perragg, ar_ggragg, am_perragg, am_ggragg  " & _
                    "FROM ((zzfabsec INNER JOIN artico ON zzfabsec.codditt = artico.codditt AND zzfabsec.ttn_codart = artico.ar_codart) " & _
                    "INNER JOIN artfasi ON zzfabsec.codditt = artfasi.codditt AND zzfabsec.ttn_codart = artfasi.af_codart AND zzfabsec.ttn_faseterz = artfasi.af_fase) " & _
                    "LEFT JOIN artmaga ON zzfabsec.codditt = artmaga.codditt AND zzfabsec.ttn_codart = artmaga.am_codart AND zzfabsec.ttn_faseterz = artmaga.am_fase AND zzfabsec.ttn_codmaga = artmaga.am_codmaga " & _
                    "WHERE zzfabsec.codditt = " & CStrSQL(strDitta) & " AND ttn_quant > 0" & strX & " AND ttn_fascialiv = " & nFascialiv & " AND ar_gesfasi = 'S' " & _
                    " ORDER BY ttn_codart, ttn_faseterz, ttn_tcindtagl, ttn_datcons, ttn_magnorm, ttn_codmaga, ttn_ultmaga, ttn_commeca, " & _
                    " ttn_unmis, ttn_ump, ttn_misura1, ttn_misura2, ttn_misura3, ttn_codpadref, ttn_magroot, ttn_taskid"

            'Se ho due tagliatelle con lo stesso codart e lo stesso codmaga ma fase terz diversa, le righe con fase diversa
            ' verrebbero mischiate: fase e tcindtagl sono inseriti nell'ordinamento

            dttTmp = OpenRecordset(sSQL)
            CreaNetFabSecLowLevelCode8_5_1 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Looks for 'X'-type ttorlist rows in instance lIIOrlist that share the grouping key and have
    ''' ol_pmtaskid 0, and returns their ol_progr. The key is article, fase, delivery date, the two
    ''' warehouses (nXXXUltMaga to ol_magaz, nXXXCodMaga to ol_magaz2), order commessa and both
    ''' units. An empty result means no existing row has that key.
    ''' </summary>
    Public Overridable Function CreaNetFabSecLowLevelCode8_5_1_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal strCodart As String, ByVal nFaseTerz As Integer, _
    ByVal dtDatCons As DateTime, ByVal nXXXUltMaga As Integer, ByVal nXXXCodMaga As Integer, ByVal lTempCommecaOrd As Integer, _
    ByVal strUnmis As String, ByVal strUmp As String, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, _
    ByVal strSubCommeca As String, ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT ol_progr FROM ttorlist " & _
                   " WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                   "instid = " & lIIOrlist & " AND " & _
                   "ol_tipork = 'X' AND ol_codart = " & CStrSQL(strCodart) & " AND " & _
                   "ol_fase = " & nFaseTerz & " AND " & _
                   "ol_datcons = " & CDataSQL(dtDatCons) & " AND " & _
                   "ol_magaz = " & nXXXUltMaga & " AND " & _
                   "ol_magaz2 = " & nXXXCodMaga & " AND " & _
                   "ol_commeca = " & lTempCommecaOrd & " AND " & _
                   "ol_unmis = " & CStrSQL(strUnmis) & " AND " & _
                   "ol_ump = " & CStrSQL(strUmp) & " AND " & _
                   "ol_pmtaskid = 0 "
            ' The two options exclude each other. When both flags are true, only the three
            ' measures are compared and the sub-commessa is ignored.
            If bConsideraMisureNeiRaggrupp Then
                sSQL = sSQL & _
                       " AND ol_misura1 = " & CDblSQL(dMisura1) & _
                       " AND ol_misura2 = " & CDblSQL(dMisura2) & _
                       " AND ol_misura3 = " & CDblSQL(dMisura3)

            ElseIf bNonRaggSeSubCommDiv Then
                ' When lTempCommecaOrd is 0, the sub-commessa is compared with a single space
                ' instead of strSubCommeca. Example: commessa 0 with strSubCommeca "A" adds " AND
                ' ol_subcommeca = ' '".
                sSQL = sSQL & " AND ol_subcommeca = " & _
                                CStrSQL(IIf(lTempCommecaOrd = 0, " ", strSubCommeca))
            End If

            dttTmp = OpenRecordset(sSQL)
            CreaNetFabSecLowLevelCode8_5_1_1 = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
