' Enumerates six field uses; only Mand carries a Description attribute with readable text.
Imports System.ComponentModel

Public Enum FieldUse
	Edit

	View

	Hidden

	<Description("Mandatory (Required)")>
	Mand

	Dd

	DdMand
End Enum
