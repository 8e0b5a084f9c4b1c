/*
 * Shows one image from a relative resource path above a Close button, sized to the image and
 * titled from the caller's title.
 */
using System;
using System.Windows;
using System.Windows.Media.Imaging;

namespace ThermoFAST.Views
{
    /// <summary>
    /// Interaction logic for MathInfoWindow.xaml
    /// </summary>
    public partial class MathInfoWindow : Window
    {
        private const string ApplicationName = "ThermoFAST";

        public MathInfoWindow(string imageResourcePath, string messageTitle)
        {
            InitializeComponent();

            this.Title = BuildTitle(messageTitle);

            if (!string.IsNullOrWhiteSpace(imageResourcePath))
            {
                try
                {
                    // Any failure to build the image collapses it, so the window still opens with
                    // only Close.
                    infoImage.Source = new BitmapImage(new Uri(imageResourcePath, UriKind.Relative));
                }
                catch
                {
                    infoImage.Visibility = Visibility.Collapsed;
                }
            }
            else
            {
                infoImage.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// E.g. "Hydrate" gives "ThermoFAST: Hydrate"; a null or blank title gives just
        /// "ThermoFAST".
        /// </summary>
        private static string BuildTitle(string messageTitle)
        {
            if (!string.IsNullOrWhiteSpace(messageTitle))
            {
                return ApplicationName + ": " + messageTitle;
            }

            return ApplicationName;
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes the window and makes ShowDialog return true.
            this.DialogResult = true;
        }
    }
}
