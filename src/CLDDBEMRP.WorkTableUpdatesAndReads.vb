' Provides data access for work tables and master data. AddQuantTTOrlistTC and UpdateTTZZAtt
' change rows in ttorlisttc and ttzzatt. The other methods read from artfasi, zzdispsca, artval
' and cicli, and hand back a DataTable through a ByRef argument. Each method builds its SQL by
' joining text with values escaped by CStrSQL, CDblSQL or CDataSQL, and runs it on the DBAZI
' database. It returns True, or wraps any error in an NTSException that carries the SQL text. The
' methods keep no state between calls, so the only order that matters is the order of the two
' statements inside UpdateTTZZAtt.
Imports System.Data.Common
Imports System.Math
Imports SytaVan.CLN__STD

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB


    ''' <summary>
    ''' The column name is built from the size index, padded by Format "00". For example, index 7
    ''' gives "ol_quant07 = ol_quant07 + dQuant". The index must match a column that exists.
    ''' </summary>
    Public Overridable Function AddQuantTTOrlistTC(ByVal nIndiceTagliaTCP As Integer, ByVal strDitta As String, ByVal lIIOrlisttc As Integer, ByVal nProgr As Integer, ByVal dQuant As Decimal) As Boolean
        'Aggiunge la quantità specificata sul dettaglio taglia della riga Orlist da scorporare che 
        'presenta progressivo Taglia Componente (TC)
        Dim sSQL As String = ""

        Try
            ' Every exception is rethrown, so a caller only ever sees True or an NTSException; the
            ' False result is never returned.
            AddQuantTTOrlistTC = False

            'Aggiorno il Dettaglio Tglie con la quantità della distinta
            sSQL = " UPDATE ttorlisttc SET ol_quant" & Format(nIndiceTagliaTCP, "00") & " = ol_quant" & Format(nIndiceTagliaTCP, "00") & " + " & CDblSQL(dQuant) & _
                            " WHERE  codditt = " & CStrSQL(strDitta) & _
                            " AND instid = " & lIIOrlisttc & _
                            " AND ol_progr = " & nProgr
            ' If no row matches the company, instid and progressive, nothing changes and the
            ' method still returns True.
            Execute(sSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            AddQuantTTOrlistTC = True
        Catch ex As Exception
            ' GestError gets the SQL text so the failing statement appears in the error. It is
            ' empty if the failure came before the text was built.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' This method rescales the execution time in proportion to the new quantity. For example, with
    ''' a time of 10 and a quantity of 4, a new quantity of 6 gives 6 * 10 / 4 = 15. The time must
    ''' be updated before the quantity, because the formula reads the old at_qtapr. If the order
    ''' were swapped, the ratio would be 1 and the time would stay the same.
    ''' </summary>
    Public Overridable Function UpdateTTZZAtt(ByVal strDitta As String, ByVal lIIzzatt As Integer, ByVal nProgr As Integer, ByVal dQuant As Decimal) As Boolean
        'Aggiorna il tempo di esecuzione rapportandolo alla nuova quantità
        Dim sSQL As String = ""

        Try
            UpdateTTZZAtt = False

            'Nota: per riparametrare occorre che l'attuale quantità non sia zero
            sSQL = " UPDATE ttzzatt SET at_tempesepr = Round((" & CDblSQL(dQuant) & " * at_tempesepr) / at_qtapr, 4) " & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND instid = " & lIIzzatt & _
                        " AND at_progr = " & nProgr & _
                        " AND at_qtapr <> 0"
            Execute(sSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' This statement has no zero guard, so it also sets the quantity on rows that were
            ' skipped by the time update.
            sSQL = " UPDATE ttzzatt SET at_qtapr = " & CDblSQL(dQuant) & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND instid = " & lIIzzatt & _
                        " AND at_progr = " & nProgr
            Execute(sSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            UpdateTTZZAtt = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

    Public Overridable Function LeggiLeadTimeFromArtfasi(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            LeggiLeadTimeFromArtfasi = False

            sSQL = " SELECT af_rrfence, af_fcorrlt FROM artfasi " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND af_codart = " & CStrSQL(strCodart) & _
                    " AND af_fase = " & nFase

            ' If the article has no row for this phase, the table comes back empty and the method
            ' still returns True.
            dttTmp = MyBase.OpenRecordset(sSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            LeggiLeadTimeFromArtfasi = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

    Public Overridable Function LeggiProgrZZDispsca(ByVal strDitta As String, ByVal strTipo As String, ByVal lProgr As Integer, ByVal nIndiceTaglia As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            LeggiProgrZZDispsca = False

            ' strTipo is pasted in as raw text after IN. The caller must pass a complete
            ' parenthesized list, including any quoting.
            sSQL = " SELECT ttd_progr " & _
                    " FROM zzdispsca " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND ttd_tipo IN " & strTipo & _
                    " AND ttd_progrol = " & lProgr & _
                    " AND ttd_tcindtagl = " & nIndiceTaglia

            dttTmp = MyBase.OpenRecordset(sSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            LeggiProgrZZDispsca = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

    Public Overridable Function LeggiDescrFromArtval(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodLing As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim sSQL As String = ""

        Try
            LeggiDescrFromArtval = False

            ' The language code is matched against ax_codvalu.
            sSQL = "SELECT ax_descr, ax_desint, ax_note FROM ARTVAL WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND ax_codart = " & CStrSQL(strCodart) & _
                    " AND ax_codvalu = " & nCodLing

            dttTmp = MyBase.OpenRecordset(sSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            LeggiDescrFromArtval = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

    Public Overridable Function LeggiMagcentFromCicli(ByVal strDitta As String, ByVal strCodRoot As String, ByVal nFase As Integer, ByRef dttTmp As DataTable) As Boolean
        Try
            ' This overload turns off both the validity date filter and the commessa filter. That
            ' is why the default Date and a commessa of 0 have no effect here.
            LeggiMagcentFromCicli = LeggiMagcentFromCicli(strDitta, strCodRoot, nFase, dttTmp, True, Nothing, False, 0)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    Public Overridable Function LeggiMagcentFromCicli(ByVal strDitta As String, ByVal strCodRoot As String, ByVal nFase As Integer _
                                                      , ByRef dttTmp As DataTable, ByVal bNoFiltroDataVal As Boolean, ByVal dtDatord As Date _
                                                      , ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer) As Boolean
        ' <FUNCDOC>
        ' Name: LeggiMagcentFromCicli
        ' Description: Legge il magazzino Centro
        '                 
        ' </FUNCDOC>
        Dim sSQL As String = "", vRet As Object = Nothing

        Try

            ' The list must follow the parameter order, because position 3 is read back as the
            ' table a custom implementation may have filled.
            Dim col As New ArrayList(New Object() {strDitta, strCodRoot, nFase _
                                                   , dttTmp, bNoFiltroDataVal, dtDatord _
                                                   , bUsaFiltroCommessa, lCommeca})

            ' When a custom function handles the call, its result and table are returned and the
            ' standard query is skipped.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod, col, vRet) Then
                dttTmp = col.Item(3)
                Return CType(vRet, Boolean)
            End If

            sSQL = " SELECT * FROM cicli " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND dd_coddb = " & CStrSQL(strCodRoot) & _
                    " AND dd_fase = " & nFase

            ' A row is kept only if dtDatord lies between dd_dtinval and dd_dtfival, with both
            ' ends included.
            If Not bNoFiltroDataVal Then
                sSQL &= " AND cicli.dd_dtinval <=" & CDataSQL(dtDatord) & _
                " AND cicli.dd_dtfival >=" & CDataSQL(dtDatord)
            End If

            ' Filtro per commessa nell'estrazione
            If bUsaFiltroCommessa Then
                ' A commessa of 0 selects only the generic cycle rows.
                If lCommeca = 0 Then
                    sSQL &= " AND cicli.dd_commeca = 0 "
                Else
                    ' This returns the rows for the given commessa, plus the generic rows for any
                    ' phase that has no commessa-specific version. The subquery looks for such
                    ' versions in the cycle of the distinta linked to the article strCodRoot. For
                    ' example, if phase 20 has a row for commessa 5, asking for phase 20 with
                    ' commessa 5 drops the generic row.
                    sSQL &= " AND (( cicli.dd_commeca = " & lCommeca & ") OR ( " & _
                            "cicli.dd_commeca = 0 AND cicli.dd_fase NOT IN  (SELECT T1.dd_fase " & _
                                                                  "FROM (distbas AS T2 INNER JOIN cicli AS T1 ON T2.codditt = T1.codditt AND T2.db_coddb = T1.dd_coddb) " & _
                                                                  "INNER JOIN artico AS T3 ON T2.codditt = T3.codditt AND T2.db_coddb = T3.ar_coddb " & _
                                                                  "WHERE T3.codditt = " & CStrSQL(strDitta) & _
                                                                  " AND T3.ar_codart = " & CStrSQL(strCodRoot) & " "
                    If Not bNoFiltroDataVal Then
                        ' The same validity window is applied inside the subquery. A
                        ' commessa-specific row that is outside the date range therefore does not
                        ' hide the generic row.
                        sSQL &= " AND dd_dtinval <=" & CDataSQL(dtDatord) & _
                    " AND dd_dtfival >=" & CDataSQL(dtDatord) & " "
                    End If
                    sSQL &= " AND T1.dd_commeca = " & lCommeca & " ))   " & _
                                         ") "
                End If

                ' Sorting by dd_commeca in descending order puts commessa-specific rows ahead of
                ' the generic rows, which have value 0. The sort is added only when the commessa
                ' filter is on.
                sSQL &= " ORDER BY cicli.dd_commeca DESC"
            End If
            ' All columns of cicli are returned, unlike the other read methods, which select named
            ' columns.
            dttTmp = MyBase.OpenRecordset(sSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            LeggiMagcentFromCicli = True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

End Class
