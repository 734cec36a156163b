/*
 * Shows a document summary as a horizontal stacked bar with a two-column legend beneath it.
 * Setting DataSource is the only trigger: its change callback rebuilds the legends and then the
 * bar pieces from the same Records list. Each record gets one rectangle whose width is its share
 * of TotalSize. Its colour comes from the Brushes entry at the record's index, and its tooltip
 * shows the type, the file count and the size.
 */
using Leap.Common.Dashboard.Models;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace RenteFen.Client.FrontView.DocumentStatistics.Controls
{
    /// <summary>
    /// Interaction logic for StorageBar.xaml
    /// </summary>
    public partial class StorageBar : UserControl
    {
        /// <summary>
        /// Any change to this value, including setting it to null, clears and rebuilds the legends
        /// and the bar.
        /// </summary>
        public static readonly DependencyProperty DataSourceProperty =
            DependencyProperty.RegisterAttached("DataSource", typeof(DashboardDocumentSummary), typeof(StorageBar), new PropertyMetadata(OnItemsSourceChanged));

        /// <summary>
        /// Inherits lets an ancestor element supply the palette. A change here does not redraw the
        /// bar, so the brushes must be in place before DataSource is set.
        /// </summary>
        public static readonly DependencyProperty BrushesProperty =
            DependencyProperty.RegisterAttached("Brushes", typeof(Brush[]), typeof(StorageBar), 
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.Inherits));


        public DashboardDocumentSummary DataSource
        {
            get { return (DashboardDocumentSummary)GetValue(DataSourceProperty); }
            set { SetValue(DataSourceProperty, value); }
        }

        public Brush[] Brushes
        {
            get { return (Brush[])GetValue(BrushesProperty); }
            set { SetValue(BrushesProperty, value); }
        }

        private static void OnItemsSourceChanged(DependencyObject o, DependencyPropertyChangedEventArgs e)
        {
            var s = (StorageBar)o;
            s.ConstructLegends();
            s.ConstructBarPieces();
        }

        public StorageBar()
        {
            InitializeComponent();
        }

        private void ConstructLegends()
        {
            if (DataSource == null)
            {
                LegendLeft.ItemsSource = null;
                LegendRight.ItemsSource = null;
                return;
            }

            // The left legend takes the larger half when the count is odd; for example, 5 records
            // give Ceiling(2.5) = 3 on the left and 2 on the right.
            int tookCount = (int)Math.Ceiling(DataSource.Records.Count / 2.0);

            LegendLeft.ItemsSource = DataSource.Records.Take(tookCount);
            LegendRight.ItemsSource = DataSource.Records.Skip(tookCount);
        }

        private void ConstructBarPieces()
        {
            BarCanvas.Children.Clear();

            if (DataSource == null) { return; }

            var nextLeft = 0.0;
            // This uses the control's own Width, so the bar is sized only correctly when Width is
            // set explicitly.
            var barWidth = this.Width - BarBorder.Margin.Left - BarBorder.Margin.Right - BarBorder.BorderThickness.Left - BarBorder.BorderThickness.Right;
            var barHeight = BarBorder.Height - BarBorder.BorderThickness.Top - BarBorder.BorderThickness.Bottom;
            for (int i = 0; i < DataSource.Records.Count; i++)
            {
                Leap.Common.Dashboard.Models.DashboardDocumentSummary.Record record = DataSource.Records[i];

                // Brushes must hold at least as many entries as there are records, since the index
                // is shared.
                var rect = new Rectangle
                {
                    Height = barHeight,
                    Fill = Brushes[i],
                    ToolTip = new HeaderedToolTip
                    {
                        Header = record.DocumentType.ToString(),
                        Body = $"{record.Number:N0} files / {record.Size:N1} {DataSource.SizeUnit}",
                        Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
                    }
                };

                if (!DataSource.TotalSize.Equals(0d))
                {
                    // For example, Size 30 on a 200-unit bar with TotalSize 120 gives 50.
                    // Truncating to int can leave a small gap at the right end. When TotalSize is
                    // zero, Width is left unset.
                    rect.Width = (int)(record.Size * barWidth / DataSource.TotalSize);
                }

                Canvas.SetLeft(rect, nextLeft);
                // Inserting at index 0 puts each later record earlier in the child order, so
                // earlier records render above later ones.
                BarCanvas.Children.Insert(0, rect);

                nextLeft += rect.Width;
            }
        }
    }
}
