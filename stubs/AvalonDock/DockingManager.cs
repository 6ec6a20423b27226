// Stand-in for the AvalonDock package, written for this project (no registry here serves it).
// DockingManager lays its layout tree out as a fixed grid: panels side by side or stacked with
// splitters between them, each pane as a tab control of its documents/anchorables. It does no
// floating, drag docking, auto-hide or layout saving.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using AvalonDock.Layout;

[assembly: XmlnsDefinition("https://github.com/Dirkster99/AvalonDock", "AvalonDock")]
[assembly: XmlnsDefinition("https://github.com/Dirkster99/AvalonDock", "AvalonDock.Layout")]

namespace AvalonDock;

[ContentProperty(nameof(Layout))]
public class DockingManager : Border
{
    public static readonly DependencyProperty ActiveContentProperty =
        DependencyProperty.Register(nameof(ActiveContent), typeof(object), typeof(DockingManager));

    public LayoutRoot Layout { get; set; }

    public object ActiveContent
    {
        get => GetValue(ActiveContentProperty);
        set => SetValue(ActiveContentProperty, value);
    }

    protected override void OnInitialized(EventArgs e)
    {
        base.OnInitialized(e);
        // The controls are built once, here; a Layout set or changed after initialization is never
        // shown, unlike AvalonDock, whose Layout is a dependency property that rebuilds the view
        // on change.
        if (Layout?.RootPanel != null) Child = Build(Layout.RootPanel);
    }

    private UIElement Build(ILayoutPanelElement element) => element switch
    {
        LayoutPanel panel => BuildPanel(panel.Orientation, panel.Children),
        LayoutDocumentPaneGroup group => BuildPanel(group.Orientation, group.Children),
        LayoutAnchorablePane pane => BuildPane(pane.Children),
        LayoutDocumentPane pane => BuildPane(pane.Children),
        _ => null
    };

    private Grid BuildPanel(Orientation orientation, IEnumerable<LayoutPositionableElement> children)
    {
        var grid = new Grid();
        var horizontal = orientation == Orientation.Horizontal;
        foreach (var child in children)
        {
            if (grid.Children.Count > 0) Add(grid, horizontal, GridLength.Auto, new GridSplitter
            {
                Width = horizontal ? 4 : double.NaN,
                Height = horizontal ? double.NaN : 4,
                HorizontalAlignment = HorizontalAlignment.Stretch,
                VerticalAlignment = VerticalAlignment.Stretch,
                ResizeBehavior = GridResizeBehavior.PreviousAndNext
            });
            Add(grid, horizontal, horizontal ? child.DockWidth : child.DockHeight, Build(child));
        }
        return grid;
    }

    private static void Add(Grid grid, bool horizontal, GridLength size, UIElement element)
    {
        var index = grid.Children.Count;
        if (horizontal)
        {
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = size });
            Grid.SetColumn(element, index);
        }
        else
        {
            grid.RowDefinitions.Add(new RowDefinition { Height = size });
            Grid.SetRow(element, index);
        }
        grid.Children.Add(element);
    }

    private TabControl BuildPane(IEnumerable<LayoutContent> contents)
    {
        var tabs = new TabControl();
        foreach (var content in contents)
            tabs.Items.Add(new TabItem { Header = content.Title, Content = content.Content, Tag = content });
        tabs.SelectionChanged += (sender, e) =>
        {
            // Selectors inside the panes raise SelectionChanged too; only the pane's own tabs count.
            if (e.OriginalSource != tabs) return;
            foreach (TabItem item in e.RemovedItems) ((LayoutContent)item.Tag).IsSelected = false;
            foreach (TabItem item in e.AddedItems)
            {
                ((LayoutContent)item.Tag).IsSelected = true;
                ActiveContent = item.Content;
            }
        };
        // Each pane opens on its first tab whatever IsSelected the layout declared, unlike
        // AvalonDock, which selects the content marked IsSelected.
        tabs.SelectedIndex = tabs.Items.Count > 0 ? 0 : -1;
        return tabs;
    }
}
