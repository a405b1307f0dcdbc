Public Class clsSYSServer
Const OBJNAME = "NFBSSYSServer"
Dim gstrConnectData As String
Dim gstrProvider As String
Dim gstrConnectSYS As String
Dim gstrSQL As String
Dim gobjSYSServer As Object
Dim gstrUserName As String
Dim gstrGroupID As String
Dim gbooProcessRst As Boolean
Dim gintResult As Integer
Dim strDBPath As String

''' <summary>
''' Connection shared by every query method; OpenCon_SYS must succeed before PutRst,
''' GetDataTable_SYS or Execute_SQL is called.
''' </summary>
Dim conSYS As ADODB.Connection
Public Property Connect_String() As String
Get
    Connect_String = gstrConnectSYS
End Get
Set(ByVal Value As String)
    ' OpenCon_SYS overwrites this value with the registry path, so a value set here is not what
    ' gets opened.
    gstrConnectSYS = Value
End Set
End Property
Public Function OpenCon_SYS() As Boolean

Dim lngErr As Long
Dim strErr As String
Const ProcName = "OpenCon_SYS"

On Error GoTo LocalError

' The connection string is read from the SYSDBPath registry setting under a fixed application name
' rather than this application's own settings.
strDBPath = GetSetting("TALNORELDataServer", "Settings", "SYSDBPath")
    gstrConnectSYS = strDBPath
    If conSYS IsNot Nothing AndAlso conSYS.State = ADODB.ObjectStateEnum.adStateOpen Then conSYS.Close()
    conSYS = New ADODB.Connection
    With conSYS
        .ConnectionString = gstrConnectSYS
        ' Opening gives up after 5 seconds if the data source cannot be reached.
        .ConnectionTimeout = 5
        .Open()
    End With
    OpenCon_SYS = True
Exit Function

LocalError:
    ' Number and description are copied first because the next On Error statement resets Err; they
    ' are re-raised with OBJNAME as the source, so callers get an error rather than a False
    ' result.
    lngErr = Err.Number
    strErr = Err.Description
    On Error GoTo 0
    Err.Raise(lngErr, OBJNAME, strErr)
    Exit Function
End Function
Public Function PutRst(ByVal strSQL As String, ByVal varFields As Object, _
    ByVal intFields As Integer, ByVal strOperator As String) As Object
Dim intNdx As Integer
Dim lngErr As Long
Dim strErr As String
Const ProcName = "PutRst"


    PutRst = False
On Error GoTo LocalError
    ' Accepts:
    '   strSQL     : A string variable containing a valid SQL statement.

    ' Returns:
    '  True        : Success.

    Dim rstData As New ADODB.Recordset

        rstData.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
        rstData.LockType = ADODB.LockTypeEnum.adLockOptimistic

    ' Opening the recordset runs strSQL on the shared connection.
    rstData.Open(strSQL, conSYS)

    For intNdx = 0 To intFields - 1
        Debug.Print(rstData.Fields(intNdx).Name)
    Next intNdx

    rstData.Update()
    rstData.Close()

    PutRst = True
Exit Function

LocalError:
    lngErr = Err.Number
    strErr = Err.Description
    On Error GoTo 0
    Err.Raise(lngErr, OBJNAME, strErr)
    Exit Function
End Function
Public Function GetDataTable_SYS(ByVal strSQL As String, ByRef dtData As DataTable) As Boolean

    Dim lngErr As Long
    Dim strErr As String
    Const ProcName = "GetDataTable_SYS"

    On Error GoTo LocalError

    ' Fills dtData with the data returned by the SQL provided as argument.

    ' Accepts:
    '   strSQL   : A string variable containing a valid SQL statement.

    Dim ds As DataSet
    Dim rs As New ADODB.Recordset
    ' Returns:
    '   True     : Success.
    rs.Open(strSQL, conSYS, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly, 0)
    ds = New DataSet()
    ' The open ADO recordset is copied into a new DataSet table named RClickItems, and dtData
    ' receives that table through its ByRef parameter.
    ds.Tables.Add(clsDataServer.RecordsetToTable(rs, "RClickItems"))
    dtData = ds.Tables(0)
    Return True

LocalError:
    lngErr = Err.Number
    strErr = Err.Description
    On Error GoTo 0
    Err.Raise(lngErr, OBJNAME, strErr)
    Exit Function
End Function
Public Function Execute_SQL(ByVal strSQL As String) As Boolean
Dim intNdx As Integer
Dim conOpen As Boolean
Dim lngErr As Long
Dim strErr As String
Const ProcName = "Execute_SQL"


Execute_SQL = False
On Error GoTo LocalError

Dim rs As New ADODB.Recordset
rs.CursorType = ADODB.CursorTypeEnum.adOpenKeyset
rs.LockType = ADODB.LockTypeEnum.adLockOptimistic
' The statement runs when the recordset opens; nothing is read back, and True is returned only if
' no error occurred.
rs.Open(strSQL, conSYS)



 Execute_SQL = True
Exit Function

LocalError:
    lngErr = Err.Number
    strErr = Err.Description
    On Error GoTo 0
    Err.Raise(lngErr, OBJNAME, strErr)
    Exit Function
End Function

Public Sub Terminate()
    If conSYS IsNot Nothing AndAlso conSYS.State = ADODB.ObjectStateEnum.adStateOpen Then conSYS.Close()
    Finalize()
End Sub
End Class
