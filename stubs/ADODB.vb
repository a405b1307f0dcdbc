' Replacement for ADODB, which is not to be had here: Connection and Recordset hand the code's SQL on to
' MariaDB through MySqlConnector, turning T-SQL's "EXEC proc [a], [b]" into a CALL with parameters.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace ADODB
  Public Enum CursorTypeEnum
    adOpenForwardOnly = 0
    adOpenKeyset = 1
  End Enum

  Public Enum LockTypeEnum
    adLockReadOnly = 1
    adLockOptimistic = 3
  End Enum

  Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
  End Enum

  Public Class Connection
    Public Property ConnectionString As String
    Public Property ConnectionTimeout As Integer = 15
    Friend Db As MySqlConnection

    Public Sub Open()
      Dim builder As New MySqlConnectionStringBuilder(ConnectionString) With {.ConnectionTimeout = CUInt(ConnectionTimeout)}
      Db = New MySqlConnection(builder.ConnectionString)
      Db.Open()
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
      Get
        Return If(Db IsNot Nothing AndAlso Db.State = System.Data.ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
      End Get
    End Property

    Public Sub Close()
      Db.Close()
    End Sub
  End Class

  Public Class Field
    Public ReadOnly Property Name As String
    ''' <summary>
    ''' Value cannot be assigned here, while an ADO field's Value can be set on an updatable
    ''' recordset.
    ''' </summary>
    Public ReadOnly Property Value As Object
    Public Sub New(ByVal name As String, ByVal value As Object)
      Me.Name = name
      Me.Value = value
    End Sub
  End Class

  Public Class Fields
    Implements IEnumerable(Of Field)
    Private ReadOnly m_Set As Recordset
    Public Sub New(ByVal recordset As Recordset)
      m_Set = recordset
    End Sub
    Public ReadOnly Property Count As Integer
      Get
        Return m_Set.Names.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Object) As Field
      Get
        ' Names are matched case-sensitively here, while ADO finds fields by name regardless of
        ' case.
        Dim i = If(TypeOf index Is String, m_Set.Names.IndexOf(CStr(index)), CInt(index))
        If i < 0 OrElse i >= Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection.")
        ' At EOF this stub gives the field the value Nothing, while ADO raises an error when Value
        ' is read at EOF.
        Return New Field(m_Set.Names(i), If(m_Set.EOF, Nothing, m_Set.Rows(m_Set.Position)(i)))
      End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of Field) Implements IEnumerable(Of Field).GetEnumerator
      Return Enumerable.Range(0, Count).Select(Function(i) Item(i)).GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
  End Class

  Public Class Recordset
    Public Property CursorType As CursorTypeEnum
    Public Property LockType As LockTypeEnum
    Friend ReadOnly Names As New List(Of String)
    Friend ReadOnly Rows As New List(Of Object())
    Friend Position As Integer

    Public ReadOnly Property Fields As New Fields(Me)

    Public ReadOnly Property EOF As Boolean
      Get
        Return Position >= Rows.Count
      End Get
    End Property

    ''' <summary>
    ''' Every row is read into memory at once, and the cursor type, lock type and options are
    ''' ignored, unlike ADO, which opens the cursor and locking that are asked for.
    ''' </summary>
    Public Sub Open(ByVal source As String, ByVal activeConnection As Connection, Optional ByVal cursorType As Integer = -1, Optional ByVal lockType As Integer = -1, Optional ByVal options As Integer = -1)
      Using cmd As New MySqlCommand(source, activeConnection.Db)
        Dim exec = Regex.Match(source, "^\s*EXEC(?:UTE)?\s+(\w+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If exec.Success Then
          Dim args = Regex.Matches(exec.Groups(2).Value, "\[((?:[^\]]|\]\])*)\]|'((?:[^']|'')*)'|([^,\s]+)")
          Dim names As New List(Of String)
          For i = 0 To args.Count - 1
            Dim a = args(i)
            Dim value = If(a.Groups(1).Success, a.Groups(1).Value.Replace("]]", "]"), If(a.Groups(2).Success, a.Groups(2).Value.Replace("''", "'"), a.Groups(3).Value))
            names.Add("@p" & i)
            cmd.Parameters.AddWithValue("@p" & i, value)
          Next
          cmd.CommandText = "CALL " & exec.Groups(1).Value & "(" & String.Join(", ", names) & ")"
        End If
        Using reader = cmd.ExecuteReader()
          For i = 0 To reader.FieldCount - 1
            Names.Add(reader.GetName(i))
          Next
          While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            reader.GetValues(values)
            Rows.Add(values)
          End While
        End Using
      End Using
      Position = 0
    End Sub

    Public Sub MoveNext()
      If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
      Position += 1
    End Sub

    Public Sub Close()
      Names.Clear()
      Rows.Clear()
      Position = 0
    End Sub

    ' Field values are read-only here, so there are no pending changes to write.
    Public Sub Update()
    End Sub
  End Class
End Namespace
