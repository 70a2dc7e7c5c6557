/*
 * Shows a window that lists every tag with its usage count and color and lets the user recolor,
 * rename, merge or delete the selected tag. The window holds no tag data of its own: the five
 * constructor delegates read counts and colors and carry out every change, and after each change
 * RefreshTagList reloads the list through them. The selected tag name lives in _selectedTag, which
 * SelectionChanged sets and ClearSelection resets, and the operation panel, the merge choices and
 * the swatch marks follow it. The palette buttons are built once, before the first refresh, and
 * are only restyled afterwards.
 */
using Aufgaben.Classes;
using Aufgaben.Converters;
using PsWpfMessageDialog.Model;
using PsWpfMessageDialog.View;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Aufgaben.View;

/// <summary>Modal view listing all tags with their usage counts and letting the user
/// recolor, rename, merge or delete a tag across every task.</summary>
public partial class TagManagerView : Window
{
    /// <summary>
    /// Queried again on every refresh, so the list reflects changes made through the other
    /// delegates.
    /// </summary>
    private readonly Func<IEnumerable<(string Tag, int Count)>> _getTagsWithCount;
    /// <summary>
    /// Serves both rename and merge, because a merge renames the selected tag to an existing target
    /// name.
    /// </summary>
    private readonly Action<string, string> _renameTag;
    private readonly Action<string> _deleteTag;
    /// <summary>
    /// A null result leaves every swatch unmarked and disables the reset button.
    /// </summary>
    private readonly Func<string, string> _getTagColor;
    private readonly Action<string, string> _setTagColor;
    /// <summary>
    /// Name of the selected tag, or null when no row is selected; the operation handlers act on it.
    /// </summary>
    private string? _selectedTag;

    public TagManagerView(Func<IEnumerable<(string Tag, int Count)>> getTagsWithCount,
                          Action<string, string> renameTag,
                          Action<string> deleteTag,
                          Func<string, string> getTagColor,
                          Action<string, string> setTagColor)
    {
        _getTagsWithCount = getTagsWithCount;
        _renameTag = renameTag;
        _deleteTag = deleteTag;
        _getTagColor = getTagColor;
        _setTagColor = setTagColor;

        // Must run before the next two calls, which use named elements and the swatch template
        // resource.
        InitializeComponent();
        BuildColorPalette();
        RefreshTagList();
    }

    private void RefreshTagList()
    {
        // Materialized once, so the list and the merge box are filled from the same snapshot.
        var tags = _getTagsWithCount().ToList();
        // Replacing ItemsSource clears the selection and with it _selectedTag, so it is kept here.
        var selectedTag = _selectedTag;
        ListViewTags.ItemsSource = tags
            .Select(t => new TagEntry(t.Tag, t.Count, TagBrushes.FromHex(_getTagColor(t.Tag))))
            .ToList();

        // Keep the current selection, if the tag still exists.
        if (selectedTag != null)
        {
            // The rows are new objects, so the old selection is found again by name, ignoring
            // case. Setting SelectedItem raises SelectionChanged, which restores _selectedTag and
            // the dependent controls.
            var stillExists = ((IEnumerable<TagEntry>)ListViewTags.ItemsSource)
                .FirstOrDefault(x => x.Tag.Equals(selectedTag, StringComparison.OrdinalIgnoreCase));
            if (stillExists != null)
                ListViewTags.SelectedItem = stillExists;
            else
                ClearSelection();
        }

        // Passes the snapshot so the tags are not queried a second time.
        UpdateMergeComboBox(tags);
    }

    private void UpdateMergeComboBox(IEnumerable<(string Tag, int Count)>? tags = null)
    {
        // SelectionChanged passes no snapshot, so in that case the delegate is queried again here.
        tags ??= _getTagsWithCount();
        var merge = tags
            .Where(t => !t.Tag.Equals(_selectedTag, StringComparison.OrdinalIgnoreCase))
            .Select(t => t.Tag)
            .ToList();
        ComboBoxMergeTarget.ItemsSource = merge;
        // Preselects the first target; with an empty list SelectedItem stays null and a merge does
        // nothing.
        if (ComboBoxMergeTarget.Items.Count > 0)
            ComboBoxMergeTarget.SelectedIndex = 0;
    }

    // ── Events ────────────────────────────────────────────────────────────

    private void ListViewTags_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (ListViewTags.SelectedItem is not TagEntry entry)
        {
            // Also reached when replacing ItemsSource drops the selection.
            ClearSelection();
            return;
        }

        _selectedTag = entry.Tag;
        TextSelectedTag.Text = $"Ausgewählter Tag: „{_selectedTag}“";
        // Prefills the rename box with the current name.
        TextBoxNewName.Text = _selectedTag;
        PanelOperations.IsEnabled = true;
        UpdateMergeComboBox();
        UpdateColorSelection();
    }

    private void BuildColorPalette()
    {
        var template = (ControlTemplate)FindResource("ColorSwatchTemplate");
        foreach (var (hex, name) in TagColorService.Palette)
        {
            var swatch = new Button
            {
                Template = template,
                Width = 28,
                Height = 28,
                Margin = new Thickness(0, 0, 6, 6),
                Background = TagBrushes.FromHex(hex),
                BorderBrush = Brushes.Transparent,
                BorderThickness = new Thickness(1),
                Cursor = Cursors.Hand,
                ToolTip = name,
                Tag = hex
            };
            swatch.Click += ColorSwatch_Click;
            PanelTagColors.Children.Add(swatch);
        }
    }

    private void UpdateColorSelection()
    {
        // Null when no tag is selected or the selected tag has no color.
        string? current = _selectedTag == null ? null : _getTagColor(_selectedTag);
        foreach (var swatch in PanelTagColors.Children.OfType<Button>())
        {
            var hex = swatch.Tag as string ?? string.Empty;
            // Swatches without a string hex compare as empty and stay unmarked.
            var isSelected = current != null && hex.Equals(current, StringComparison.OrdinalIgnoreCase);
            swatch.BorderBrush = isSelected ? SystemColors.ControlTextBrush : Brushes.Transparent;
            swatch.BorderThickness = new Thickness(isSelected ? 2 : 1);
            swatch.Content = isSelected
                ? new TextBlock
                {
                    Text = "\uE73E",
                    FontFamily = new FontFamily("Segoe Fluent Icons"),
                    FontSize = 12,
                    Foreground = TagBrushes.FromHex(TagColorService.GetForegroundColor(hex))
                }
                : null;
        }

        ButtonResetColor.IsEnabled = current != null;
    }

    private void ColorSwatch_Click(object sender, RoutedEventArgs e)
    {
        if (_selectedTag == null || sender is not Button { Tag: string hex })
            return;

        _setTagColor(_selectedTag, hex);
        // The refresh repaints the row brushes, and the swatches are then re-marked from the newly
        // stored color.
        RefreshTagList();
        UpdateColorSelection();
    }

    private void ButtonResetColor_Click(object sender, RoutedEventArgs e)
    {
        if (_selectedTag == null)
            return;

        // Passes null as the color.
        _setTagColor(_selectedTag, null!);
        RefreshTagList();
        UpdateColorSelection();
    }

    private void ClearSelection()
    {
        // Leaves the rename box and the swatch marks unchanged.
        _selectedTag = null;
        PanelOperations.IsEnabled = false;
        TextSelectedTag.Text = string.Empty;
    }

    private void ButtonRename_Click(object sender, RoutedEventArgs e)
    {
        var newName = TextBoxNewName.Text.Trim();
        // Blank input and names equal to the current name ignoring case are ignored, so a change
        // of case alone is never sent.
        if (string.IsNullOrWhiteSpace(newName) ||
            newName.Equals(_selectedTag, StringComparison.OrdinalIgnoreCase))
            return;

        var oldName = _selectedTag!;
        _renameTag(oldName, newName);
        // Set before the refresh so the renamed row is selected again.
        _selectedTag = newName;
        RefreshTagList();
    }

    private void TextBoxNewName_KeyDown(object sender, KeyEventArgs e)
    {
        // Enter in the name box triggers the same rename as the button.
        if (e.Key == Key.Enter)
            ButtonRename_Click(sender, new RoutedEventArgs());
    }

    private void ButtonMerge_Click(object sender, RoutedEventArgs e)
    {
        if (ComboBoxMergeTarget.SelectedItem is not string target)
            return;

        var msg = $"Den Tag „{_selectedTag}“ in „{target}“ zusammenführen?\n\n" +
                  $"Der Tag „{_selectedTag}“ wird anschließend aus allen Aufgaben entfernt.";
        var result = WpfMessageDialog.Show(
                this,
                "Bestätigung",
                "Tags zusammenführen",
                msg,
                MessageDialogType.Question,
                MessageDialogButtons.YesNo,
                null,
                null,
                null,
                "Details",
                null);

        if (result == MessageDialogResult.Yes)
        {
            // A merge is a rename onto a name that already exists.
            _renameTag(_selectedTag!, target);
            // Cleared before the refresh, so no row is reselected and the panel stays disabled.
            _selectedTag = null;
            RefreshTagList();
        }
    }

    private void ButtonDelete_Click(object sender, RoutedEventArgs e)
    {
        var msg = $"Den Tag „{_selectedTag}“ aus allen Aufgaben entfernen?";
        var result = WpfMessageDialog.Show(
                this,
                "Bestätigung",
                "Tag löschen",
                msg,
                MessageDialogType.Question,
                MessageDialogButtons.YesNo,
                null,
                null,
                null,
                "Details",
                null);

        if (result == MessageDialogResult.Yes)
        {
            _deleteTag(_selectedTag!);
            // Cleared for the same reason as after a merge.
            _selectedTag = null;
            RefreshTagList();
        }
    }

    private void ButtonClose_Click(object sender, RoutedEventArgs e) => Close();

    // One row in the manager list — a tag with its usage count and its
    // display color, so the list shows at a glance which tag has which color.
    private record TagEntry(string Tag, int Count, Brush Color);
}
