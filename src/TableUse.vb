''' <summary>
''' Enumerates three table uses, matching the first three FieldUse members by name.
''' </summary>
Public Enum TableUse
	Edit

	View

	Hidden
End Enum
