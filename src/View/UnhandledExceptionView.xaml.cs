/*
 * Shows an unhandled exception in a WPF window whose view model is built from the exception and an
 * installation id from InstallationIdHelper.GetOrCreate. The buttons shut down the whole
 * application, close only this window, or ask the view model to send a report. A link opens a
 * local HTML privacy policy, which sits in the Assets folder beside the executable. A missing file
 * or a failure is shown in a message box rather than thrown.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;

using Aufgaben.Classes;
using Aufgaben.ViewModel;

namespace Aufgaben.View
{
   public partial class UnhandledExceptionView : Window
   {
      /// <summary>
      /// Leaves DataContext unset, so the send button does nothing for windows created this way.
      /// </summary>
      public UnhandledExceptionView()
      {
         InitializeComponent();
      }

      public UnhandledExceptionView(Exception exception)
      {
         InitializeComponent();

         DataContext = new UnhandledExceptionViewModel(exception, InstallationIdHelper.GetOrCreate());
      }

      private void CloseApplicationButton_Click(object sender, RoutedEventArgs e)
      {
         Application.Current.Shutdown();
      }

      private void CloseMessageButton_Click(object sender, RoutedEventArgs e)
      {
         Close();
      }

      private async void SendButton_Click(object sender, RoutedEventArgs e)
      {
         // The type check turns sending into a no-op when no view model was attached.
         if (DataContext is UnhandledExceptionViewModel viewModel)
         {
            await viewModel.SendReportAsync();
         }
      }

      private void PrivacyPolicyLink_Click(object sender, RoutedEventArgs e)
      {
         OpenPrivacyPolicy();
      }

      private static void OpenPrivacyPolicy()
      {
         try
         {
            string htmlPath = Path.Combine(
               AppDomain.CurrentDomain.BaseDirectory,
               "Assets",
               "Datenschutzerklaerung-Fehlerberichte.html");

            if (!File.Exists(htmlPath))
            {
               MessageBox.Show(
                  "Die Datenschutzerklärung wurde nicht gefunden.\n\n" +
                  $"Erwarteter Pfad:\n{htmlPath}",
                  "Datei nicht gefunden",
                  MessageBoxButton.OK,
                  MessageBoxImage.Warning);
               return;
            }

            // UseShellExecute lets the system's default handler open the HTML file instead of
            // running it as a program.
            Process.Start(new ProcessStartInfo
            {
               FileName = htmlPath,
               UseShellExecute = true
            });
         }
         catch (Exception ex)
         {
            MessageBox.Show(
               $"Die Datenschutzerklärung konnte nicht geöffnet werden:\n{ex.Message}",
               "Fehler",
               MessageBoxButton.OK,
               MessageBoxImage.Error);
         }
      }
   }
}
