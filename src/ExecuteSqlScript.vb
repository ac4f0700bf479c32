' Splits an SQL script, read from a file or set as text, into separate commands at GO lines and
' runs them one after another inside one transaction of a DatabaseInfo. Setting ScriptFilePath
' loads the file into SqlScriptText, whose setter splits it again into CommandStrings. Run first
' calls BeginTransaction, which opens the transaction and creates the command object that
' ExecuteCommand reuses for each statement. A failing statement rolls back the whole run, and test
' mode rolls back even on success. Each statement raises Execute once before and once after it
' runs, with status, rows and elapsed time.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Ixtelix.Data.Info
''' <summary>
''' hilfsprogramm zum aufspalten und Ausführen von Skripten die mittels GO-Befehlen getrennt sind.
''' </summary>
Public Class ExecuteSqlScript
    Implements IDisposable

#Region "Fields"
    Private _sqlScriptText As String
    ''' <summary>
    ''' Starts as an empty read-only list, so CommandStrings and Run can iterate before any script
    ''' is set.
    ''' </summary>
    Private _commandStrings As New ReadOnlyCollection(Of String)(New List(Of String))

    Private _errText As String
    Private _ExecException As Exception
    Private _scriptPath As String

    ''' <summary>
    ''' Sum of the rows changed by the last Run; Run resets it at its start.
    ''' </summary>
    Private _TotalRecordsAffected As Integer

#End Region

#Region "Properties"
    Public Property DBInfo As DatabaseInfo

    Public Property SqlScriptText As String
        Get
            Return _sqlScriptText
        End Get
        Set(value As String)
            ' Only changed text triggers a new split, so assigning the same script twice keeps the
            ' existing CommandStrings.
            If Not String.Equals(_sqlScriptText, value) Then
                _sqlScriptText = value
                Me.SplitScript()
            End If
        End Set
    End Property

    Public Property ScriptFilePath As String
        Get
            Return _scriptPath
        End Get
        Set
            If _scriptPath <> Value Then
                _scriptPath = Value
                ' A blank or missing path clears the script, and with it CommandStrings, instead
                ' of throwing.
                If Not String.IsNullOrWhiteSpace(_scriptPath) AndAlso IO.File.Exists(_scriptPath) Then
                    Using sReader = New IO.StreamReader(_scriptPath)
                        SqlScriptText = sReader.ReadToEnd()
                        sReader.Close()
                    End Using
                Else
                    SqlScriptText = Nothing
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handed to CreateDbCommand when BeginTransaction builds the command; changing it later does
    ''' not affect a command that already exists.
    ''' </summary>
    Public Property CmdTimeout As Integer = 300

    Public ReadOnly Property CommandStrings As ReadOnlyCollection(Of String)
        Get
            Return _commandStrings
        End Get
    End Property
    Public ReadOnly Property TotalRecordsAffected As Integer
        Get
            Return _TotalRecordsAffected
        End Get
    End Property

    Public ReadOnly Property ErrText As String
        Get
            Return _errText
        End Get
    End Property

    Public ReadOnly Property ExecException As Exception
        Get
            Return _ExecException
        End Get
    End Property
#End Region

#Region "constructor"
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Here dbInfo is required. The parameterless constructor leaves DBInfo empty, and
    ''' BeginTransaction then sets ErrText and returns False instead of throwing.
    ''' </summary>
    Public Sub New(dbInfo As DatabaseInfo, scriptFilePath As String)
        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If
        Me.DBInfo = dbInfo
        Me.ScriptFilePath = scriptFilePath
    End Sub
#End Region

#Region "execute Sql Script methods"
    ''' <summary>
    ''' BeginTransaction creates this command and ExecuteCommand only replaces its text, so
    ''' ExecuteCommand throws if BeginTransaction has not run successfully.
    ''' </summary>
    Dim command As DbCommand

    Public Function BeginTransaction() As Boolean
        If DBInfo Is Nothing Then
            _errText = "Es wurde kein DBInfo-Objekt angegeben."
            Return False
        End If
        ' With a transaction already open it returns True at once and keeps the current command.
        If DBInfo.Transaction IsNot Nothing Then Return True
        Try
            DBInfo.BeginTransaction()
            ' The previous command is disposed before a new one is created for the fresh
            ' transaction.
            command?.Dispose()
            command = DBInfo.CreateDbCommand(Me.CmdTimeout)
            command.CommandType = Data.CommandType.Text

        Catch ex As Exception
            _errText = ex.Message
            Return False
        End Try
        Return True
    End Function

    Public Sub Commit()
        DBInfo?.CommitTransaction()
    End Sub
    Public Sub Rollback()
        DBInfo?.RollbackTransaction()
    End Sub

    ''' <summary>
    ''' Returns False on a database error after filling ErrText and ExecException. Whitespace-only
    ''' text counts as success, raises no event and leaves recordsAffected and time unchanged. Only
    ''' DbException is caught; other exceptions reach the caller.
    ''' </summary>
    Public Function ExecuteCommand(commandString As String, ByRef recordsAffected As Integer, ByRef time As TimeSpan) As Boolean
        If String.IsNullOrWhiteSpace(commandString) Then Return True
        If Not command Is Nothing Then
            Dim recAffected As Integer = 0
            command.CommandText = commandString
            ' The start event carries -1 rows and a zero time because no result exists yet.
            OnExecute(commandString, ExecuteStatus.Start, -1, Nothing)
            Dim startTime As DateTime = DateTime.Now
            Try
                ' ExecuteNonQuery returns -1 for statements that change no rows, such as DDL;
                ' Run does not let that lower the running total.
                recAffected = command.ExecuteNonQuery()
            Catch exc As DbException
                Dim sb As New System.Text.StringBuilder()
                sb.AppendLine("Please check the Sql Syntax.")
                sb.AppendLine()
                sb.AppendFormat("Error: {0}", exc.Message)
                sb.AppendLine()
                sb.AppendLine("SQL Command:")
                sb.Append(commandString)
                _errText = sb.ToString()
                _ExecException = exc
                ' The ByRef outputs are filled before the error event, so callers get zero rows
                ' and the time spent up to the failure.
                recordsAffected = recAffected
                time = DateTime.Now - startTime
                OnExecute(commandString, ExecuteStatus.Error, _errText, recAffected, time)
                Return False
            End Try
            time = DateTime.Now - startTime
            OnExecute(commandString, ExecuteStatus.Success, recAffected, time)
            recordsAffected = recAffected
        Else
            Throw New InvalidOperationException("ExecuteCommand - command wurde nicht initialisiert!")
        End If
        Return True
    End Function

    ''' <summary>
    ''' With test set to True every statement runs and is then rolled back, a dry run that still
    ''' reports TotalRecordsAffected and errors. Returns False if no transaction can be started or a
    ''' statement fails; the rollback then undoes the earlier statements.
    ''' </summary>
    Public Function Run(Optional test As Boolean = False) As Boolean
        'BeginTransaction() für Initialisierung von Command erforderlich

        If Not BeginTransaction() Then Return False

        _TotalRecordsAffected = 0
        Dim records As Integer = 0
        Dim time As New TimeSpan()
        For Each commandString In _commandStrings
            ' For a blank piece between two GO lines, ExecuteCommand leaves records untouched, so
            ' without this reset the previous statement's count would be added again.
            records = 0
            If Not ExecuteCommand(commandString, records, time) Then
                Rollback()
                Return False
            End If
            ' Example: counts of 3, -1 and 2 give a total of 5.
            _TotalRecordsAffected += Math.Max(records, 0)
        Next

        If test Then
            Rollback()
        Else
            Commit()
        End If
        Return True
    End Function

    Private Sub SplitScript()
        If Not String.IsNullOrWhiteSpace(SqlScriptText) Then
            ' The separator is the word GO at the start of a line, in any letter case, with
            ' the whitespace around it, including following line breaks. Example: "CREATE
            ' TABLE a(x int)\r\nGO\r\nINSERT INTO a VALUES(1)" yields "CREATE TABLE a(x
            ' int)\r\n" and "INSERT INTO a VALUES(1)".
            _commandStrings = New ReadOnlyCollection(Of String)(System.Text.RegularExpressions.Regex.Split(SqlScriptText, "^\s*GO\b\s*|\r\n$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline))
        Else
            ' An empty or blank script yields no commands, so Run opens and commits an empty
            ' transaction.
            _commandStrings = New ReadOnlyCollection(Of String)(New List(Of String))
        End If
    End Sub
#End Region

#Region "Execute Event"

    Protected Sub OnExecute(command As String, status As ExecuteStatus, recordsAffected As Integer, time As TimeSpan)
        OnExecute(command, status, Nothing, recordsAffected, time)
    End Sub
    Protected Sub OnExecute(command As String, status As ExecuteStatus, errorText As String, recordsAffected As Integer, time As TimeSpan)

        ' Handlers run synchronously on the calling thread while the transaction is still open.
        RaiseEvent Execute(Me, New ExecuteCommandEventArgs(command, status, errorText, recordsAffected, time))
    End Sub
    Public Event Execute As ExecuteCommandEventHandler

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the command is disposed; DBInfo and its transaction stay with the caller.
        If Not Me.disposedValue Then
            If disposing Then
                If command IsNot Nothing Then
                    command.Dispose()
                    command = Nothing
                End If
                If _sqlScriptText IsNot Nothing Then _sqlScriptText = Nothing
                If _commandStrings IsNot Nothing Then _commandStrings = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ersetzen Sie diesen Code nicht. Fügen Sie oben Bereinigungscode in Dispose(disposing As Boolean) ein.
        Dispose(True)
    End Sub

#End Region

End Class

#Region "EventArgs"
Public Class ExecuteCommandEventArgs
    Inherits EventArgs

    Private _Command As String
    Private _Status As ExecuteStatus
    Private _ErrorText As String

    Private _RecordsAffected As Integer
    Private _Time As TimeSpan

    ''' <summary>
    ''' Event data is set once here and then exposed read-only.
    ''' </summary>
    Public Sub New(command As String, status As ExecuteStatus, errorText As String, recordsAffected As Integer, time As TimeSpan)
        _Command = command
        _Status = status
        _ErrorText = errorText

        _RecordsAffected = recordsAffected
        _Time = time
    End Sub

    Public ReadOnly Property Command As String
        Get
            Return _Command
        End Get
    End Property

    Public ReadOnly Property Status As ExecuteStatus
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property ErrorText As String
        Get
            Return _ErrorText
        End Get
    End Property

    Public ReadOnly Property RecordsAffected As Integer
        Get
            Return _RecordsAffected
        End Get
    End Property

    Public ReadOnly Property Time As TimeSpan
        Get
            Return _Time
        End Get
    End Property
End Class
#End Region

