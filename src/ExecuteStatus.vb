''' <summary>
''' One execution reports Start first, then finishes with either Success or Error.
''' </summary>
Public Enum ExecuteStatus
	''' <summary>
	''' Gibt die Benachrichtigung, dass die Ausführung gestartet wird.
	''' </summary>
	Start

	''' <summary>
	''' Gibt die Benachrichtigung, dass die Ausführung fertig ist und erfolgreich.
	''' </summary>
	Success

	''' <summary>
	''' Gibt die Benachrichtigung, dass die Ausführung fertig ist und fehlgeschlagen.
	''' </summary>
	[Error]
End Enum

''' <summary>
''' Handler signature in the usual sender/e event pattern.
''' </summary>
Public Delegate Sub ExecuteCommandEventHandler(sender As Object, e As ExecuteCommandEventArgs)
