/*
 * Modal editor for a single Link. The window binds to its own Link property, which always holds a
 * new instance, and the caller reads the edited values from that property after the dialog has
 * closed with true.
 */
using Aufgaben.Model;
using Microsoft.Win32;
using System.IO;
using System.Windows;

namespace Aufgaben.View
{
    /// <summary>
    /// Logik für die Bearbeitungsansicht eines Links.
    /// </summary>
    public partial class EditLinkView : Window
    {
        public EditLinkView()
        {
            InitializeComponent();
            Link = new Link();
            // Set after the property: it raises no change notification for the bindings.
            DataContext = this;
        }
        public EditLinkView(Link link)
        {
            InitializeComponent();
            if (link == null)
            {
                throw new ArgumentNullException(nameof(link), "Der Link darf nicht null sein.");
            }
            // A new Link filled through UpdateFrom is edited instead of the passed object, so the
            // bindings change only the new instance.
            Link = new ();
            Link.UpdateFrom(link);
            DataContext = this;
            this.Title = "Link bearbeiten";
        }
        public Link Link { get; set; }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            // Setting DialogResult closes the modal window and makes ShowDialog return this value.
            DialogResult = false;
        }

        private void ButtonSave_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        private void ButtonSelectTarget_Click(object sender, RoutedEventArgs e)
        {
            // With DereferenceLinks off, picking a shortcut file yields the shortcut's own path
            // instead of the file it points to.
            OpenFileDialog dialog = new OpenFileDialog
            {
                Title = "Linkziel auswählen",
                Filter = "Alle Dateien (*.*)|*.*",
                DereferenceLinks = false
            };

            if (dialog.ShowDialog() == true && Link != null)
            {
                Link.LinkTarget = dialog.FileName;
                // The name is filled only when it is blank and the path exists. For example,
                // picking report.pdf with an empty name sets it to report.pdf, while a name
                // already entered is kept.
                if (string.IsNullOrWhiteSpace(Link.DisplayName) && File.Exists(dialog.FileName))
                {
                    Link.DisplayName = Path.GetFileName(dialog.FileName);
                }
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            TextBoxLinkTitel.Focus();
        }
    }
}
