''' <summary>
''' The differences between a table of the model and the live table.
''' </summary>
Public Class ShemaDiffList

    Public Sub New(primaryKeyStatus As DiffInfo, uniqueKeyStatus As DiffInfo)
        Me.PrimaryKeyStatus = primaryKeyStatus
        Me.UniqueKeyStatus = uniqueKeyStatus
    End Sub

    Public ReadOnly Property PrimaryKeyStatus As DiffInfo
    Public ReadOnly Property UniqueKeyStatus As DiffInfo

End Class
