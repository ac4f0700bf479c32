''' <summary>
''' Enumerates four diff states: None, Changed, Create and Delete.
''' </summary>
Public Enum DiffStatus
	None
	Changed
	Create
	Delete
End Enum
