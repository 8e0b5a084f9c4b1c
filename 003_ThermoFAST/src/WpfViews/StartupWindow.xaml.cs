/*
 * Shows the version, credits and license link on startup. The main window is shown only after
 * Continue, and closing this window any other way closes the main window.
 */
using System;
using System.Windows;
using ThermoFAST;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;
namespace ThermoFAST.WpfViews {
	///<summary>
	///Window to display on startup and license disclaimer.
	///</summary>
	public partial class StartupWindow : Window {
		/// <summary>
		/// Set only by Continue; Window_Closed reads it to choose between focusing and closing the
		/// main window.
		/// </summary>
		private bool agree;
		public StartupWindow(TFCalculator controller) {
			Hide();
			InitializeComponent();
			DataContext = new {
				controller,
				leadDevelopers = Info.LeadDevelopers,
				contributors = Info.Contributors,
				versionWithDate = Info.VersionWithDate
			};
			Title = Info.DesktopTitleWithVersion;
		}
		///<summary>Closes disclaimer window and launches main window.</summary>
		private void ButtonContinue_Click(object sender, RoutedEventArgs e) {
			// Set before Close, because Closed is raised during Close and reads this flag.
			agree = true;
			Application.Current.MainWindow.Show();
			Close();
		}

		/// <summary>
		/// Handle unexpected but possible event where the window is closed via the system menu
		/// </summary>
		private void Window_Closed(object sender, EventArgs e) {
			if (agree)
				Application.Current.MainWindow?.Focus();
			else
				Application.Current.MainWindow?.Close();
		}

		private void Eula_Click(object sender, RoutedEventArgs e) {
			Documentation.ShowEula();
		}
		private void Acknowledgements_Click(object sender, RoutedEventArgs e) {
			var acknowledgements = new AcknowledgementsWindow();
			acknowledgements.ShowDialog();
		}

		private void HowToCite_Click(object sender, RoutedEventArgs e) {
			var howToCite = new HowToCiteWindow();
			howToCite.ShowDialog();
		}

		private void ContactInfo_Click(object sender, RoutedEventArgs e) {
			var contactUs = new ContactUsWindow();
			contactUs.ShowDialog();
		}
	}
}
