/*
 * Shows a license string split into its first three characters and two following two-character
 * parts, so it needs at least seven characters; the second button shuts the application down.
 */
using System.Windows;
using System.Windows.Controls;


namespace VisualCampi
{
    /// <summary>
    /// Logica di interazione per Licenza.xaml
    /// </summary>
    public partial class Licenza : Window
    {

        public Licenza(string Licenza)
        {
            InitializeComponent();
            id1.Text = (Licenza).Substring(0, 3);
            id2.Text = Licenza.Substring(3, 2);
            id3.Text = Licenza.Substring(5, 2);
        }
        private void Button_Click(object sender, RoutedEventArgs e)
        {
   
        }

 

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            App.Current.Shutdown();
        }

    }
}
