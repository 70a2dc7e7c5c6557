using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Aufgaben.ViewModel;

namespace Aufgaben.View
{
    public partial class ReminderView : Window
    {
        /// <summary>
        /// Distance in device-independent units between the window's bottom edge and the bottom of
        /// the work area.
        /// </summary>
        private const double WindowBottomGap = 10;

        // DispatcherTimer runs on the UI thread, no Dispatcher.Invoke needed
        private System.Windows.Threading.DispatcherTimer _moveWindowTimer = new();

        /// <summary>
        /// Melder für die zurückgestellten Aufgaben
        /// </summary>
        /// <param name="dueReminders">Alle Aufträge, deren Erinnerung über die Zurückstellzeit hinaus gehen</param>
        /// <param name="settings">Die Einstellungen</param>
        /// <param name="allTasks">Optional — full task collection. Forwarded to ReminderViewModel.</param>
        /// <param name="setDoneWithFollowUps">Optional — callback to mark a task done together with its
        /// follow-up chain. Forwarded to ReminderViewModel.</param>
        /// <param name="addFollowUp">Optional — callback to add a follow-up task. Forwarded to ReminderViewModel.</param>
        /// <param name="removeFollowUp">Optional — callback to remove a follow-up task.
        /// Forwarded to ReminderViewModel.</param>
        public ReminderView(
            System.Collections.ObjectModel.ObservableCollection<Model.TaskItem> dueReminders,
            Model.Settings settings,
            System.Collections.ObjectModel.ObservableCollection<Model.TaskItem>? allTasks = null,
            Action<Model.TaskItem>? setDoneWithFollowUps = null,
            Action<Model.TaskItem>? addFollowUp = null,
            Action<Model.TaskItem>? removeFollowUp = null)
        {
            InitializeComponent();
            DataContext = new ReminderViewModel(settings, dueReminders, allTasks, setDoneWithFollowUps, addFollowUp, removeFollowUp);
            Settings = settings;
            // The bounce timer would keep the closed window alive and moving.
            Closed += (_, _) => _moveWindowTimer.Stop();
        }

        public Model.Settings Settings { get; set; }

        /// <summary>
        /// Initialisiert den Timer, der das Fenster in regelmäßigen Intervallen wackelt, solange es nicht aktiv ist. Das soll die Erinnerung auffälliger machen, wenn die Erinnerung im Hintergrund aufpoppt.
        /// </summary>
        private void InitializeMoveWindowTimer()
        {
            // Only an explicit false disables bouncing; a null Settings still starts the timer.
            if (Settings?.ReminderBounceEnabled == false)
            {
                return;
            }
            // The interval is at least one minute, and 5 when settings are missing. For example, 0
            // becomes 1 minute.
            int intervalMinutes = Math.Max(1, Settings?.ReminderBounceIntervalMinutes ?? 5);

            _moveWindowTimer.Interval = TimeSpan.FromMinutes(intervalMinutes);
            _moveWindowTimer.Tick += MoveWindowTimer_Tick;
            _moveWindowTimer.Start();
        }

        /// <summary>
        /// Animiert das Fenster in einer Bounce-Bewegung nach oben und zurück. Die Bewegung
        /// ist auf 40% der Höhe der Arbeitsfläche begrenzt.
        /// </summary>
        private void MoveWindowAnimated()
        {
            // Resets Top first, so each bounce starts from the docked position.
            double restingTop = GetRestingTop();
            Top = restingTop;

            var workingArea = SystemParameters.WorkArea;
            var maxMonitorMiddleHalfHeight = workingArea.Height * 0.4;
            var maxAllowedOffset = Math.Max(0, restingTop - workingArea.Top);
            // The rise is the smaller of 40% of the work area height and the distance to its top,
            // so the window never goes above the work area. Example: work area 1040 high at top 0
            // with resting top 800 gives min(416, 800) = 416.
            double offset = Math.Min(maxMonitorMiddleHalfHeight, maxAllowedOffset);
            // Below one unit there is no room to move, for example when the window fills the work
            // area.
            if (offset < 1)
            {
                return;
            }
            // Drops any running Top animation, because an active animation overrides the local Top
            // value.
            BeginAnimation(Window.TopProperty, null);

            var moveUpAnimation = new System.Windows.Media.Animation.DoubleAnimation
            {
                From = restingTop,
                To = restingTop - offset,
                Duration = TimeSpan.FromMilliseconds(600),
                EasingFunction = new System.Windows.Media.Animation.QuadraticEase
                {
                    EasingMode = System.Windows.Media.Animation.EasingMode.EaseOut
                },
                FillBehavior = System.Windows.Media.Animation.FillBehavior.Stop
            };

            var moveDownAnimation = new System.Windows.Media.Animation.DoubleAnimation
            {
                From = restingTop - offset,
                To = restingTop,
                Duration = TimeSpan.FromMilliseconds(600),
                EasingFunction = new System.Windows.Media.Animation.BounceEase
                {
                    EasingMode = System.Windows.Media.Animation.EasingMode.EaseOut,
                    Bounces = 3,
                    Bounciness = 2.2
                },
                FillBehavior = System.Windows.Media.Animation.FillBehavior.Stop
            };

            // Both animations use FillBehavior.Stop and fall back to the local value when they
            // end. Top is therefore set to the peak before the fall starts, so it does not jump
            // back for a frame.
            moveUpAnimation.Completed += (s, e) =>
            {
                Top = restingTop - offset;
                BeginAnimation(Window.TopProperty, moveDownAnimation);
            };

            moveDownAnimation.Completed += (s, e) =>
            {
                // Recomputes the resting position in case the height changed during the bounce.
                BeginAnimation(Window.TopProperty, null);
                Top = GetRestingTop();
            };

            BeginAnimation(Window.TopProperty, moveUpAnimation);
        }

        /// <summary>
        /// Methode, die vom Timer aufgerufen wird, um das Fenster zu wackeln
        /// </summary>
        private void MoveWindowTimer_Tick(object sender, EventArgs e)
        {
            // Every tick re-docks the window first, so a moved or resized window returns to the
            // bottom right.
            SetWindowPosition();

            // Wenn das Fenster im Hintergrund hängt, wird es bewegt.
            if (!IsActive)
            {
                // Stopping and restarting makes the next interval count from this bounce.
                _moveWindowTimer.Stop();
                MoveWindowAnimated();
                _moveWindowTimer.Start();
            }
        }

        /// <summary>
        /// Wählt den Eintrag aus, wenn in ein Steuerelement innerhalb des Eintrags geklickt wird,
        /// damit sich die Aktion auf diesen Eintrag bezieht. Mit gedrückter Steuerungstaste wird
        /// die Auswahl des Eintrags umgeschaltet, ohne Zusatztaste wird nur dieser Eintrag ausgewählt.
        /// </summary>
        private void ListViewItem_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (sender is not ListViewItem item)
            {
                return;
            }

            var originalSource = e.OriginalSource as DependencyObject;
            // Clicks outside interactive controls are left to the ListView's own selection
            // handling.
            if (!IsInsideInteractiveControl(originalSource, item))
            {
                return;
            }

            // Modifiers are compared exactly, so Shift or Ctrl+Shift match neither branch and
            // leave selection unchanged here.
            if (Keyboard.Modifiers == ModifierKeys.Control)
            {
                item.IsSelected = !item.IsSelected;
            }
            else if (Keyboard.Modifiers == ModifierKeys.None)
            {
                if (ItemsControl.ItemsControlFromItemContainer(item) is ListView listView)
                {
                    listView.SelectedItems.Clear();
                }
                item.IsSelected = true;
            }
        }

        /// <summary>
        /// Prüft, ob der Ereignisursprung in einem anklickbaren Steuerelement innerhalb des Eintrags liegt.
        /// </summary>
        private static bool IsInsideInteractiveControl(DependencyObject? source, DependencyObject boundary)
        {
            DependencyObject? current = source;
            // The walk stops at the entry, so controls outside it are never counted.
            while (current != null && current != boundary)
            {
                if (current is System.Windows.Controls.Primitives.ButtonBase ||
                    current is ComboBox ||
                    current is TextBox ||
                    current is Slider)
                {
                    return true;
                }
                current = VisualTreeHelper.GetParent(current);
            }
            return false;
        }

        /// <summary>
        /// Hält die Auswahl synchron, wenn der Tastaturfokus in ein Element wechselt.
        /// </summary>
        private void ListViewItem_PreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (sender is ListViewItem listViewItem)
            {
                listViewItem.IsSelected = true;
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            SetWindowPosition();

            // Missing settings default to animating here, as for the initial bounce below.
            if (Settings?.ReminderColorAnimationEnabled ?? true)
            {
                // Color animation on RedBorder
                if (TryFindResource("BorderColorAnimation") is System.Windows.Media.Animation.Storyboard borderColorStoryboard)
                {
                    borderColorStoryboard.Begin(RedBorder, true);
                }
            }

            if (Settings?.ReminderBounceEnabled ?? true)
            {
                // The first bounce runs whether or not the window is active; later ticks bounce
                // only while it is inactive.
                MoveWindowAnimated();
            }

            InitializeMoveWindowTimer();
        }

        protected override void OnStateChanged(EventArgs e)
        {
            base.OnStateChanged(e);
            // Minimizing is undone at once so the reminder stays on screen.
            if (WindowState == WindowState.Minimized)
                WindowState = WindowState.Normal;
        }

        /// <summary>
        /// Setzt das Fenster bei einer Größenänderung wieder unten an den Rand der Arbeitsfläche.
        /// </summary>
        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // A new size changes ActualHeight and so the resting position. The animation is
            // cleared so it cannot override the new Top.
            BeginAnimation(Window.TopProperty, null);
            Top = GetRestingTop();
        }

        /// <summary>
        /// Berechnet die Y-Koordinate, an der das Fenster unten an der Taskleiste abschließt.
        /// </summary>
        private double GetRestingTop()
        {
            // Keeps the bottom edge WindowBottomGap above the work area bottom. Example: bottom
            // 1040 and height 300 give 1040 − 300 − 10 = 730.
            return SystemParameters.WorkArea.Bottom - ActualHeight - WindowBottomGap;
        }

        /// <summary>
        /// Fenster an den unteren rechten Rand des Monitors setzen. Maximale Listenhöhe 60% des Monitors.
        /// </summary>
        public void SetWindowPosition()
        {
            var monitor = SystemParameters.WorkArea;

            // Caps the list at 60% of the work area height, for example 624 for a height of 1040.
            ListViewTasksWithReminder.MaxHeight = monitor.Height * 0.6;

            // Force layout update to reflect new MaxHeight
            UpdateLayout();

            // Clears the Top animation so the value set below takes effect.
            BeginAnimation(Window.TopProperty, null);

            // The right edge sits flush with the work area; there is no horizontal gap.
            Left = monitor.Right - ActualWidth;
            Top = GetRestingTop();
        }
    }
}
