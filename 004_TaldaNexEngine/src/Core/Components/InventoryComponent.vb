' Holds the names of the keys the player carries, and HasKey answers whether a door or exit key
' requirement is met.
Namespace Core.Components
Public Class InventoryComponent
    Public Property Keys As New List(Of String)()

    Public Function HasKey(key As String) As Boolean
        ' A blank requirement counts as already satisfied, and names match case-insensitively.
        Return String.IsNullOrWhiteSpace(key) OrElse Keys.Contains(key, StringComparer.OrdinalIgnoreCase)
    End Function

    Public Sub Validate()
        ' The check fails for a Nothing list, a blank entry, or names that differ only in case.
        If Keys IsNot Nothing AndAlso Not Keys.Any(Function(key) String.IsNullOrWhiteSpace(key)) AndAlso
           Keys.Distinct(StringComparer.OrdinalIgnoreCase).Count() = Keys.Count Then Return
        Throw New IO.InvalidDataException("Inventory keys must be unique, nonempty names.")
    End Sub
End Class
End Namespace
