/*
 * Draws a filled and stroked polygon by building a StreamGeometry from an array of points and
 * passing it to DrawGeometry.
 */
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ElriZa.Robin.Extensions
{
    public static class DrawingContextExtensions
    {
        /// <summary>
        /// The first point starts a filled figure and the others form one stroked polyline segment;
        /// draw_polygon closes the figure back to the first point. points needs at least one
        /// element, since points[0] is read.
        /// </summary>
        private static void DrawPolygonOrPolyline(this DrawingContext drawingContext, Brush brush, Pen pen, Point[] points, FillRule fill_rule, bool draw_polygon)
        {
            var geometry = new StreamGeometry();
            geometry.FillRule = fill_rule;

            // Disposing the context closes the geometry's stream before it is drawn.
            using (var context = geometry.Open())
            {
                context.BeginFigure(points[0], true, draw_polygon);
                context.PolyLineTo(points.Skip(1).ToArray(), true, false);
            }
            drawingContext.DrawGeometry(brush, pen, geometry);
        }

        public static void DrawPolygon(this DrawingContext drawingContext, Brush brush, Pen pen, Point[] points, FillRule fill_rule)
        {
            DrawPolygonOrPolyline(drawingContext, brush, pen, points, fill_rule, true);
        }
    }
}
