' Stand-in for the host framework's application object (CLE__APP): not the host program, only
' what the data layer reads of it. See README.md.
Public Class CLE__APP

    ''' <summary>The host's databases. The stand-in serves every one from the same database.</summary>
    Public Enum DBTIPO
        DBAZI = 0
        MEMDB = 1
        PRJ1 = 2
        TDB = 3
    End Enum

    ''' <summary>Context that the host adds to an error report.</summary>
    Public InfoError As String = ""

End Class

' Stand-ins for the host framework's exceptions.
Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMessaggio As String)
        MyBase.New(strMessaggio)
    End Sub
End Class

Public Class SOLNONEXException
    Inherits Exception

    Public Sub New(ByVal strMessaggio As String)
        MyBase.New(strMessaggio)
    End Sub
End Class
