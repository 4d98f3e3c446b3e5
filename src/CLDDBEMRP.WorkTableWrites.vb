' Writes rows to a set of work tables (zzdispsca, zzsuggaz, ttorlist, ttorlisttc, ttstlocs,
' TTZZATT and TTZZASS) by building SQL text with the argument values inlined and passing it to
' Execute. Each Insert method creates one row from its arguments. The AddQuant methods add to the
' colli and quantity already stored, while the UpdateQuant methods overwrite them. Text, decimals
' and dates are formatted through CStrSQL, CDblSQL and CDataSQL, and integers are concatenated as
' they are. Every method either returns True or throws an NTSException built by GestError from the
' caught exception and the statement text, so a False result never reaches a caller.
Imports SytaVan.CLN__STD
Imports System.Data.Common
Imports SytaVan.CLE__APP

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    ''' <summary>
    ''' Writes one zzdispsca row in which each of the 37 arguments fills one column, in declaration
    ''' order, from codditt to ttd_tcindtagl. The order date arrives as a string (strDataOrd) while
    ''' the delivery date is a Date, and both go through CDataSQL. ttd_tipo takes strTipo, the
    ''' column that UpdateQuantZZDispSca later narrows its update by.
    ''' </summary>
    Public Overridable Function InsertZZDispSca(ByVal strDitta As String, ByVal nInstid As Integer, ByVal strCodart As String, _
                                                ByVal nCodMaga As Integer, ByVal dtDatCons As Date, ByVal strTipork As String, _
                                                ByVal nAnno As Integer, ByVal strSerie As String, ByVal nNumord As Integer, _
                                                ByVal lRiga As Integer, ByVal lProgrOL As Integer, ByVal lProgrLP As Integer, _
                                                ByVal lProgrPV As Integer, ByVal nLotto As Integer, ByVal lCommeca As Integer, _
                                                ByVal strUnmis As String, ByVal strUmp As String, ByVal dColli As Decimal, _
                                                ByVal dQuant As Decimal, ByVal strSubCommeca As String, ByVal nCodclie As Integer, _
                                                ByVal nProgrFP As Integer, ByVal nProgrFS As Integer, ByVal strTipo As String, _
                                                ByVal strDescr1 As String, ByVal strDescr2 As String, ByVal dMisura1 As Decimal, _
                                                ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strDataOrd As String, _
                                                ByVal nCommecaOrd As Integer, ByVal lConto1 As Integer, ByVal lConto2 As Integer, _
                                                ByVal nTaskId As Integer, ByVal nFaseTerz As Integer, _
                                                ByVal strDescrTagliaTCP As String, ByVal nIndiceTagliaTCP As Integer) As Boolean
        'ttd_faseterz ttd_tctaglia ttd_tcindtagl
        Dim strSQL As String = ""
        Try
            ' Values are matched to columns by position only, so adding or moving a column means
            ' editing the column list and the VALUES list at the same place. A shift either puts
            ' values into the wrong columns without any error, or fails on a count mismatch.
            strSQL = " INSERT INTO zzdispsca " & _
                     "(codditt, instid, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
                     " ttd_progrol, ttd_progrlp, ttd_progrpv, ttd_lotto, ttd_commeca, ttd_unmis, ttd_ump, ttd_colli, ttd_quant, ttd_subcommeca, " & _
                     " ttd_codclie, ttd_progrfp, ttd_progrfs, ttd_tipo, ttd_descr1, ttd_descr2, ttd_misura1, ttd_misura2, ttd_misura3, ttd_datord, ttd_commecaord, ttd_conto1, ttd_conto2, ttd_taskid, ttd_faseterz, ttd_tctaglia, ttd_tcindtagl) " & _
                     " VALUES (" & CStrSQL(strDitta) & ", " & nInstid & ", " & CStrSQL(strCodart) & ", " & nCodMaga & ", " & _
                     CDataSQL(dtDatCons) & ", " & CStrSQL(strTipork) & " , " & nAnno & ", " & CStrSQL(strSerie) & ", " & _
                     nNumord & ", " & lRiga & ", " & lProgrOL & ", " & lProgrLP & ", " & lProgrPV & " , " & nLotto & ", " & _
                     lCommeca & ", " & CStrSQL(strUnmis) & " , " & CStrSQL(strUmp) & ", " & CDblSQL(dColli) & ", " & _
                     CDblSQL(dQuant) & " , " & CStrSQL(strSubCommeca) & " , " & nCodclie & ", " & nProgrFP & ", " & _
                     nProgrFS & ", " & CStrSQL(strTipo) & ", " & _
                     CStrSQL(strDescr1) & " , " & CStrSQL(strDescr2) & ", " & CDblSQL(dMisura1) & ", " & _
                     CDblSQL(dMisura2) & ", " & CDblSQL(dMisura3) & ", " & CDataSQL(strDataOrd) & " , " & _
                     nCommecaOrd & ", " & lConto1 & ", " & lConto2 & ", " & nTaskId & ", " & nFaseTerz & "," & CStrSQL(strDescrTagliaTCP) & "," & nIndiceTagliaTCP & ")"

            ' Every write in this file goes to the company database (DBAZI).
            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            ' The exception is passed to GestError together with the statement text and the
            ' application's error info, then rethrown as NTSException, so the caller sees the
            ' failing SQL in the error instead of a False return.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Writes one zzsuggaz row holding two quantity and date pairs: dQuant and dtDatcons go to
    ''' tts_quant1 and tts_datcons1, and dQuant2 and dtDatcons2 go to tts_quant2 and tts_datcons2.
    ''' Several arguments land in columns with other names: nCodmaga in tts_codmaga1, strMsg in
    ''' tts_testo, nFaseTerz in tts_fase and dLotto in tts_colli2. Unlike zzdispsca and ttorlist,
    ''' the row has no instid column.
    ''' </summary>
    Public Overridable Function InsertZZSuggaz(ByVal strDitta As String, ByVal strCodart As String, ByVal strUmp As String, _
                                               ByVal dQuant As Decimal, ByVal dQuant2 As Decimal, ByVal dtDatcons As Date, ByVal dtDatcons2 As Date, _
                                               ByVal nCodmaga As Integer, ByVal nCommeca As Integer, ByVal strSubc As String,
                                               ByVal strTiposugg As String, ByVal strMsg As String,
                                               ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                               ByVal nNumord As Integer, ByVal nRiga As Integer, _
                                               ByVal nProgrol As Integer, ByVal strTaglia As String, ByVal nIndTag As Integer, _
                                               ByVal nFaseTerz As Integer, ByVal dLotto As Decimal) As Boolean
        Dim strSQL As String = ""
        Try
            ' The 22 column names and the 22 values are again paired by position. Note that the
            ' last value, dLotto, is written through CDblSQL into tts_colli2.
            strSQL = " INSERT INTO zzsuggaz " & _
                     "(codditt, tts_codart, tts_ump, tts_quant1, tts_quant2, tts_datcons1, tts_datcons2, tts_codmaga1, " & _
                     " tts_commeca, tts_subcommeca, tts_tiposugg, tts_testo, tts_tipork, tts_anno, tts_serie, tts_numord, tts_riga, tts_progrol, " & _
                     " tts_tctaglia, tts_tcindtagl, tts_fase, tts_colli2) " & _
                     " VALUES (" & CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & CStrSQL(strUmp) & ", " & _
                     CDblSQL(dQuant) & " , " & CDblSQL(dQuant2) & ", " & CDataSQL(dtDatcons) & ", " & CDataSQL(dtDatcons2) & ", " & _
                     nCodmaga & " , " & nCommeca & ", " & CStrSQL(strSubc) & ", " & CStrSQL(strTiposugg) & ", " & CStrSQL(strMsg) & ", " & CStrSQL(strTipork) & ", " & _
                     nAnno & ", " & CStrSQL(strSerie) & ", " & nNumord & " , " & nRiga & ", " & nProgrol & ", " & _
                     CStrSQL(strTaglia) & ", " & nIndTag & " , " & nFaseTerz & ", " & CDblSQL(dLotto) & ")"

            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Writes one ttorlist row keyed by codditt, instid and ol_progr, the same three values that
    ''' AddQuantTTOrlist and UpdateQuantTTOrlist match on. If two rows in one instance share an
    ''' nProgr, those later updates change both. Column names differ from argument names for
    ''' nFaseTerz (ol_fase), lTaskid (ol_pmtaskid) and nOlProgr (ol_olprogr). Three warehouse codes
    ''' are stored, in ol_magaz, ol_magaz2 and ol_magimp.
    ''' </summary>
    Public Overridable Function InsertTTOrlist(ByVal strDitta As String, ByVal nInstid As Integer, ByVal nProgr As Integer, _
                                               ByVal strTipork As String, ByVal lConto As Integer, _
                                               ByVal strCodart As String, ByVal nMagaz As Integer, ByVal nMagaz2 As Integer, ByVal nMagImp As Integer, _
                                               ByVal dtDatCons As Date, ByVal dtDatOrd As Date, ByVal strUnmis As String, ByVal strUmp As String, _
                                               ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal nCommeca As Integer, ByVal strSubCommeca As String, ByVal nCodclie As Integer, _
                                               ByVal nCommen As Integer, ByVal nOlProgr As Integer, _
                                               ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, _
                                               ByVal nFaseTerz As Integer, ByVal lTaskid As Integer, ByVal strOffreq As String, _
                                               ByVal strNote As String, ByVal strTaglia As String, ByVal nIndTaglia As Integer) As Boolean
        Dim strSQL As String = ""
        Try
            ' Both dates pass through CDataSQL and the five decimals (colli, quantity and three
            ' measures) through CDblSQL. The remaining numbers are concatenated as plain integers,
            ' and the text fields, including ol_offreq and ol_note, go through CStrSQL.
            strSQL = " INSERT INTO ttorlist " & _
                     "(codditt, instid, ol_progr, ol_tipork, ol_conto, ol_codart, ol_magaz, ol_magaz2, ol_magimp, ol_datcons, " & _
                     " ol_datord, ol_unmis, ol_ump, ol_colli, ol_quant, ol_commeca, ol_subcommeca, ol_codclie, ol_commen, ol_olprogr, ol_misura1, " & _
                     " ol_misura2, ol_misura3, ol_fase, ol_pmtaskid, ol_offreq, ol_note, ol_tctaglia, ol_tcindtagl ) " & _
                     " VALUES (" & CStrSQL(strDitta) & ", " & nInstid & ", " & nProgr & ", " & CStrSQL(strTipork) & _
                     ", " & lConto & ", " & CStrSQL(strCodart) & " , " & nMagaz & ", " & nMagaz2 & ", " & _
                     nMagImp & " , " & CDataSQL(dtDatCons) & ", " & CDataSQL(dtDatOrd) & ", " & CStrSQL(strUnmis) & " , " & _
                     CStrSQL(strUmp) & ", " & CDblSQL(dColli) & " , " & CDblSQL(dQuant) & ", " & nCommeca & ", " & _
                     CStrSQL(strSubCommeca) & " , " & nCodclie & ", " & nCommen & ", " & nOlProgr & " , " & _
                     CDblSQL(dMisura1) & ", " & CDblSQL(dMisura2) & ", " & CDblSQL(dMisura3) & ", " & _
                     nFaseTerz & ", " & lTaskid & ", " & CStrSQL(strOffreq) & " , " & CStrSQL(strNote) & ", " & _
                     CStrSQL(strTaglia) & ", " & nIndTaglia & ")"

            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Writes one size quantity of a proposed order to ttorlisttc. The column is picked by size
    ''' index, padded to two digits: index 3 writes ol_quant03 and index 12 writes ol_quant12. Each
    ''' call creates the row of its instid and ol_progr, so further quantities of that row go
    ''' through AddQuantTTOrlistTC.
    ''' </summary>
    Public Overridable Function InsertTTOrlistTC(nIndiceTagliaTCP As Integer, ByVal strDitta As String, ByVal nInstid As Integer, ByVal nProgr As Integer, _
                                                 ByVal dQuant As Decimal) As Boolean
        Dim strSQL As String = ""
        Try
            ' Only the one quantity column named by the index is listed, so each other ol_quantNN
            ' column of the new row gets whatever the table supplies for omitted columns. The
            ' codditt, instid and ol_progr values are the same kind of key that InsertTTOrlist
            ' writes to ttorlist.
            strSQL = " INSERT INTO ttorlisttc " & _
                         "(codditt, instid, ol_progr, ol_quant" & Format(nIndiceTagliaTCP, "00") & ")" & _
                     " VALUES (" & CStrSQL(strDitta) & ", " & nInstid & ", " & nProgr & ", " & CDblSQL(dQuant) & ")"

            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Stores a low-level code per article. nLLC goes into tt_magaz and nFaseTerz into tt_lotto, so
    ''' readers of ttstlocs must read those columns with that meaning. An article and phase already
    ''' in the instance keep their row.
    ''' </summary>
    Public Overridable Function InsertTTStlocs(ByVal strDitta As String, ByVal nInstid As Integer, ByVal strCodart As String, _
                                               ByVal nLLC As Integer, ByVal nFaseTerz As Integer) As Boolean
        Dim strSQL As String = ""
        Try
            ' The existence test and the insert form one statement: a SELECT with no FROM yields a
            ' single row of literals, and NOT EXISTS filters it out when a row with the same
            ' company, instance, article and tt_lotto is already there. tt_magaz is not part of
            ' the test. For example, a first call with nLLC 2 and a repeat with nLLC 3 for the
            ' same article and phase leave 2 stored.
            strSQL = " INSERT INTO ttstlocs " & _
                     "(codditt, instid, tt_codart, tt_magaz, tt_lotto) " & _
                     " SELECT " & CStrSQL(strDitta) & ", " & nInstid & ", " & CStrSQL(strCodart) & ", " & _
                     nLLC & ", " & nFaseTerz & _
                     " WHERE NOT EXISTS (SELECT tt_codart FROM ttstlocs WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & nInstid & " AND tt_codart = " & CStrSQL(strCodart) & " AND tt_lotto = " & nFaseTerz & ")"

            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Writes one work phase of a proposed order. The executed times and quantities start at 0,
    ''' at_flevas is fixed to 'C', at_progrol to 0 and at_sutipork to 'H'. Of the times and
    ''' quantities, only the planned ones come from the caller.
    ''' </summary>
    Public Overridable Function InsertTTZZAtt(ByVal strDitta As String, ByVal nInstid As Integer, ByVal lProgr As Integer, _
                                              ByVal nFase As Integer, ByVal strCoddb As String, ByVal lCodlavo As Integer, _
                                              ByVal nIdproj As Integer, ByVal dTempattpr As Decimal, ByVal dTempesepr As Decimal, _
                                              ByVal dtMinima As Date, ByVal nSuolprogr As Integer, ByVal nSufase As Integer, _
                                              ByVal strRelaz As String, ByVal dQuantPr As Decimal, ByVal nSuprogrol As Integer, _
                                              ByVal dtDatCons As Date, ByVal strTerzista As String, ByVal nSuanno As Integer, _
                                              ByVal strSuserie As String, ByVal nSunumord As Integer, ByVal nSuriga As Integer, _
                                              ByVal strNote As String) As Boolean
        ' strRelaz goes into at_relazsuc and dQuantPr into at_qtapr. The su-prefixed arguments
        ' (nSuolprogr, nSufase, nSuprogrol, nSuanno, strSuserie, nSunumord, nSuriga) fill the
        ' at_su columns of the same suffix. strTerzista fills at_terzista.
        Dim strSQL As String = ""
        Try
            ' The fixed literals sit at their column positions: the "0, 0, 'C'" group fills
            ' at_tempattees, at_tempesees and at_flevas, the "0, 0" after dQuantPr fills at_qtaes
            ' and at_progrol, and 'H' fills at_sutipork. A column inserted near any of these means
            ' recounting both lists.
            strSQL = " INSERT INTO TTZZATT " & _
                     "(codditt, instid, at_progr, at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, " & _
                     " at_tempesepr, at_tempattees, at_tempesees, at_flevas, " & _
                     " at_dtminima, at_suolprogr, at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_progrol, at_suprogrol, at_datcons, " & _
                     " at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note) " & _
                     " VALUES (" & CStrSQL(strDitta) & ", " & nInstid & ", " & lProgr & ", " & nFase & ", " & _
                     CStrSQL(strCoddb) & " , " & lCodlavo & ", " & nIdproj & ", " & CDblSQL(dTempattpr) & ", " & _
                     CDblSQL(dTempesepr) & ", 0, 0, 'C', " & _
                     CDataSQL(dtMinima) & " , " & nSuolprogr & ", " & nSufase & ", " & CStrSQL(strRelaz) & ", " & _
                     CDblSQL(dQuantPr) & ", 0, 0, " & nSuprogrol & ", " & CDataSQL(dtDatCons) & ", " & _
                     CStrSQL(strTerzista) & ", 'H', " & nSuanno & ", " & CStrSQL(strSuserie) & ", " & nSunumord & ", " & _
                     nSuriga & ", " & CStrSQL(strNote) & ")"

            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Writes one TTZZASS row for a progressive and phase, with as_percent fixed at 100 and
    ''' as_progrol at 0, so neither is taken from the caller. nConcova is stored in as_contocontr,
    ''' and the other arguments fill the as_ column of the matching name.
    ''' </summary>
    Public Overridable Function InsertTTZZAss(ByVal strDitta As String, ByVal nInstid As Integer, ByVal lProgr As Integer, _
                                               ByVal nFase As Integer, ByVal nCodcent As Integer, ByVal dValore As Decimal, _
                                               ByVal dValmo As Decimal, ByVal nControp As Integer, ByVal nConcova As Integer, _
                                               ByVal nCodcena As Integer, ByVal dCmacora As Decimal, ByVal dPagaora As Decimal, _
                                               ByVal dPagaoratt As Decimal, ByVal dCmacoratt As Decimal) As Boolean
        Dim strSQL As String = ""
        Try
            ' The two literals 100 and 0 follow nCodcent in the VALUES list, matching as_percent
            ' and as_progrol in the column list. After them come dValore, dValmo, nControp and
            ' nConcova, in that order.
            strSQL = " INSERT INTO TTZZASS " & _
                     "(codditt, instid, as_progr, as_fase, as_codcent, as_percent, as_progrol, as_valore, " & _
                     " as_valmo, as_controp, as_contocontr, as_codcena, as_cmacora, as_pagaora, as_pagaoratt, as_cmacoratt) " & _
                     " VALUES (" & CStrSQL(strDitta) & ", " & nInstid & ", " & lProgr & ", " & nFase & ", " & _
                     nCodcent & " , 100, 0, " & CDblSQL(dValore) & ", " & CDblSQL(dValmo) & ", " & nControp & ", " & _
                     nConcova & " , " & nCodcena & ", " & CDblSQL(dCmacora) & ", " & CDblSQL(dPagaora) & ", " & CDblSQL(dPagaoratt) & " , " & _
                     CDblSQL(dCmacoratt) & ")"

            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' The database adds dColli and dQuant to the stored values itself, so no prior read is needed.
    ''' For example, a row with ttd_quant 10 and dQuant 2.5 ends at 12.5, and negative arguments
    ''' lower the totals. The row is found by codditt and ttd_progr alone, with no instid in the
    ''' condition.
    ''' </summary>
    Public Overridable Function AddQuantZZDispSca(ByVal strDitta As String, ByVal nProgr As Integer, ByVal dColli As Decimal, ByVal dQuant As Decimal) As Boolean
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE zzdispsca" & _
                     " SET ttd_colli = ttd_colli + " & CDblSQL(dColli) & " , ttd_quant = ttd_quant + " & CDblSQL(dQuant) & _
                     " WHERE codditt = " & CStrSQL(strDitta) & " AND ttd_progr = " & nProgr
            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Overwrites colli and quantity instead of adding to them. Unlike AddQuantZZDispSca, it
    ''' matches on ttd_progrol, so every row of the company that carries that value is changed,
    ''' narrowed only by the strTipo filter below.
    ''' </summary>
    Public Overridable Function UpdateQuantZZDispSca(ByVal strDitta As String, ByVal nProgr As Integer, ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal strTipo As String) As Boolean
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE zzdispsca" & _
                     " SET ttd_colli = " & CDblSQL(dColli) & " , ttd_quant = " & CDblSQL(dQuant) & _
                     " WHERE codditt = " & CStrSQL(strDitta) & " AND ttd_progrol = " & nProgr
            ' Each filter starts with AND because it is appended after the WHERE clause built
            ' above. A strTipo other than O, H or Y appends nothing, so all rows with that
            ' ttd_progrol receive the new colli and quantity.
            Select Case strTipo
                Case "O"
                    strSQL += " AND ttd_tipo IN ('H','J') "
                Case "H"
                    strSQL += " AND ttd_tipo IN ('I','K') "
                Case "Y"
                    strSQL += " AND ttd_tipo = 'T' "
            End Select
            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' lIIOrlist is matched against instid, so it must be the instance under which InsertTTOrlist
    ''' wrote the row. Colli and quantity grow in place: for example, ol_colli 4 plus dColli 1 gives
    ''' 5. If no row has that key, the UPDATE changes nothing.
    ''' </summary>
    Public Overridable Function AddQuantTTOrlist(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal nProgr As Integer, ByVal dColli As Decimal, ByVal dQuant As Decimal) As Boolean
        Dim strSQL As String = ""
        Try
            strSQL = " UPDATE ttorlist" & _
                     " SET ol_colli = ol_colli + " & CDblSQL(dColli) & " , ol_quant = ol_quant + " & CDblSQL(dQuant) & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_progr = " & nProgr
            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Overwrites colli and quantity of the ttorlist row with the same codditt, instid and ol_progr
    ''' key as AddQuantTTOrlist. For O and H, nOlprogr is ignored. For Y, ol_olprogr is replaced as
    ''' well, the column InsertTTOrlist filled from nOlProgr.
    ''' </summary>
    Public Overridable Function UpdateQuantTTOrlist(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal nProgr As Integer, ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal nOlprogr As Integer, ByVal strTipo As String) As Boolean
        Dim strSQL As String = ""
        Try
            Select Case strTipo
                Case "O", "H"
                    strSQL = " UPDATE ttorlist" & _
                             " SET ol_colli = " & CDblSQL(dColli) & " , ol_quant = " & CDblSQL(dQuant) & _
                             " WHERE codditt = " & CStrSQL(strDitta) & _
                             " AND instid = " & lIIOrlist & _
                             " AND ol_progr = " & nProgr
                ' This branch differs from the O/H one only in the extra ol_olprogr assignment;
                ' the WHERE clause is identical.
                Case "Y"
                    strSQL = " UPDATE ttorlist" & _
                             " SET ol_colli = " & CDblSQL(dColli) & " , ol_quant = " & CDblSQL(dQuant) & " , ol_olprogr = " & nOlprogr & _
                             " WHERE codditt = " & CStrSQL(strDitta) & _
                             " AND instid = " & lIIOrlist & _
                             " AND ol_progr = " & nProgr
            End Select
            Execute(strSQL, DBTIPO.DBAZI, Nothing)
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
