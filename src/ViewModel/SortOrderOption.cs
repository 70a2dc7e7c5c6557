using System.Windows.Threading;
using Aufgaben.Model;

namespace Aufgaben.ViewModel;

/// <summary>
/// Defines a single entry in the sort order ComboBox.
/// </summary>
public record SortOrderOption(TaskSortOrder Value, string Display);
