Imports Ixtelix.Data.Core

''' <summary>
''' Settings for one relation data check. The instance owns the command: Dispose disposes it, so the
''' command must not be used after the args are disposed.
''' </summary>
Public Class RelationDataCheckArgs
    Implements IDisposable

#Region "Constructor"
    Sub New(command As Common.DbCommand, providerName As ProviderName, backupDir As String, fileNumber As Integer)
        If command Is Nothing Then Throw New ArgumentNullException("command")

        If providerName = ProviderName.None Then Throw New ArgumentException("Es muss ein Provider angegeben werden.")
        ' A blank backupDir is accepted and skips the folder check. A non-blank one must name an
        ' existing folder.
        If Not String.IsNullOrWhiteSpace(backupDir) AndAlso Not IO.Directory.Exists(backupDir) Then Throw New IO.DirectoryNotFoundException(String.Format("Der Ordner ""{0}"" konnte nicht gefunden werden.", backupDir))

        _Command = command
        _ProviderName = providerName
        _BackupDir = backupDir

        ' fileNumber is stored without a range check.
        _FileNumber = fileNumber
    End Sub
#End Region

#Region "Public properties"
    Public ReadOnly Property Command As Common.DbCommand

    Public ReadOnly Property ProviderName As ProviderName
    Public ReadOnly Property BackupDir As String
    Public ReadOnly Property FileNumber As Integer
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                Command?.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ersetzen Sie diesen Code nicht. Fügen Sie oben Bereinigungscode in Dispose(disposing As Boolean) ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
