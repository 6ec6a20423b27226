' Builds a modal chooser entirely in code: a list of named items, a description pane that follows
' the selection, and Create and Cancel buttons. The constructor adds each item's id to _ids at the
' same index as its list row, so SelectedId maps the selected index back to an id. The two shared
' helpers turn project or level templates into items, show the dialog and return the chosen id, or
' Nothing when it is cancelled.
Imports System.Windows
Imports System.Windows.Controls
Imports TaldaNex.Engine.Core.Projects

''' <summary>Project / level template chooser dialog.</summary>
Public Class TemplateWizardWindow
    Inherits Window

    Private ReadOnly _list As New ListBox With {.MinHeight = 180}
    Private ReadOnly _description As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8), .MinHeight = 60}
    ''' <summary>
    ''' Kept parallel to _list.Items: index i in both refers to the same input item, and SelectedId
    ''' depends on that.
    ''' </summary>
    Private ReadOnly _ids As New List(Of String)()

    Public ReadOnly Property SelectedId As String
        Get
            ' Nothing when no row is selected, for example when the dialog was given no items.
            If _list.SelectedIndex < 0 Then Return Nothing
            Return _ids(_list.SelectedIndex)
        End Get
    End Property

    Public Sub New(title As String, intro As String, items As IEnumerable(Of (id As String, name As String, description As String, detail As String)))
        Me.Title = title
        Me.Width = 520
        Me.SizeToContent = SizeToContent.Height
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Me.ResizeMode = ResizeMode.NoResize

        ' Materialised once so that the selection handler can index it with the list's selected
        ' index, in the same order as _ids.
        Dim itemList = items.ToList()

        Dim root As New StackPanel With {.Margin = New Thickness(12)}
        root.Children.Add(New TextBlock With {.Text = intro, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})

        For Each i In itemList
            _ids.Add(i.id)
            _list.Items.Add(New ListBoxItem With {.Content = i.name, .Tag = i})
        Next
        AddHandler _list.SelectionChanged, Sub()
                                               If _list.SelectedIndex >= 0 Then
                                                   Dim item = itemList(_list.SelectedIndex)
                                                   ' The detail is appended after a blank line only
                                                   ' when it is non-empty.
                                                   _description.Text = item.description & If(String.IsNullOrEmpty(item.detail), "", Environment.NewLine & Environment.NewLine & item.detail)
                                               End If
                                           End Sub
        AddHandler _list.MouseDoubleClick, Sub()
                                               ' Accepting needs a selection; setting DialogResult
                                               ' closes the dialog, and ShowDialog then returns
                                               ' True.
                                               If _list.SelectedIndex >= 0 Then DialogResult = True
                                           End Sub

        root.Children.Add(_list)
        root.Children.Add(_description)

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim ok As New Button With {.Content = "Create", .IsDefault = True, .Padding = New Thickness(14, 3, 14, 3), .Margin = New Thickness(0, 0, 6, 0)}
        AddHandler ok.Click, Sub()
                                 ' With nothing selected, Create does nothing and the dialog stays
                                 ' open.
                                 If _list.SelectedIndex >= 0 Then DialogResult = True
                             End Sub
        buttons.Children.Add(ok)
        buttons.Children.Add(New Button With {.Content = "Cancel", .IsCancel = True, .Padding = New Thickness(14, 3, 14, 3)})
        root.Children.Add(buttons)
        Me.Content = root

        ' Selecting the first row raises SelectionChanged, which fills the description before the
        ' window is shown.
        If itemList.Count > 0 Then _list.SelectedIndex = 0
    End Sub

    Public Shared Function ChooseProjectTemplate(owner As Window) As String
        ' Maps level ids to names; ToDictionary throws on duplicate ids, and levelNames(id) throws
        ' for a level id that is not in the map.
        Dim levelNames = ProjectTemplates.LevelTemplates.ToDictionary(Function(l) l.Id, Function(l) l.Name)
        Dim win As New TemplateWizardWindow("New game project", "Choose a starting template. Every level is ordinary editable content; exits are linked in play order.",
                                            ProjectTemplates.ProjectTemplatesList.Select(Function(t)
                                                                                             Dim names = From id In t.Levels Select levelNames(id)
                                                                                             ' For levels named Forest and Cave, the detail reads
                                                                                             ' "Levels: Forest → Cave".
                                                                                             Return (t.Id, t.Name, t.Description, "Levels: " & String.Join(" → ", names))
                                                                                         End Function)) With {.Owner = owner}
        ' Cancel or closing the window gives False, so GetValueOrDefault treats both as no choice.
        If Not win.ShowDialog().GetValueOrDefault() Then Return Nothing
        Return win.SelectedId
    End Function

    Public Shared Function ChooseLevelTemplate(owner As Window) As String
        Dim win As New TemplateWizardWindow("Add level", "Choose a level template. Link its exit to another level in the Inspector if needed.",
                                            ProjectTemplates.LevelTemplates.Select(Function(l) (l.Id, l.Name, l.Description, "")))
        win.Owner = owner
        If Not win.ShowDialog().GetValueOrDefault() Then Return Nothing
        Return win.SelectedId
    End Function
End Class
