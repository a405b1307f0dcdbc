Public Class clsDataServer
Const OBJNAME = "NFBSDataServer"
Dim gstrConnectData As String

''' <summary>
''' Connection shared by every query method; OpenCon_Data must succeed before GetDataTable or
''' GetDataADODB is called.
''' </summary>
Dim conData As ADODB.Connection
Public Property passConnectionStr() As String
Get
    passConnectionStr = gstrConnectData
End Get
Set(ByVal Value As String)
    gstrConnectData = Value
End Set
End Property
Public Function OpenCon_Data() As Boolean

Dim lngErr As Long
Dim strErr As String

On Error GoTo LocalError

    If conData IsNot Nothing AndAlso conData.State = ADODB.ObjectStateEnum.adStateOpen Then conData.Close()
    conData = New ADODB.Connection
    With conData
        .ConnectionString = gstrConnectData
        .ConnectionTimeout = 5
        .Open()
    End With
    OpenCon_Data = True
Exit Function

LocalError:
    lngErr = Err.Number
    strErr = Err.Description
    On Error GoTo 0
    Err.Raise(lngErr, OBJNAME, strErr)
    Exit Function
End Function
Public Function GetDataTable(ByVal strSQL As String) As DataTable

    Dim rs As New ADODB.Recordset
    ' Returns the rows of strSQL in a table named after this server.
    rs.Open(strSQL, conData, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly, 0)
    Return RecordsetToTable(rs, OBJNAME)

End Function
Public Function GetDataADODB(ByVal strSQL As String, ByVal strGridName As String) As DataSet

    Dim rs As New ADODB.Recordset
    Dim ds As New DataSet
    ' The grid's rows land in one table named after the grid.
    rs.Open(strSQL, conData, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly, 0)
    ds.Tables.Add(RecordsetToTable(rs, strGridName))
    Return ds

End Function
''' <summary>
''' Copies an open recordset into a new table; each column takes the type of its first value that
''' is not null, and String where there is none.
''' </summary>
Friend Shared Function RecordsetToTable(ByVal rs As ADODB.Recordset, ByVal strName As String) As DataTable
    Dim dt As New DataTable(strName)
    Dim rows As New List(Of Object())
    Dim intNdx As Integer
    Do Until rs.EOF
        rows.Add(rs.Fields.Select(Function(f) f.Value).ToArray())
        rs.MoveNext()
    Loop
    For intNdx = 0 To rs.Fields.Count - 1
        Dim i As Integer = intNdx
        Dim first As Object = rows.Select(Function(r) r(i)).FirstOrDefault(Function(v) Not IsDBNull(v))
        dt.Columns.Add(rs.Fields(intNdx).Name, If(first Is Nothing, GetType(String), first.GetType()))
    Next
    For Each r As Object() In rows
        dt.Rows.Add(r)
    Next
    Return dt
End Function
Public Sub Terminate()
    If conData IsNot Nothing AndAlso conData.State = ADODB.ObjectStateEnum.adStateOpen Then conData.Close()
    Finalize()
End Sub
End Class
