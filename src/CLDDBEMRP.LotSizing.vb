#Region "Imports"

Imports SytaVan.CLN_STR
Imports SytaVan.CLN__STD
Imports SytaVan.CLS_ODP
Imports SytaVan.CLS_ORC
Imports SytaVan.CLN_DBT
Imports SytaVan.CLS_PRC
Imports SytaVan.CLS_OVP
Imports SytaVan.CLS_TRC
Imports SytaVan.CLS_NML
Imports SytaVan.CLN_SIC
Imports System.Data.OleDb
#End Region

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    ''' <summary>
    ''' Raises a requested quantity to a whole number of minimum lots; when a sub-lot is given, only
    ''' the remainder above the last full lot is rounded up in sub-lot steps.
    ''' </summary>
    Public Overridable Function CalcolaLotto(ByVal dQuantIn As Decimal, ByVal dMinord As Decimal, ByVal dSubLotto As Decimal) As Decimal

        Dim dQuanOut As Decimal

        ' Non-positive lots return zero, which also avoids division by zero below.
        If dMinord <= 0 Then Return 0
        ' A quantity at or below one lot is raised to a full lot, e.g. 4 with lot 10 gives 10.
        If dQuantIn <= dMinord Then
            dQuanOut = dMinord
        ElseIf (dQuantIn / dMinord) <> Int(dQuantIn / dMinord) Then
            If dSubLotto = 0 Then
                dQuanOut = (Int(dQuantIn / dMinord) + 1) * dMinord
            Else
                ' Example: 25 with lot 10 and sub-lot 3 keeps 20, the remainder 5 rounds up to 6,
                ' giving 26; without a sub-lot it gives 30.
                dQuanOut = Int(dQuantIn / dMinord) * dMinord
                dQuantIn = ArrDbl(dQuantIn - dQuanOut, 3)
                ' A remainder up to one sub-lot adds a whole sub-lot, e.g. remainder 2 with
                ' sub-lot 3 adds 3.
                If dQuantIn <= dSubLotto Then
                    dQuanOut += dSubLotto
                ElseIf (dQuantIn / dSubLotto) <> Int(dQuantIn / dSubLotto) Then
                    dQuanOut += (Int(dQuantIn / dSubLotto) + 1) * dSubLotto
                Else
                    ' A remainder that is already an exact multiple of the sub-lot, e.g. 6 with
                    ' sub-lot 3, is added unchanged.
                    dQuanOut += dQuantIn
                End If
            End If
        Else
            ' Exact multiples of the lot, e.g. 30 with lot 10, pass through unchanged.
            dQuanOut = dQuantIn
        End If

        Return ArrDbl(dQuanOut, 3)

    End Function

End Class
