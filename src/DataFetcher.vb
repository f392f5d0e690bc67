' Wraps one SQL Server connection, reopening it on demand, and turns failures into numeric codes
' instead of exceptions. Every public Execute method follows the same path: it resets the stored
' error, builds a command through GenerateCommand, and runs it through a private Fill or Generate
' helper that reopens the connection if needed. It then reports success or failure both through
' ByRef arguments and through the GetLastError properties. Helpers raise DBConnectionException
' (-1) for connection problems and DBSqlException (-2) for other execution failures, the public
' methods use -3 for anything else, and every failure message is logged. BeginTransaction must
' precede the queries that should join a transaction, and CommitTransaction or RollBackTransaction
' ends it.
Option Explicit On
Option Strict On
Imports System.Data.SqlTypes
Imports System.Data
Imports System.Data.SqlClient


''' <summary>
''' Holds a single command, adapter, reader and DataSet in fields, so each Execute call overwrites
''' the ones left by the call before.
''' </summary>
Public Class DataFetcher : Implements IDisposable
    'private variables
    Private strConnString As String
    Private bAppInstance As Boolean = False
    ''' <summary>
    ''' Code of the last failure: 0 after success, -1 for connection, -2 for command, -3 for
    ''' anything else; read through GetLastErrorValue.
    ''' </summary>
    Private iRetVal As Integer = 0
    Private strErrMsg As String = ""
    ''' <summary>
    ''' Seconds applied to every command built by GenerateCommand; changed only through
    ''' CommandTimeOut.
    ''' </summary>
    Private iCommandTimeout As Integer = 30
    Private iConnectionTimeOut As Integer = 60
    Private objconn As SqlConnection
    Private objcmd As SqlCommand
    Private objda As SqlDataAdapter
    Private objDataReader As SqlDataReader
    Private objRetObject As Object
    Private objDataSet As DataSet
    Private objTable As DataTable
    Private el As ErrorLog
    Private objTransaction As SqlTransaction
    ''' <summary>
    ''' True between a successful BeginTransaction and the following commit, rollback or release;
    ''' while set, GenerateCommand enlists each new command in objTransaction.
    ''' </summary>
    Private bIsTransaction As Boolean

    Private disposed As Boolean = False
    ''' <summary>
    ''' Runs the shared cleanup in freePage, then suppresses finalization because that cleanup has
    ''' already happened.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        freePage()
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Runs the same cleanup as Dispose; the disposed flag inside freePage makes a second run do
    ''' nothing.
    ''' </summary>
    Public Sub Finalize()
        freePage()
    End Sub
    ''' <summary>
    ''' Closes an open reader first, then releases any transaction and closes the connection; the
    ''' disposed flag limits this to one pass, after which objconn is Nothing.
    ''' </summary>
    Public Sub freePage()
        If Not disposed Then

            If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then
                objDataReader.Close()
            End If
            objDataReader = Nothing
            ReleaseTransaction()
            CloseConnection()
            objconn = Nothing
            disposed = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the connection if needed, then starts a RepeatableRead transaction, so rows read
    ''' inside it keep their shared locks until it ends. A failure does not throw: it leaves
    ''' bIsTransaction False and records -1 or -3, so later commands run outside any transaction.
    ''' </summary>
    Public Sub BeginTransaction()
        Try
            CheckOpenConnection()
            objTransaction = objconn.BeginTransaction(IsolationLevel.RepeatableRead)
            bIsTransaction = True
        Catch ex As DBConnectionException
            iRetVal = ex.ErrorValue
            strErrMsg = ex.Message
            el.WriteLog(ex.Message)
        Catch ex As Exception
            iRetVal = -3
            strErrMsg = ex.Message
            el.WriteLog(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing unless a transaction is active; a failed commit records -3, and the transaction
    ''' is released either way so the next commands run without it.
    ''' </summary>
    Public Sub CommitTransaction()
        If bIsTransaction Then
            Try
                objTransaction.Commit()
            Catch ex As Exception
                iRetVal = -3
                strErrMsg = ex.Message
                el.WriteLog(ex.Message)
            Finally
                ReleaseTransaction()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Mirrors CommitTransaction: does nothing without an active transaction, records -3 on
    ''' failure, and always releases the transaction afterwards.
    ''' </summary>
    Public Sub RollBackTransaction()
        If bIsTransaction Then
            Try
                objTransaction.Rollback()
            Catch ex As Exception
                iRetVal = -3
                strErrMsg = ex.Message
                el.WriteLog(ex.Message)
            Finally
                ReleaseTransaction()
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Disposes the transaction and clears the flag but keeps the reference; bIsTransaction is the
    ''' value that GenerateCommand and the commit and rollback paths check.
    ''' </summary>
    Private Sub ReleaseTransaction()
        If objTransaction IsNot Nothing Then
            objTransaction.Dispose()
        End If
        bIsTransaction = False
    End Sub

    ''' <summary>
    ''' Runs the query and returns each result set as a table of a new DataSet. On success intRetVal
    ''' is 0 and ErrorStirng is empty; on failure both carry the code and message, the message is
    ''' logged, and Nothing is returned.
    ''' </summary>
    Public Function ExecuteDataSet(ByVal Query As String, ByRef intRetVal As Integer, ByRef ErrorStirng As String) As DataSet

        Try
            Me.strErrMsg = ""
            Me.iRetVal = 0
            Call Me.GenerateCommand(Query)
            Call Me.FillDataSet()
            intRetVal = 0
            ErrorStirng = ""
            Me.objcmd = Nothing
            ExecuteDataSet = Me.objDataSet
        Catch ex As DBConnectionException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteDataSet = Nothing
        Catch ex As DBSqlException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteDataSet = Nothing
        Catch ex As Exception
            Me.iRetVal = -3
            Me.strErrMsg = ex.Message
            intRetVal = -3
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteDataSet = Nothing
        Finally
            Me.objcmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Behaves the same as the overload without table names, and gives the i-th result table the
    ''' i-th name.
    ''' </summary>
    Public Function ExecuteDataSet(ByVal Query As String, ByRef intRetVal As Integer, ByRef ErrorStirng As String, ByVal TableName() As String) As DataSet
        Try
            Me.strErrMsg = ""
            Me.iRetVal = 0
            Call Me.GenerateCommand(Query)
            Call Me.FillDataSet()
            ' Renames only as many tables as both sides allow: with three names and two result
            ' sets the third name is ignored, and with one name and two sets the second table
            ' keeps its default name.
            For i As Integer = 0 To Math.Min(TableName.Length, Me.objDataSet.Tables.Count) - 1
                Me.objDataSet.Tables(i).TableName = TableName(i)
            Next
            intRetVal = 0
            ErrorStirng = ""
            Me.objcmd = Nothing
            ExecuteDataSet = Me.objDataSet
        Catch ex As DBConnectionException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteDataSet = Nothing
        Catch ex As DBSqlException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteDataSet = Nothing
        Catch ex As Exception
            Me.iRetVal = -3
            Me.strErrMsg = ex.Message
            intRetVal = -3
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteDataSet = Nothing
        Finally
            Me.objcmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds a new DataSet on every call, so results handed out earlier are not changed by later
    ''' fills. Connection failures pass through unchanged; any other failure, including SQL errors,
    ''' becomes a DBSqlException with code -2.
    ''' </summary>
    Private Sub FillDataSet()
        Try
            Call Me.CheckOpenConnection()
            Me.objda = New SqlDataAdapter(Me.objcmd)
            Me.objDataSet = New DataSet
            Me.objda.Fill(Me.objDataSet)
        Catch ex As DBConnectionException
            ' Rethrown as is so the public method still reports -1 rather than -2.
            Throw ex
        Catch ex As Exception
            Throw New DBSqlException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no rows; failure
    ''' also returns Nothing, so intRetVal is what tells the two cases apart.
    ''' </summary>
    Public Function ExecuteScalar(ByVal Query As String, ByRef intRetVal As Integer, ByRef ErrorStirng As String) As Object
        Try
            Me.strErrMsg = ""
            Me.iRetVal = 0
            Call Me.GenerateCommand(Query)
            Call Me.GenerateScalar()
            intRetVal = 0
            ErrorStirng = ""
            ExecuteScalar = Me.objRetObject
        Catch ex As DBConnectionException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteScalar = Nothing
        Catch ex As DBSqlException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteScalar = Nothing
        Catch ex As Exception
            Me.iRetVal = -3
            Me.strErrMsg = ex.Message
            intRetVal = -3
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteScalar = Nothing
        Finally
            Me.objcmd = Nothing
        End Try

    End Function
    Private Sub GenerateScalar()
        Try
            Call Me.CheckOpenConnection()
            Me.objRetObject = Me.objcmd.ExecuteScalar()
        Catch ex As DBConnectionException
            Throw ex
        Catch ex As Exception
            Throw New DBSqlException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a live reader on the shared connection; the caller reads and closes it, and freePage
    ''' closes it if it is still open.
    ''' </summary>
    Public Function ExecuteReader(ByVal Query As String, ByRef intRetVal As Integer, ByRef ErrorStirng As String) As SqlDataReader
        Try
            Me.strErrMsg = ""
            Me.iRetVal = 0
            Call Me.GenerateCommand(Query)
            Call Me.GenerateReader()
            intRetVal = 0
            ErrorStirng = ""
            Me.objcmd = Nothing
            ExecuteReader = Me.objDataReader
        Catch ex As DBConnectionException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteReader = Nothing
        Catch ex As DBSqlException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteReader = Nothing
        Catch ex As Exception
            Me.iRetVal = -3
            Me.strErrMsg = ex.Message
            intRetVal = -3
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteReader = Nothing
        Finally
            Me.objcmd = Nothing
        End Try

    End Function
    Private Sub GenerateReader()
        Try
            Call Me.CheckOpenConnection()
            Me.objDataReader = Me.objcmd.ExecuteReader()
        Catch ex As DBConnectionException
            Throw ex
        Catch ex As Exception
            Throw New DBSqlException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a full DataSet the same way as ExecuteDataSet and hands back one table; a TableIndex
    ''' with no matching table lands in the general handler, giving -3 and Nothing.
    ''' </summary>
    Public Function ExecuteTable(ByVal Query As String, ByRef intRetVal As Integer, ByRef ErrorStirng As String, Optional ByVal TableIndex As Integer = 0) As DataTable
        Try
            Me.strErrMsg = ""
            Me.iRetVal = 0
            Call Me.GenerateCommand(Query)
            Call Me.FillDataSet()
            intRetVal = 0
            ErrorStirng = ""
            Me.objcmd = Nothing
            ExecuteTable = Me.objDataSet.Tables(TableIndex)
        Catch ex As DBConnectionException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteTable = Nothing
        Catch ex As DBSqlException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteTable = Nothing
        Catch ex As Exception
            Me.iRetVal = -3
            Me.strErrMsg = ex.Message
            intRetVal = -3
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteTable = Nothing
        Finally
            Me.objcmd = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Returns the count that ExecuteNonQuery reports, or -1 on failure. ExecuteNonQuery itself
    ''' returns -1 for statements other than inserts, updates and deletes, so intRetVal is what
    ''' separates success from failure.
    ''' </summary>
    Public Function ExecuteQuery(ByVal Query As String, ByRef intRetVal As Integer, ByRef ErrorStirng As String) As Integer
        Me.strErrMsg = ""
        Me.iRetVal = 0
        Dim i_ret As Integer = 0
        Try
            Call Me.GenerateCommand(Query)
            i_ret = Me.GenerateQueryOutput
            intRetVal = 0
            ErrorStirng = ""
            Return i_ret
        Catch ex As DBConnectionException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteQuery = -1
        Catch ex As DBSqlException
            Me.iRetVal = ex.ErrorValue
            Me.strErrMsg = ex.Message
            intRetVal = ex.ErrorValue
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteQuery = -1
        Catch ex As Exception
            Me.iRetVal = -3
            Me.strErrMsg = ex.Message
            intRetVal = -3
            ErrorStirng = ex.Message
            el.WriteLog(ex.Message)
            ExecuteQuery = -1
        Finally
            Me.objcmd = Nothing
        End Try

    End Function
    Private Function GenerateQueryOutput() As Integer
        Try
            Call Me.CheckOpenConnection()
            Return objcmd.ExecuteNonQuery
        Catch ex As DBConnectionException
            Throw ex
        Catch ex As Exception
            Throw New DBSqlException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates the logger before anything else because every failure path writes to it, then tries
    ''' to connect at once. Construction does not throw: a missing or empty string leaves
    ''' strConnString Nothing, the open fails, and the instance starts with code -1 and the message
    ''' available from GetLastErrorMessage.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        Try
            el = New ErrorLog
            If ConnectionString Is Nothing OrElse ConnectionString.Length <= 0 Then
                bAppInstance = False
            Else
                bAppInstance = True
                strConnString = ConnectionString
            End If
            Call Me.OpenConnection()
        Catch ex As DBConnectionException
            iRetVal = ex.ErrorValue
            strErrMsg = ex.Message
            el.WriteLog(ex.Message)
        Catch ex As Exception
            iRetVal = -3
            strErrMsg = ex.Message
            el.WriteLog(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Splits a pooled connection string into a database name and a string that opens master. Only
    ''' strings containing the exact text Pooling=true are changed, and the database setting must be
    ''' their second semicolon-separated part. Example: Server=s;Database=db;Pooling=true gives db
    ''' and Server=s;DataBase=master;Pooling=true; with a trailing semicolon. Any other string comes
    ''' back unchanged with an empty name.
    ''' </summary>
    Public Function ConnStrModifier(ByVal constr As String) As String()
        Dim strarr() As String
        Dim finallist(1) As String
        Dim i As Integer

        If constr.Contains("Pooling=true") Then
            strarr = constr.Split(";"c)
            ' Takes the text after the first equals sign of the second part; a second part with no
            ' equals sign throws here.
            finallist(0) = strarr(1).Split("="c)(1).Trim
            strarr(1) = "DataBase=master"

            ' finallist(1) starts as Nothing, which VB concatenation treats as an empty string, so
            ' nothing comes before the first part.
            For i = 0 To strarr.Length - 1
                finallist(1) = finallist(1) & strarr(i) & ";"
            Next
        Else
            finallist(0) = ""
            finallist(1) = constr
        End If
        Return finallist
    End Function

    ''' <summary>
    ''' Performs the same transformation as ConnStrModifier without needing an instance.
    ''' </summary>
    Public Shared Function SharedConnStrModifier(ByVal constr As String) As String()
        Dim strarr() As String
        Dim finallist(1) As String
        Dim i As Integer

        If constr.Contains("Pooling=true") Then
            strarr = constr.Split(";"c)
            finallist(0) = strarr(1).Split("="c)(1).Trim
            strarr(1) = "DataBase=master"

            For i = 0 To strarr.Length - 1
                finallist(1) = finallist(1) & strarr(i) & ";"
            Next
        Else
            finallist(0) = ""
            finallist(1) = constr
        End If
        Return finallist
    End Function
    Public ReadOnly Property GetLastErrorMessage() As String
        Get
            Return Me.strErrMsg
        End Get
    End Property
    Public ReadOnly Property GetLastErrorValue() As Integer
        Get
            Return iRetVal
        End Get
    End Property

    Private Sub OpenConnection()
        Try
            ' When the string was rewritten, the connection opens against master and then switches
            ' to the named database with ChangeDatabase; otherwise the original string is opened
            ' as given.
            Dim constr As String() = ConnStrModifier(strConnString)
            If constr(0) <> "" Then

                objconn = New SqlClient.SqlConnection(constr(1))
                objconn.Open()
                objconn.ChangeDatabase(constr(0))
            Else

                objconn = New SqlClient.SqlConnection(strConnString)
                objconn.Open()
            End If

        Catch ex As Exception
            ' Any open or database-switch failure closes the connection and becomes a
            ' DBConnectionException with code -1.
            CloseConnection()
            Throw New DBConnectionException(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' True only when a connection object exists and its State is Open.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If Not IsNothing(Me.objconn) Then
                If Me.objconn.State = ConnectionState.Open Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reopens the connection if needed before building the command, so a connection dropped
    ''' between calls is restored without the caller noticing. Each command gets the current
    ''' CommandTimeOut and, during a transaction, the active transaction, which SqlClient requires
    ''' for commands on a connection that has one.
    ''' </summary>
    Private Sub GenerateCommand(ByVal Query As String)
        Try
            Call Me.CheckOpenConnection()
            Me.objcmd = New SqlCommand
            Me.objcmd.CommandText = Query
            objcmd.Connection = Me.objconn
            objcmd.CommandTimeout = iCommandTimeout
            If bIsTransaction Then objcmd.Transaction = objTransaction
        Catch ex As DBConnectionException
            Throw ex
        Catch ex As Exception
            Throw New DBSqlException(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reopens through OpenConnection, which builds a new connection object from the stored string
    ''' rather than reopening the old one.
    ''' </summary>
    Private Sub CheckOpenConnection()
        If Me.objconn.State <> ConnectionState.Open Then
            Me.OpenConnection()
        End If
    End Sub
    ''' <summary>
    ''' Values of zero or below are ignored and the previous timeout stays.
    ''' </summary>
    Public Property CommandTimeOut() As Integer
        Get
            Return Me.iCommandTimeout
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 Then
                Me.iCommandTimeout = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the same rule as CommandTimeOut: only positive values replace the stored one.
    ''' </summary>
    Public Property ConnectionTimeOut() As Integer
        Get
            Return Me.iConnectionTimeOut
        End Get
        Set(ByVal Value As Integer)
            If Value > 0 Then
                Me.iConnectionTimeOut = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Closes only an open connection, so calling it with no connection or an already closed one
    ''' does nothing.
    ''' </summary>
    Public Sub CloseConnection()
        If Not Me.objconn Is Nothing Then
            If Me.objconn.State = ConnectionState.Open Then
                Me.objconn.Close()
            End If
        End If
    End Sub
End Class
''' <summary>
''' Marks failures to open or switch the connection; ErrorValue is always -1, and a blank or missing
''' message becomes a single space.
''' </summary>
Public Class DBConnectionException
    Inherits System.Exception
    Private errMsg As String = ""
    Private errVal As Integer = 0
    Sub New(ByVal ErrorMessage As String)
        If ErrorMessage Is Nothing OrElse ErrorMessage.Trim.Length <= 0 Then
            errMsg = " "
        Else
            errMsg = ErrorMessage
        End If
        errVal = -1
    End Sub

    ''' <summary>
    ''' Overridden so callers and the log see the stored message rather than the base one.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return errMsg
        End Get
    End Property
    Public ReadOnly Property ErrorValue() As Integer
        Get
            Return errVal
        End Get
    End Property
End Class
''' <summary>
''' Marks command and result failures; ErrorValue is always -2, with the same blank-message rule as
''' DBConnectionException.
''' </summary>
Public Class DBSqlException
    Inherits System.Exception
    Private errMsg As String = ""
    Private errVal As Integer = 0

    Sub New(ByVal ErrorMessage As String)
        If ErrorMessage Is Nothing OrElse ErrorMessage.Trim.Length <= 0 Then
            errMsg = " "
        Else
            errMsg = ErrorMessage
        End If
        errVal = -2
    End Sub
    Public Overrides ReadOnly Property Message() As String
        Get
            Return errMsg
        End Get
    End Property
    Public ReadOnly Property ErrorValue() As Integer
        Get
            Return errVal
        End Get
    End Property

End Class
