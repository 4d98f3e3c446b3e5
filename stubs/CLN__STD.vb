' Stand-in for the host framework's standard module (CLN__STD): SQL literals, DBNull-safe
' conversions, error reports and the custom-class hook that the data layer calls. See README.md.
Public Module CLN__STD

    Private ReadOnly ci As CultureInfo = CultureInfo.InvariantCulture

    Public Function NTSCStr(ByVal oVal As Object) As String
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return ""
        Return Convert.ToString(oVal, ci)
    End Function

    Public Function NTSCInt(ByVal oVal As Object) As Integer
        If oVal Is Nothing OrElse IsDBNull(oVal) OrElse NTSCStr(oVal) = "" Then Return 0
        Return Convert.ToInt32(oVal, ci)
    End Function

    Public Function NTSCDec(ByVal oVal As Object) As Decimal
        If oVal Is Nothing OrElse IsDBNull(oVal) OrElse NTSCStr(oVal) = "" Then Return 0
        Return Convert.ToDecimal(oVal, ci)
    End Function

    Public Function NTSCDate(ByVal oVal As Object) As Date
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return Date.MinValue
        If TypeOf oVal Is String Then Return IntSetDate(oVal)
        Return Convert.ToDateTime(oVal, ci)
    End Function

    ''' <summary>Reads a date written as dd/mm/yyyy (a time may follow).</summary>
    Public Function IntSetDate(ByVal strData As String) As Date
        Return Date.ParseExact(strData.Trim, New String() {"d/M/yyyy", "d/M/yyyy H:m:s"}, ci, DateTimeStyles.None)
    End Function

    Public Function ArrDbl(ByVal dVal As Decimal, ByVal nDecimali As Integer) As Decimal
        Return Math.Round(dVal, nDecimali, MidpointRounding.AwayFromZero)
    End Function

    Public Function CStrSQL(ByVal oVal As Object) As String
        Return "'" & NTSCStr(oVal).Replace("'", "''") & "'"
    End Function

    Public Function CDblSQL(ByVal oVal As Object) As String
        Return NTSCDec(oVal).ToString(ci)
    End Function

    Public Function CDataSQL(ByVal oVal As Object) As String
        Return "'" & NTSCDate(oVal).ToString("yyyy-MM-dd", ci) & "'"
    End Function

    Public Function CDataOraSQL(ByVal oVal As Object) As String
        Return "'" & NTSCDate(oVal).ToString("yyyy-MM-dd HH:mm:ss", ci) & "'"
    End Function

    ''' <summary>Builds the error report that the caller wraps in its exception: the error and the SQL.</summary>
    Public Function GestError(ByVal ex As Exception, ByVal oChiamante As Object, ByVal strSQL As String, ByVal strInfo As String, _
                              Optional ByVal strMsgAgg As String = "", Optional ByVal bMostra As Boolean = True) As String
        Dim strMsg As String = ex.Message
        If strMsgAgg <> "" Then strMsg &= " " & strMsgAgg
        If strSQL <> "" Then strMsg &= vbCrLf & "SQL: " & strSQL
        If strInfo <> "" Then strMsg &= vbCrLf & strInfo
        Return strMsg
    End Function

    ''' <summary>
    ''' Hands the call to the method of the same name on the custom class, when one is set: its
    ''' result goes to vRet and the arguments it changed back into colParam. False when no custom
    ''' class is set or it has no such method.
    ''' </summary>
    Public Function CheckInvokeCustomFunction(ByVal oCustom As Object, ByVal oChiamante As Object, ByVal oMetodo As Reflection.MethodBase, _
                                              ByVal colParam As ArrayList, ByRef vRet As Object) As Boolean
        If oCustom Is Nothing Then Return False
        Dim oCustomMetodo As Reflection.MethodInfo = oCustom.GetType().GetMethod(oMetodo.Name)
        If oCustomMetodo Is Nothing Then Return False
        Dim aParam As Object() = colParam.ToArray()
        vRet = oCustomMetodo.Invoke(oCustom, aParam)
        For i As Integer = 0 To aParam.Length - 1
            colParam(i) = aParam(i)
        Next
        Return True
    End Function

End Module
