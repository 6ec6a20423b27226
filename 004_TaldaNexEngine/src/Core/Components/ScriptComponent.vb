' Describes a Lua script attachment and checks it. Validate tests the bindings first, then the
' managed keys, then the GraphAsset-to-Lua pairing and finally the asset path and version,
' throwing InvalidDataException at the first failure. ValidBindingName is shared, and Validate
' applies it to every binding key.
Imports System.IO
Imports System.Text.RegularExpressions
Imports TaldaNex.Engine.Core.Scripting

Namespace Core.Components

    ' Attaches a project Lua asset to an entity.
    Public Class ScriptComponent

        ' Script API version; only 1 is supported.
        Public Property Version As Integer = 1

        ' Project-relative .lua path, for example proj:/scripts/door.lua.
        Public Property Asset As String = ""

        ' Optional source graph path. When set, Asset must be its
        ' generated Lua file.
        Public Property GraphAsset As String = ""

        Public Property Enabled As Boolean = True

        ' Legacy door target binding.
        Public Property TargetDoorId As UInteger

        ''' <summary>
        ''' Binding keys compare ordinally, so "door" and "Door" are separate entries.
        ''' </summary>
        Public Property Bindings As New Dictionary(Of String, UInteger)(StringComparer.Ordinal)

        ''' <summary>
        ''' Validate rejects duplicates here ignoring case, unlike the case-sensitive Bindings keys.
        ''' </summary>
        Public Property ManagedKeys As New List(Of String)

        Public Sub Validate()
            If Bindings Is Nothing OrElse Bindings.Count > 16 OrElse Bindings.Keys.Any(Function(name) Not ValidBindingName(name)) Then Throw New InvalidDataException("Scripts support at most 16 named entity bindings (letters, digits and underscores; start with a letter).")
            Dim managed = ManagedKeys
            ' For example, {"Open", "open"} has Count 2 but only one distinct entry, so it throws.
            If managed Is Nothing OrElse managed.Count > 32 OrElse managed.Any(Function(key) String.IsNullOrWhiteSpace(key) OrElse key.Length > 64) OrElse managed.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> managed.Count Then Throw New InvalidDataException("Declare at most 32 unique script-managed key names (1-64 characters).")
            If GraphAsset Is Nothing Then Throw New InvalidDataException("Visual script path cannot be null.")
            ' VB treats Nothing as equal to "" in this comparison, so only the null check above
            ' rejects a null GraphAsset.
            If GraphAsset <> "" AndAlso Not String.Equals(Asset, VisualScriptAssets.LuaPath(GraphAsset), StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("A visual script must use the Lua file matching its .crgraph source.")
            If Version <> 1 OrElse String.IsNullOrWhiteSpace(Asset) OrElse Asset.Length > 240 OrElse Not Asset.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse Not Asset.EndsWith(".lua", StringComparison.OrdinalIgnoreCase) OrElse Asset.Contains("\") OrElse Asset.Substring(6).Split("/"c).Any(Function(part) part = "" OrElse part = "." OrElse part = ".." OrElse part.Contains(":")) Then Throw New InvalidDataException("Script must reference a project Lua asset (proj:/scripts/name.lua), with API version 1.")
        End Sub

        Public Shared Function ValidBindingName(name As String) As Boolean
            ' \A and \z anchor the match to the whole string, with no trailing newline allowed.
            ' Names are 1-32 characters long.
            Return name IsNot Nothing AndAlso Regex.IsMatch(name, "\A[A-Za-z][A-Za-z0-9_]{0,31}\z")
        End Function

    End Class

End Namespace
