' Stands in for the ADO library (the ADODB COM interop) and hands every statement on to
' PostgreSQL through Npgsql. Only the members the code calls are here. A query's rows are read
' into memory when it runs, so a Recordset works after its connection is released.
Option Strict Off

Imports Npgsql
Imports NpgsqlTypes

Namespace ADODB

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Enum DataTypeEnum
        adVarChar = 200
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum ExecuteOptionEnum
        adOptionUnspecified = -1
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    ''' <summary>
    ''' A connection to PostgreSQL. ADO closes a connection when the code lets go of it, and the
    ''' code relies on that (rConn = Nothing, goCnxA = New ...); .NET cannot see that moment, so
    ''' no server session is held between statements: each one takes a session from Npgsql's pool
    ''' and gives it back. A SET therefore lasts one statement; the database's own settings
    ''' (src/db) apply. Between BeginTrans and CommitTrans/RollbackTrans one session is held, and
    ''' the statements of the connection run in its transaction.
    ''' CursorLocation is kept but changes nothing: rows are always read into memory.
    ''' </summary>
    Public Class Connection
        ' The Npgsql connection string; "" when not open.
        Friend mCS As String = ""

        Public Property ConnectionTimeout As Integer = 15
        ' 0 means no limit, as in Npgsql.
        Public Property CommandTimeout As Integer = 30
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        ' Linked servers of this connection: name -> local schema that stands for it.
        Private mLinks As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Takes an Npgsql connection string. An ADO "Provider=" key is dropped. A key
        ''' "LinkedServer.NAME=schema" defines a linked server as SQL Server does: the four-part
        ''' names NAME.db.owner.table then reach schema.table on this database.
        ''' </summary>
        Public Sub Open(ByVal ConnectionString As String, Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            Dim oCS As New System.Data.Common.DbConnectionStringBuilder()
            oCS.ConnectionString = ConnectionString
            oCS.Remove("Provider")
            For Each sChave As String In New List(Of String)(oCS.Keys.Cast(Of String)())
                If sChave.StartsWith("LinkedServer.", StringComparison.OrdinalIgnoreCase) Then
                    mLinks(sChave.Substring(13)) = CStr(oCS(sChave))
                    oCS.Remove(sChave)
                End If
            Next
            Dim oNpg As New NpgsqlConnectionStringBuilder(oCS.ConnectionString)
            If UserID <> "" Then oNpg.Username = UserID
            If Password <> "" Then oNpg.Password = Password
            oNpg.Timeout = ConnectionTimeout
            ' Connects once, so a wrong server or password fails here, as in ADO.
            Using c As New NpgsqlConnection(oNpg.ConnectionString)
                c.Open()
            End Using
            mCS = oNpg.ConnectionString
        End Sub

        ' The session and transaction held from BeginTrans; Nothing outside one.
        Private mTrans As NpgsqlTransaction

        Public Sub Close()
            mCS = ""
        End Sub

        Public Sub BeginTrans()
            Dim c As New NpgsqlConnection(mCS)
            c.Open()
            mTrans = c.BeginTransaction()
        End Sub

        Public Sub CommitTrans()
            Dim c As NpgsqlConnection = mTrans.Connection
            mTrans.Commit()
            mTrans = Nothing
            c.Dispose()
        End Sub

        Public Sub RollbackTrans()
            Dim c As NpgsqlConnection = mTrans.Connection
            mTrans.Rollback()
            mTrans = Nothing
            c.Dispose()
        End Sub

        Public ReadOnly Property State() As Integer
            Get
                Return If(mCS <> "", 1, 0)
            End Get
        End Property

        ''' <summary>
        ''' Runs the text, which may hold several statements separated by ';'. The Recordset holds
        ''' the rows of the first statement that returns rows; after a statement it is empty (EOF).
        ''' </summary>
        Public Function Execute(ByVal CommandText As Object, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim sSql As String = CStr(CommandText)
            For Each oLink As KeyValuePair(Of String, String) In mLinks
                sSql = System.Text.RegularExpressions.Regex.Replace(sSql, "\b" & oLink.Key & "\.\w+\.\w+\.", oLink.Value & ".", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Next
            Return Executa(New NpgsqlCommand(sSql), RecordsAffected)
        End Function

        ' Server errors leave as Npgsql's PostgresException, whose Message holds the server's text.
        Friend Function Executa(ByVal cmd As NpgsqlCommand, ByRef RecordsAffected As Object) As Recordset
            Dim rs As New Recordset
            Dim c As NpgsqlConnection = If(mTrans Is Nothing, New NpgsqlConnection(mCS), mTrans.Connection)
            Try
                If mTrans Is Nothing Then c.Open()
                cmd.Connection = c
                cmd.Transaction = mTrans
                cmd.CommandTimeout = CommandTimeout
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    Do
                        If rs.mNomes.Length = 0 AndAlso rd.FieldCount > 0 Then
                            ReDim rs.mNomes(rd.FieldCount - 1)
                            For i As Integer = 0 To rd.FieldCount - 1
                                rs.mNomes(i) = rd.GetName(i)
                            Next
                            Do While rd.Read()
                                Dim vLinha(rd.FieldCount - 1) As Object
                                rd.GetValues(vLinha)
                                rs.mLinhas.Add(vLinha)
                            Loop
                        End If
                    Loop While rd.NextResult()
                    RecordsAffected = rd.RecordsAffected
                End Using
            Finally
                If mTrans Is Nothing Then c.Dispose()
            End Try
            rs.mAberto = rs.mNomes.Length > 0
            cmd.Dispose()
            Return rs
        End Function
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    ''' <summary>
    ''' The rows of one result, held in memory, and the position of the current row. As in ADO, it
    ''' is open only when a statement that returns rows filled it, and closing it twice fails.
    ''' </summary>
    Public Class Recordset
        Friend mNomes As String() = New String() {}
        Friend mLinhas As New List(Of Object())
        Friend mPos As Integer
        Friend mAberto As Boolean
        Private mFields As Fields

        Public Property ActiveConnection As Connection

        Public ReadOnly Property Fields() As Fields
            Get
                If mFields Is Nothing Then mFields = New Fields(Me)
                Return mFields
            End Get
        End Property

        ' Lets Rst("col") stand for Rst.Fields("col").
        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                Return Fields(index)
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return mPos >= mLinhas.Count
            End Get
        End Property

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
            mPos += 1
        End Sub

        Public ReadOnly Property State() As Integer
            Get
                Return If(mAberto, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
            End Get
        End Property

        Public Sub Close()
            If Not mAberto Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            mAberto = False
            mLinhas.Clear()
            mPos = 0
        End Sub
    End Class

    Public Class Fields
        Private mRs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            mRs = rs
        End Sub

        ''' <summary>
        ''' By column number from 0, or by name or alias ignoring case.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                Dim i As Integer
                If TypeOf index Is String Then
                    i = Array.FindIndex(mRs.mNomes, Function(s) String.Equals(s, CStr(index), StringComparison.OrdinalIgnoreCase))
                Else
                    i = CInt(index)
                End If
                If i < 0 Or i >= mRs.mNomes.Length Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(index))
                Return New Field(mRs, i)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One column of a Recordset. Value always reads the recordset's current row, so a Field taken
    ''' once follows MoveNext. NULL reads as DBNull.Value.
    ''' </summary>
    Public Class Field
        Private mRs As Recordset
        Private mCol As Integer

        Friend Sub New(ByVal rs As Recordset, ByVal col As Integer)
            mRs = rs
            mCol = col
        End Sub

        Public ReadOnly Property Value() As Object
            Get
                If mRs.EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
                Return mRs.mLinhas(mRs.mPos)(mCol)
            End Get
        End Property
    End Class

    Public Class Parameter
        Friend mValor As Object

        Friend Sub New(ByVal Value As Object)
            mValor = Value
        End Sub
    End Class

    Public Class Parameters
        Friend mLista As New List(Of Parameter)

        Public Sub Append(ByVal Parameter As Parameter)
            mLista.Add(Parameter)
        End Sub
    End Class

    ''' <summary>
    ''' A text command with ? placeholders, bound in order of appearance.
    ''' </summary>
    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdText
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(ByVal Name As String, ByVal Type As DataTypeEnum, ByVal Direction As ParameterDirectionEnum, ByVal Size As Integer, ByVal Value As Object) As Parameter
            Return New Parameter(Value)
        End Function

        ''' <summary>
        ''' Each ? outside quotes becomes @pN. Values go untyped (PostgreSQL "unknown"), so the
        ''' server gives each one the type of what it is compared with, e.g. an integer column.
        ''' </summary>
        Public Function Execute() As Recordset
            Dim cmd As New NpgsqlCommand()
            Dim sSql As New System.Text.StringBuilder
            Dim bAspas As Boolean, n As Integer
            For Each c As Char In CommandText
                If c = "'"c Then bAspas = Not bAspas
                If c = "?"c And Not bAspas Then
                    n += 1
                    sSql.Append("@p" & n)
                    cmd.Parameters.Add(New NpgsqlParameter("p" & n, NpgsqlDbType.Unknown) With {.Value = Parameters.mLista(n - 1).mValor})
                Else
                    sSql.Append(c)
                End If
            Next
            cmd.CommandText = sSql.ToString
            Return ActiveConnection.Executa(cmd, Nothing)
        End Function
    End Class

End Namespace
