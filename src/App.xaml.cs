using System.Windows;
using System.Windows.Threading;
using Aufgaben.View;

namespace Aufgaben;

/// <summary>
/// Startet MainWindow (StartupUri). Ein unbehandelter Fehler auf dem UI-Thread geht an
/// UnhandledExceptionView: der Benutzer kann einen Fehlerbericht senden und dann weiterarbeiten
/// oder die Anwendung beenden.
/// </summary>
public partial class App : Application
{
    private void Application_DispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
    {
        e.Handled = true;
        var view = new UnhandledExceptionView(e.Exception);
        if (MainWindow is { IsVisible: true } owner) view.Owner = owner;
        view.ShowDialog();
    }
}
