''' <summary>
''' The outcome of comparing one key of the model with the live database. OldValue is the live
''' key's name.
''' </summary>
Public Class DiffInfo

    Public Sub New(diffStatus As DiffStatus, oldValue As String)
        Me.DiffStatus = diffStatus
        Me.OldValue = oldValue
    End Sub

    Public ReadOnly Property DiffStatus As DiffStatus
    Public ReadOnly Property OldValue As String

End Class
