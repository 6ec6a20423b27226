' Holds a scripted entity's saved key/value state and its queued signals. Validate checks the
' signal queue first and then the value dictionary. Each queued signal's payload is checked by
' wrapping it in a one-entry ScriptStateComponent. Payloads therefore follow the same number,
' string and boolean rules as stored values, and they may also be JSON null.
Imports System.IO

Namespace Core.Components
    ' Serializable state retained by an entity with a ScriptComponent.
    Public Class ScriptStateComponent
        ''' <summary>
        ''' The error text in Validate also says 32, so the two must change together.
        ''' </summary>
        Public Const MaximumValues As Integer = 32

        ' Saved script-owned values.
        Public Property Values As New Dictionary(Of String, System.Text.Json.JsonElement)(System.StringComparer.Ordinal)

        ' Saved pending signals.
        Public Property PendingSignals As New List(Of ScriptQueuedSignal)

        Public Sub Validate()
            ' Signals are checked before Values, so a bad signal is reported even when Values is
            ' also invalid.
            If PendingSignals Is Nothing OrElse PendingSignals.Count > 128 Then Throw New InvalidDataException("At most 128 pending signals are supported.")
            For Each signal In PendingSignals
                If signal Is Nothing Then Throw New InvalidDataException("Invalid pending signal.")
                signal.Validate()
            Next
            If Values Is Nothing OrElse Values.Count > MaximumValues Then Throw New InvalidDataException("Script state allows at most 32 values.")
            For Each state In Values
                If String.IsNullOrWhiteSpace(state.Key) OrElse state.Key.Length > 64 Then Throw New InvalidDataException("Script state keys need 1–64 characters.")
                Select Case state.Value.ValueKind
                    Case System.Text.Json.JsonValueKind.Number
                        Dim number As Double
                        ' Together, these two checks fail any number that does not yield a finite
                        ' Double.
                        If Not state.Value.TryGetDouble(number) OrElse Not Double.IsFinite(number) Then Throw New InvalidDataException("Script state numbers must be finite.")
                    Case System.Text.Json.JsonValueKind.String
                        ' The length is counted in UTF-16 code units: 256 passes and 257 fails.
                        If state.Value.GetString().Length > 256 Then Throw New InvalidDataException("Script state strings allow at most 256 characters.")
                    ' Booleans need no further check; this empty case keeps them out of Case Else.
                    Case System.Text.Json.JsonValueKind.True, System.Text.Json.JsonValueKind.False
                    ' Null, objects, arrays and a default JsonElement (ValueKind Undefined) all
                    ' end up here.
                    Case Else
                        Throw New InvalidDataException("Script state supports only numbers, booleans and strings.")
                End Select
            Next
        End Sub
    End Class

    ' One saved signal waiting for delivery.
    Public Class ScriptQueuedSignal

        ' Sequence number, 1 or more.
        Public Property Sequence As Long

        ' Entity/component target identity.
        Public Property Target As UInteger

        ' Signal name.
        Public Property Name As String

        ' JSON payload carried with the signal.
        Public Property Value As System.Text.Json.JsonElement

        Public Sub Validate()
            ' Sequences start at 1, and a Target of 0 is invalid.
            If Sequence < 1 OrElse Target = 0 OrElse String.IsNullOrWhiteSpace(Name) OrElse Name.Length > 64 Then Throw New InvalidDataException("Invalid saved signal identity/name.")
            ' A default JsonElement has ValueKind Undefined, not Null, so an unset Value goes
            ' through the envelope and fails its Case Else.
            If Value.ValueKind <> System.Text.Json.JsonValueKind.Null Then
                ' The key "value" passes the key checks, so only the payload's kind and range
                ' decide the outcome.
                Dim envelope As New ScriptStateComponent() With {.Values = New Dictionary(Of String, System.Text.Json.JsonElement) From {{"value", Value}}}
                envelope.Validate()
            End If
        End Sub
    End Class
End Namespace
