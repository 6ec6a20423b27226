' Holds the player's input configuration and moves it to and from a JSON file: a keyboard key for
' each game action, mouse sensitivity and inversion, and nested gamepad settings. Load reads the
' file and steps older data forward one version at a time, from 1 up to 6, adding whatever each
' step introduced. It then calls Validate, so any object Load returns has passed the same checks
' that Save applies before writing. A missing file yields the defaults without validation.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace Core.Runtime
    Public Class GameInputBindings
        ''' <summary>
        ''' Load and Save both use these options, and the converter added in the shared constructor
        ''' writes enum values to the file as names rather than numbers.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.WriteIndented = True}
        Public Property Version As Integer = 6
        Public Property Gamepad As New GamepadSettings()
        Public Property MouseSensitivity As Single = 0.2F
        Public Property InvertMouseY As Boolean
        ''' <summary>
        ''' Starts fully populated, so a fresh instance, including the one Load returns for a
        ''' missing file, already has a key for every action.
        ''' </summary>
        Public Property Keys As Dictionary(Of GameAction, Integer) = DefaultKeys()
        Shared Sub New()
            JsonOptions.Converters.Add(New JsonStringEnumConverter())
        End Sub
        Private Shared Function DefaultKeys() As Dictionary(Of GameAction, Integer)
            Return New Dictionary(Of GameAction, Integer) From {{GameAction.MoveForward, 87}, {GameAction.MoveBackward, 83}, {GameAction.StrafeLeft, 65}, {GameAction.StrafeRight, 68}, {GameAction.TurnLeft, 37}, {GameAction.TurnRight, 39}, {GameAction.LookUp, 38}, {GameAction.LookDown, 40}, {GameAction.StairUp, 69}, {GameAction.StairDown, 81}, {GameAction.Fire, 32}, {GameAction.Reload, 82}, {GameAction.PreviousWeapon, 219}, {GameAction.NextWeapon, 221}, {GameAction.Weapon1, 49}, {GameAction.Weapon2, 50}, {GameAction.Weapon3, 51}, {GameAction.Weapon4, 52}, {GameAction.Weapon5, 53}, {GameAction.Weapon6, 54}, {GameAction.Weapon7, 55}, {GameAction.Weapon8, 56}, {GameAction.Run, 16}}
        End Function
        ''' <summary>
        ''' The key table is rebuilt as a new dictionary, so rebinding keys on the copy leaves this
        ''' instance's table untouched.
        ''' </summary>
        Public Function Copy() As GameInputBindings
            Return New GameInputBindings With {.Version = Me.Version, .MouseSensitivity = Me.MouseSensitivity, .InvertMouseY = Me.InvertMouseY, .Keys = New Dictionary(Of GameAction, Integer)(Me.Keys), .Gamepad = Me.Gamepad.Copy()}
        End Function
        ''' <summary>
        ''' Accepts codes 8 through 254 except a fixed set of reserved values. Validate and the
        ''' later migration steps both use it to reject keys.
        ''' </summary>
        Public Shared Function IsBindableKey(key As Integer) As Boolean
            Return key >= 8 AndAlso key <= 254 AndAlso key <> 27 AndAlso key <> 9 AndAlso key <> 17 AndAlso key <> 18 AndAlso key <> 91 AndAlso key <> 92 AndAlso key <> 93 AndAlso key <> 121
        End Function
        Public Sub Validate()
            If Version <> 6 Then Throw New InvalidDataException($"Unsupported input settings version {Version}.")
            If Not Single.IsFinite(MouseSensitivity) OrElse MouseSensitivity < 0.005F OrElse MouseSensitivity > 1.0F Then Throw New InvalidDataException("Mouse sensitivity must be between 0.005 and 1.0.")
            If Gamepad Is Nothing Then Throw New InvalidDataException("Gamepad settings are missing.")
            Gamepad.Validate()
            Dim actions = [Enum].GetValues(Of GameAction)()
            ' The count must equal the number of actions, and the loop below looks up each action,
            ' so the table maps each action exactly once with no extra entries.
            If Keys Is Nothing OrElse Keys.Count <> actions.Length Then Throw New InvalidDataException("Every game action needs a key binding.")
            Dim used As New HashSet(Of Integer)
            For Each action In actions
                Dim key As Integer
                ' HashSet.Add returns False for a code already seen, so if two actions share a key
                ' (say both use 87), the second one checked fails.
                If Not Keys.TryGetValue(action, key) OrElse Not IsBindableKey(key) OrElse Not used.Add(key) Then Throw New InvalidDataException($"{action} needs a unique gameplay key. Escape is reserved for pause.")
            Next
        End Sub
        Public Shared Function Load(path As String) As GameInputBindings
            If Not File.Exists(path) Then Return New GameInputBindings()
            Dim value = JsonSerializer.Deserialize(Of GameInputBindings)(File.ReadAllText(path), JsonOptions)
            If value Is Nothing Then Throw New InvalidDataException("Input settings are empty.")
            ' Each step runs only on an exact version match and then bumps the version, so a
            ' version 1 file passes through every later step in order. If Keys is null at version
            ' 1 or 2, the chain stops there and Validate rejects the old version.
            If value.Version = 1 AndAlso value.Keys IsNot Nothing Then
                ' The new key is the preferred code if it is free, otherwise the first free code
                ' from 112 through 120. If all of them are taken, First throws
                ' InvalidOperationException.
                If Not value.Keys.ContainsKey(GameAction.Fire) Then value.Keys(GameAction.Fire) = {32}.Concat(Enumerable.Range(&H70, 9)).First(Function(key) Not value.Keys.ContainsValue(key))
                value.Version = 2
            End If
            If value.Version = 2 AndAlso value.Keys IsNot Nothing Then
                If Not value.Keys.ContainsKey(GameAction.Reload) Then value.Keys(GameAction.Reload) = {CInt(ConsoleKey.R)}.Concat(Enumerable.Range(&H70, 9)).First(Function(key) Not value.Keys.ContainsValue(key))
                value.Version = 3
            End If
            ' At this step the gamepad data is replaced wholesale with defaults, discarding
            ' whatever the file held.
            If value.Version = 3 Then value.Gamepad = New GamepadSettings() : value.Version = 4
            If value.Version = 4 AndAlso value.Keys IsNot Nothing AndAlso value.Gamepad IsNot Nothing AndAlso value.Gamepad.Buttons IsNot Nothing Then
                Dim defaults = New GameInputBindings()
                For Each action In [Enum].GetValues(Of GameAction)()
                    ' Fills only absent actions: the default key if it is still free, otherwise
                    ' the first free bindable code from 112 to 120, then from 48 to 90.
                    If Not value.Keys.ContainsKey(action) Then value.Keys(action) = {defaults.Keys(action)}.Concat(Enumerable.Range(&H70, 9)).Concat(Enumerable.Range(48, 43)).First(Function(key) IsBindableKey(key) AndAlso Not value.Keys.ContainsValue(key))
                    If Not value.Gamepad.Buttons.ContainsKey(action) Then
                        Dim assigned = defaults.Gamepad.Buttons(action)
                        ' A default button already used by another action becomes None rather than
                        ' being duplicated. A default of None is kept as None.
                        value.Gamepad.Buttons(action) = If(assigned <> GamepadControl.None AndAlso value.Gamepad.Buttons.ContainsValue(assigned), GamepadControl.None, assigned)
                    End If
                Next
                value.Version = 5
            End If
            If value.Version = 5 AndAlso value.Keys IsNot Nothing AndAlso value.Gamepad IsNot Nothing AndAlso value.Gamepad.Buttons IsNot Nothing Then
                If Not value.Keys.ContainsKey(GameAction.Run) Then value.Keys(GameAction.Run) = {16}.Concat(Enumerable.Range(&H70, 9)).Concat(Enumerable.Range(48, 43)).First(Function(key) IsBindableKey(key) AndAlso Not value.Keys.ContainsValue(key))
                ' Run gets the left stick button only when no other action already uses it.
                If Not value.Gamepad.Buttons.ContainsKey(GameAction.Run) Then value.Gamepad.Buttons(GameAction.Run) = If(value.Gamepad.Buttons.ContainsValue(GamepadControl.LeftStick), GamepadControl.None, GamepadControl.LeftStick)
                value.Version = 6
            End If
            ' Validation runs after migration, so an unknown stored version, or migrated data that
            ' still breaks a rule, throws InvalidDataException here.
            value.Validate() : Return value
        End Function
        Public Sub Save(path As String)
            Validate()
            Dim fullPath = IO.Path.GetFullPath(path)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(fullPath))
            ' The text is written to a uniquely named sibling file, which is then moved over the
            ' target with overwrite, so the target is replaced only after the full text has been
            ' written.
            Dim temp = fullPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try : File.WriteAllText(temp, JsonSerializer.Serialize(Me, JsonOptions)) : File.Move(temp, fullPath, True)
            Finally
                ' After a successful move the temporary file no longer exists, so this only
                ' removes a leftover when writing or moving threw.
                If File.Exists(temp) Then File.Delete(temp)
            End Try
        End Sub
    End Class
End Namespace
