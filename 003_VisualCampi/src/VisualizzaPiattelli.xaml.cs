/*
 * Opens a full-size window on the second monitor, or on the only monitor when there is one. It
 * converts the monitor's pixel bounds into WPF units before sizing the window and its canvas. It
 * then places two identical data grids side by side across the top half of the canvas. Each grid
 * shows six rows of placeholder text, with a coloured style for the header and cells.
 */
using System;
using System.Data;

using System.Windows;
using System.Windows.Media;

using System.Drawing;

using System.Windows.Forms;

namespace VisualCampi
{
    /// <summary>
    /// Logica di interazione per VisualizzaPiattelli.xaml
    /// </summary>
    public partial class VisualizzaPiattelli : Window
    {
        public VisualizzaPiattelli()
        {
            InitializeComponent();


            // The second monitor, or the only one when there is just one.
            Screen[] screens = Screen.AllScreens;
            Rectangle screen2 = screens[Math.Min(1, screens.Length - 1)].WorkingArea;
            this.Top = screen2.Top;
            this.Left = screen2.Left;

            // Screen reports pixels and SystemParameters reports WPF units, so their ratio is the
            // display scale; with a 1920-pixel working width and a 1280-unit screen width it is
            // 1.5. The larger of the width and height ratios is used.
            var ScaleFactor = Math.Max(Screen.PrimaryScreen.WorkingArea.Width / SystemParameters.PrimaryScreenWidth, Screen.PrimaryScreen.WorkingArea.Height / SystemParameters.PrimaryScreenHeight);
            // These scaled values replace the unscaled position set just above; at scale 1.5 a
            // left edge at 1920 pixels becomes 1280.
            this.Left = screen2.Left / ScaleFactor;
            this.Top = screen2.Top / ScaleFactor;

            // Width and height are divided by the scale too, so the window fills the monitor.
            this.Width = screen2.Width / ScaleFactor;
            this.Height = screen2.Height / ScaleFactor;

            // creacampi reads the canvas Width and Height, so they must be set before the calls
            // below.
            contenitore.Width = screen2.Width / ScaleFactor;
            contenitore.Height = screen2.Height / ScaleFactor;

            creacampi(0, 0, 0, 0);
            // The second grid is offset by half the canvas width, rounded by Convert.ToInt32 (1280
            // wide gives 640), so the two grids fill the left and right halves of the top half.
            creacampi(Convert.ToInt32(contenitore.Width / 2), 0, 0, 0);
            
        }
        private void creacampi(int sinistra, int alto, int destra, int basso)
        {
            // Only the left and top margins are nonzero in the current calls, and these position
            // the grid inside the canvas.
            var griglia = new System.Windows.Controls.DataGrid();
            // Each grid is a quarter of the canvas: half its width and half its height.
            griglia.Width = contenitore.Width / 2;
            griglia.Height = contenitore.Height / 2;
            griglia.Margin = new Thickness(sinistra, alto, destra, basso);
            // This is the only column bound to data; the "[Pett.]" path uses the row view's
            // indexer to read that column by name. FindResource throws if "ButtonEllipse" is
            // missing.
            griglia.Columns.Add(new System.Windows.Controls.DataGridTextColumn { Header = "Pett.", Width = new System.Windows.Controls.DataGridLength(30), FontSize = 48, Binding = new System.Windows.Data.Binding("[Pett.]") });
            griglia.Columns.Add(new System.Windows.Controls.DataGridTemplateColumn { Header = "Tiratore", Width = new System.Windows.Controls.DataGridLength(100), CellTemplate = this.FindResource("ButtonEllipse") as DataTemplate });

            // Adds 25 narrow columns with headers numbered 1 to 25, matching the numbered table
            // columns.
            for (int i = 0; i < 25; i++) griglia.Columns.Add(new System.Windows.Controls.DataGridTemplateColumn { Header = (i + 1).ToString().Trim(), Width = new System.Windows.Controls.DataGridLength(22), CellTemplate = this.FindResource("ButtonEllipse") as DataTemplate });

            griglia.Columns.Add(new System.Windows.Controls.DataGridTemplateColumn { Header = "Rou", Width = new System.Windows.Controls.DataGridLength(30), CellTemplate = this.FindResource("ButtonEllipse") as DataTemplate });
            griglia.Columns.Add(new System.Windows.Controls.DataGridTemplateColumn { Header = "Tot", Width = new System.Windows.Controls.DataGridLength(30), CellTemplate = this.FindResource("ButtonEllipse") as DataTemplate });

            //imposta la testata
            BrushConverter bc = new BrushConverter();
            Setter ds1 = new Setter(System.Windows.Controls.DataGrid.BackgroundProperty, bc.ConvertFromString("#00bcd4"));
            // The header row is 200 units tall, in a style that also sets the grid background
            // colour.
            Setter ds2 = new Setter(System.Windows.Controls.DataGrid.ColumnHeaderHeightProperty, 200.0);
            Style ss1 = new Style(typeof(System.Windows.Controls.DataGrid));
            ss1.Setters.Add(ds1);
            ss1.Setters.Add(ds2);
            griglia.Style = ss1;
            //! nome griglia
            griglia.Name = "griglia" + sinistra.ToString().Trim();

            //! datatable
            System.Data.DataTable rd = new System.Data.DataTable();
            rd.Columns.Add("Pett.");
            rd.Columns.Add("Tiratore");
            rd.Columns.Add("Categoria");
            for (int i = 0; i < 25; i++) rd.Columns.Add((i + 1).ToString().Trim());
            rd.Columns.Add("Rou");
            rd.Columns.Add("Tot");
            for (int i = 0; i < 6; i++)
            {
                var nr = rd.NewRow();
                for (int q = 0; q < rd.Columns.Count; q++)
                {
                    // Every column of every row holds the same placeholder text.
                    nr[q] = "A";
                }
                rd.Rows.Add(nr);
                // Each pass adds the row just made, so the grid lists the six rows.
                griglia.Items.Add(rd.DefaultView[i]);
            }
            // Every cell gets a CadetBlue background and red text, set through CellStyle rather
            // than through the grid's own style.
            Style stilecella = new Style(typeof(System.Windows.Controls.DataGridCell));
            stilecella.Setters.Add(new Setter(System.Windows.Controls.DataGrid.BackgroundProperty, System.Windows.Media.Brushes.CadetBlue));
            stilecella.Setters.Add(new Setter(System.Windows.Controls.DataGrid.ForegroundProperty, System.Windows.Media.Brushes.Red));
            griglia.CellStyle = stilecella;

            // The grid becomes visible only once it is added to the canvas, where its margin
            // places it.
            contenitore.Children.Add(griglia);
        }
    }
}
