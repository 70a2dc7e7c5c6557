using System.Collections;
using System.Windows;
using System.Windows.Controls;

namespace Aufgaben.Helpers
{
    // "Attached property" helper that binds a ListView's (read-only) SelectedItems
    // collection to a writable IList in the view model. WPF doesn't allow direct
    // two-way binding on SelectedItems, so the behavior mirrors the selection into
    // a regular list the view model can read.
    //
    // Usage:
    //   <ListView helpers:ListViewSelectedItemsBehavior.SelectedItems="{Binding SelectedItems}">
    //
    // The source must be an IList (e.g. ObservableCollection<T>). It is cleared
    // and refilled on every selection change.
    public static class ListViewSelectedItemsBehavior
    {
        public static readonly DependencyProperty SelectedItemsProperty =
            DependencyProperty.RegisterAttached(
                "SelectedItems",
                typeof(IList),
                typeof(ListViewSelectedItemsBehavior),
                new PropertyMetadata(null, OnSelectedItemsChanged));

        public static IList? GetSelectedItems(DependencyObject element)
        {
            return (IList?)element.GetValue(SelectedItemsProperty);
        }

        public static void SetSelectedItems(DependencyObject element, IList? value)
        {
            element.SetValue(SelectedItemsProperty, value);
        }

        private static void OnSelectedItemsChanged(
            DependencyObject d,
            DependencyPropertyChangedEventArgs e)
        {
            // On anything other than a ListView the value is stored but has no effect.
            if (d is not ListView listView)
            {
                return;
            }

            // Removing before adding keeps exactly one handler per ListView when the bound list is
            // replaced. Without it, each rebinding would add another handler and sync the list
            // repeatedly.
            listView.SelectionChanged -= ListView_SelectionChanged;
            listView.SelectionChanged += ListView_SelectionChanged;
        }

        private static void ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is ListView listView)
            {
                SyncSourceFromSelection(listView);
            }
        }

        private static void SyncSourceFromSelection(ListView listView)
        {
            // The list is filled only on a selection change, not when it is first bound. A null
            // list is skipped.
            IList? source = GetSelectedItems(listView);
            if (source == null)
            {
                return;
            }

            // The list is rebuilt completely each time, so items the view model added itself are
            // dropped on the next selection change.
            source.Clear();
            foreach (object? item in listView.SelectedItems)
            {
                source.Add(item);
            }
        }
    }
}
