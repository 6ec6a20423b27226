// Stand-in for the AvalonDock package, written for this project: the layout model MainWindow.xaml
// declares (root, panels, panes, documents, anchorables) as plain objects that DockingManager lays
// out. The properties AvalonDock uses for floating and closing are kept but do nothing here.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace AvalonDock.Layout;

public interface ILayoutPanelElement
{
}

public abstract class LayoutPositionableElement : ILayoutPanelElement
{
    public GridLength DockWidth { get; set; } = new GridLength(1, GridUnitType.Star);
    public GridLength DockHeight { get; set; } = new GridLength(1, GridUnitType.Star);
}

[ContentProperty(nameof(RootPanel))]
public class LayoutRoot
{
    public LayoutPanel RootPanel { get; set; }
}

[ContentProperty(nameof(Children))]
public class LayoutPanel : LayoutPositionableElement
{
    public Orientation Orientation { get; set; }
    public ObservableCollection<LayoutPositionableElement> Children { get; } = new();
}

[ContentProperty(nameof(Children))]
public class LayoutDocumentPaneGroup : LayoutPositionableElement
{
    public Orientation Orientation { get; set; }
    public ObservableCollection<LayoutDocumentPane> Children { get; } = new();
}

[ContentProperty(nameof(Children))]
public class LayoutAnchorablePane : LayoutPositionableElement
{
    public ObservableCollection<LayoutAnchorable> Children { get; } = new();
}

[ContentProperty(nameof(Children))]
public class LayoutDocumentPane : LayoutPositionableElement
{
    public ObservableCollection<LayoutDocument> Children { get; } = new();
}

[ContentProperty(nameof(Content))]
public abstract class LayoutContent
{
    public string Title { get; set; }
    public string ContentId { get; set; }
    public object Content { get; set; }
    /// <summary>
    /// A plain flag that DockingManager writes on tab changes and never reads, so setting it
    /// neither selects a tab nor raises a change notification, unlike AvalonDock's LayoutContent.
    /// </summary>
    public bool IsSelected { get; set; }
    public bool CanClose { get; set; } = true;
    public bool CanFloat { get; set; } = true;
    public bool CanMove { get; set; } = true;
    public double FloatingWidth { get; set; }
    public double FloatingHeight { get; set; }
}

public class LayoutAnchorable : LayoutContent
{
}

public class LayoutDocument : LayoutContent
{
}
