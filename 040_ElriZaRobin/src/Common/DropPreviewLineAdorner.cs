/*
 * Draws drag-and-drop insertion feedback over a WPF element. When the mode is inside, it outlines
 * the whole element. Otherwise it draws a horizontal line along the element's top or bottom edge,
 * with a small filled marker at each end. Equals treats two adorners as the same preview when they
 * decorate the same element with the same mode.
 */
using ElriZa.Robin.Extensions;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;

namespace ElriZa.Robin.Common
{
    public class DropPreviewLineAdorner : Adorner, System.IEquatable<DropPreviewLineAdorner>
    {
        /// <summary>
        /// Chosen at construction and never changed, so showing a different drop position takes a
        /// new adorner.
        /// </summary>
        private readonly InsertLocationMode _insertLocationMode;

        public DropPreviewLineAdorner(UIElement adornedElement, InsertLocationMode insertLocationMode) : base(adornedElement)
        {
            _insertLocationMode = insertLocationMode;
        }

        public InsertLocationMode InsertLocation => _insertLocationMode;

        /// <summary>
        /// Compares the adorned elements by reference, then the insert modes. Two adorners built
        /// over one element with the same mode count as equal.
        /// </summary>
        public bool Equals(DropPreviewLineAdorner other)
        {
            if (this.AdornedElement != other.AdornedElement)
            {
                return false;
            }

            return this.InsertLocation == other.InsertLocation;
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            // The rectangle starts at (0,0) and takes the element's DesiredSize, so the drawing
            // covers the element's measured size in its own coordinates.
            Rect adornedElementRect = new Rect(this.AdornedElement.DesiredSize);

            SolidColorBrush shapesFill = new SolidColorBrush(Colors.Black);
            var pen = new Pen(new SolidColorBrush(Colors.Black), 1.5);

            if (this._insertLocationMode == InsertLocationMode.inside)
            {
                drawingContext.DrawRectangle(null, pen, adornedElementRect);
            }
            else
            {
                // after uses the bottom edge; any other mode that is not inside uses the top edge.
                Point point1 = _insertLocationMode == InsertLocationMode.after ? adornedElementRect.BottomLeft : adornedElementRect.TopLeft;
                Point point2 = _insertLocationMode == InsertLocationMode.after ? adornedElementRect.BottomRight : adornedElementRect.TopRight;

                // Five-point outline starting on the edge line:
                // (x,y-4),(x,y+4),(x+4,y),(x+4,y-1),(x,y-5). For TopLeft (0,0) the marker spans y
                // -5..4 and points right to x=4.
                Point[] triangle1points =
                {
                    new Point(point1.X , point1.Y - 4),
                    new Point(point1.X , point1.Y + 4),
                    new Point(point1.X + 4, point1.Y),
                    new Point(point1.X + 4, point1.Y - 1),
                    new Point(point1.X, point1.Y - 5),
                };
                // Pulls the right end in by 6 so the right marker and the line end inside the
                // element. For width 100 the line ends at x=94 and the marker reaches back to
                // x=90.
                point2.X -= 6;

                Point[] triangle2points =
                {
                    new Point(point2.X, point2.Y - 4),
                    new Point(point2.X, point2.Y + 4),
                    new Point(point2.X - 4, point2.Y),
                    new Point(point2.X - 4, point2.Y - 1),
                    new Point(point2.X, point2.Y - 5),
                };

                drawingContext.DrawLine(pen, point1, point2);
                drawingContext.DrawPolygon(shapesFill, pen, triangle1points, FillRule.EvenOdd);
                drawingContext.DrawPolygon(shapesFill, pen, triangle2points, FillRule.EvenOdd);
            }
        }
    }
}
