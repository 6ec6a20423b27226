' A WPF control for editing a map from binding names to entity IDs. It shows one row per binding,
' each with a remove button and an entity combo box. The constructor builds a fixed header, a
' toolbar and an error line once. RefreshRows then rebuilds only the rows, from _values. Each user
' edit, and each AssignEntity call, first takes a copy through Values, then changes _values and
' raises Changed with that copy, so listeners get the prior state. ReplaceValues swaps the whole
' map without raising Changed.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TaldaNex.Engine.Core.Components

Namespace Scripting
Public Class EntityBindingsEditor
    Inherits UserControl

    ''' <summary>
    ''' The argument is the state before the edit; the new state is read from Values.
    ''' </summary>
    Public Event Changed(previous As Dictionary(Of String, UInteger))

    Private _values As Dictionary(Of String, UInteger)
    ''' <summary>
    ''' Entity choices for every combo box, with ID 0 placed first as the "no entity" option.
    ''' </summary>
    Private ReadOnly _entities() As KeyValuePair(Of UInteger, String)
    Private ReadOnly _rows As New StackPanel()
    Private ReadOnly _error As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.Firebrick}

    Public ReadOnly Property Values As Dictionary(Of String, UInteger)
        Get
            ' Returns a fresh copy, so a caller or a Changed snapshot cannot alter the live map.
            Return New Dictionary(Of String, UInteger)(_values, StringComparer.Ordinal)
        End Get
    End Property

    Public Sub New(values As IDictionary(Of String, UInteger), entities As IEnumerable(Of KeyValuePair(Of UInteger, String)))
        _values = New Dictionary(Of String, UInteger)(If(values, New Dictionary(Of String, UInteger)()), StringComparer.Ordinal)
        _entities = Enumerable.Concat(
            {New KeyValuePair(Of UInteger, String)(0UI, "No entity (optional binding)")},
            If(entities, Array.Empty(Of KeyValuePair(Of UInteger, String)))).ToArray()

        ' Gives this code-built control its own name scope, which the RegisterName calls below
        ' need.
        NameScope.SetNameScope(Me, New NameScope())
        Dim root As New StackPanel() With {.Margin = New Thickness(8)}

        root.Children.Add(New TextBlock() With {
            .Text = "Give level entities reusable names such as subject, reward, or receiver. " &
            "Lua uses game.ref(name); visual nodes use Binding. Names stay with the script, while entity IDs belong to this level.",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 8)
        })

        Dim toolbar As New DockPanel()
        Dim named As New TextBox() With {.Text = "subject", .Margin = New Thickness(0, 2, 4, 2)}
        RegisterName("BindingNameInput", named)
        Dim add As New Button() With {.Content = "Add", .Padding = New Thickness(8, 2, 8, 2)}
        RegisterName("AddBindingButton", add)
        ' The button is docked right and added before the text box, so the text box, as the last
        ' child, fills the remaining width.
        DockPanel.SetDock(add, Dock.Right)
        toolbar.Children.Add(add)
        toolbar.Children.Add(named)
        AddHandler add.Click, Sub()
                                  ' Checks run in order: name format, then duplicate, then the
                                  ' 16-binding cap. A failure shows its message in _error instead
                                  ' of propagating. A valid name starts bound to 0.
                                  Try
                                      Dim n = named.Text.Trim()
                                      If Not ScriptComponent.ValidBindingName(n) Then Throw New InvalidDataException("Use 1-32 letters/digits/underscores, beginning with a letter.")
                                      If _values.ContainsKey(n) Then Throw New InvalidDataException("That binding already exists.")
                                      If _values.Count >= 16 Then Throw New InvalidDataException("At most 16 bindings are supported.")
                                      AssignEntity(n, 0UI)
                                  Catch ex As Exception
                                      _error.Text = ex.Message
                                  End Try
                              End Sub
        root.Children.Add(toolbar)
        root.Children.Add(_error)
        root.Children.Add(_rows)
        Content = root
        RefreshRows()
    End Sub

    Public Sub ReplaceValues(values As IDictionary(Of String, UInteger))
        _values = New Dictionary(Of String, UInteger)(values, StringComparer.Ordinal)
        RefreshRows()
    End Sub

    Public Sub AssignEntity(name As String, entityId As UInteger)
        ' The cap applies only to new names, so an existing name can still be reassigned when 16
        ' bindings exist.
        If Not ScriptComponent.ValidBindingName(name) OrElse (_values.Count >= 16 AndAlso Not _values.ContainsKey(name)) Then
            Throw New InvalidDataException("Invalid binding name/count.")
        End If

        Dim previous = Values
        _values(name) = entityId
        ' A successful assignment clears any earlier Add error.
        _error.Text = ""
        RefreshRows()
        RaiseEvent Changed(previous)
    End Sub

    Private Sub RefreshRows()
        _rows.Children.Clear()
        ' Rows use ordinal order, so "Zed" sorts before "abc". The array snapshot keeps the loop
        ' independent of later map changes.
        For Each pair In _values.OrderBy(Function(item) item.Key, StringComparer.Ordinal).ToArray()
            Dim row As New DockPanel() With {.Margin = New Thickness(0, 10, 0, 2)}
            Dim remove As New Button() With {.Content = "Remove", .Padding = New Thickness(5, 1, 5, 1)}
            DockPanel.SetDock(remove, Dock.Right)
            row.Children.Add(remove)
            row.Children.Add(New TextBlock() With {.Text = pair.Key, .FontWeight = FontWeights.Bold})
            AddHandler remove.Click, Sub()
                                         Dim previous = Values
                                         _values.Remove(pair.Key)
                                         RefreshRows()
                                         RaiseEvent Changed(previous)
                                     End Sub
            _rows.Children.Add(row)

            Dim choices = _entities.ToList()
            ' An ID not in the entity list still gets a choice, so the combo can show it: a
            ' binding to 42 appears as "Missing entity (42)".
            If Not choices.Any(Function(item) item.Key = pair.Value) Then choices.Add(New KeyValuePair(Of UInteger, String)(pair.Value, $"Missing entity ({pair.Value})"))
            Dim combo As New ComboBox() With {.ItemsSource = choices, .DisplayMemberPath = "Value", .SelectedValuePath = "Key", .SelectedValue = pair.Value, .Tag = pair.Key}
            AddHandler combo.SelectionChanged, Sub()
                                                   Dim previous = Values
                                                   ' A selection change updates the map but does not
                                                   ' rebuild rows, so the combo keeps focus. A cleared
                                                   ' selection stores 0.
                                                   _values(pair.Key) = If(combo.SelectedValue Is Nothing, 0UI, CUInt(combo.SelectedValue))
                                                   RaiseEvent Changed(previous)
                                               End Sub
            _rows.Children.Add(combo)
        Next
    End Sub
End Class
End Namespace
