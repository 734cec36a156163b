/*
 * Tooltip with Header and Body text that draws its own outline as a polygon: a rectangle with a
 * small triangular pointer aimed at the target. When loaded, it centres itself horizontally on the
 * placement target. Depending on Placement, it puts the pointer on the bottom edge (Top) or the
 * top edge (Bottom) and moves VerticalOffset one unit away from the target.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Shapes;

namespace RenteFen.Client.FrontView.DocumentStatistics.Controls {
  public partial class HeaderedToolTip : ToolTip {
    private const double TriangleActualWidth = 8;
    private const double TriangleActualHeight = 4;
    private const double HalfTriangleActualWidth = 4;
    private const double ToolTipTop = 4;
    private const double ToolTipLeft = 0;
    private const double VerticalOffsetValue = 1;

    public static readonly DependencyProperty HeaderProperty =
      DependencyProperty.Register(
        nameof(Header),
        typeof(string),
        typeof(HeaderedToolTip));

    public string Header {
      get => (string)GetValue(HeaderProperty);
      set => SetValue(HeaderProperty, value);
    }

    public static readonly DependencyProperty BodyProperty =
      DependencyProperty.Register(
        nameof(Body),
        typeof(string),
        typeof(HeaderedToolTip));

    public string Body {
      get => (string)GetValue(BodyProperty);
      set => SetValue(BodyProperty, value);
    }

    public HeaderedToolTip() {
      InitializeComponent();
      // Makes the tooltip its own binding source, so its markup can bind to Header and Body.
      DataContext = this;
    }

    private void HeaderedToolTip_OnLoaded(object sender, RoutedEventArgs e) {
      // Centres over the target: a 120-wide target and a 100-wide tooltip give (120 - 100) / 2 =
      // 10.
      HorizontalOffset = (PlacementTarget.RenderSize.Width - ActualWidth) / 2;
      var halfWidth = Grid.ActualWidth / 2;
      var bodyActualHeight = Grid.ActualHeight - TriangleActualHeight - VerticalOffsetValue;
      var localActualWidth = Grid.ActualWidth - VerticalOffsetValue;
      Polygon.Points.Clear();
      // For a 100 by 40 Grid, the body bottom is 40 - 4 - 1 = 35 and the right edge is 99. Top
      // placement adds (46,35), (50,39), (54,35) so the pointer hangs below the body, and Bottom
      // adds (54,4), (50,0), (46,4) above it. Any other placement gets a plain rectangle.
      Polygon.Points.Add(new Point(ToolTipLeft, ToolTipTop));
      Polygon.Points.Add(new Point(ToolTipLeft, bodyActualHeight));
      if (Placement == PlacementMode.Top) {
        VerticalOffset = -VerticalOffsetValue;
        Polygon.Points.Add(new Point(halfWidth - HalfTriangleActualWidth, bodyActualHeight));
        Polygon.Points.Add(new Point(halfWidth, bodyActualHeight + TriangleActualHeight));
        Polygon.Points.Add(new Point(halfWidth + HalfTriangleActualWidth, bodyActualHeight));
      }

      Polygon.Points.Add(new Point(localActualWidth, bodyActualHeight));
      Polygon.Points.Add(new Point(localActualWidth, ToolTipTop));
      if (Placement == PlacementMode.Bottom) {
        VerticalOffset = VerticalOffsetValue;
        Polygon.Points.Add(new Point(halfWidth + HalfTriangleActualWidth, ToolTipTop));
        Polygon.Points.Add(new Point(halfWidth, ToolTipLeft));
        Polygon.Points.Add(new Point(halfWidth - HalfTriangleActualWidth, ToolTipTop));
      }
    }
  }
}
