/*
 * Hosts the settings window, whose data context is expected to be a SettingsViewModel.
 * SetRepository stores the repositories locally and passes them, along with the update service, to
 * that view model. If the data context has some other type, both TasksImported and the forwarding
 * do nothing.
 */
using System.Windows;
using System.Windows.Controls;
using Aufgaben.ViewModel;
using PsCustomControls;

namespace Aufgaben.View
{
    public partial class SettingsView : Window
    {
        private Model.ISettingsRepository? _repository;
        private Model.Settings? _settings;

        public SettingsView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Gibt an, ob im aktuellen Ablauf Aufgaben importiert wurden.
        /// </summary>
        public bool TasksImported
        {
            get
            {
                if (DataContext is SettingsViewModel viewModel)
                {
                    return viewModel.TasksImported;
                }

                return false;
            }
        }

        public void SetRepository(Model.ISettingsRepository settingsRepository, Model.Settings settings, Model.ITaskRepository taskRepository, Classes.UpdateService? updateService)
        {
            _repository = settingsRepository;
            _settings = settings;
            if (DataContext is SettingsViewModel viewModel)
            {
                // Settings goes in by ref, so the view model may replace the local variable, but
                // _settings keeps the object assigned just above.
                viewModel.SetRepository(settingsRepository, taskRepository, ref settings);
                viewModel.SetUpdateService(updateService);
            }
        }
    }
}
