''' <summary>
''' Tells whether a difference was found in the XML file or in the database model.
''' </summary>
Public Enum DiffSource
	''' <summary>
	''' Wird in der XML-Datei verglichen.
	''' </summary>
	Shema

	''' <summary>
	''' Wird im Datenbankmodell verglichen.
	''' </summary>
	Database
End Enum
