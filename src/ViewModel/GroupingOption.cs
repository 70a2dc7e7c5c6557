/*
 * Pairs a grouping value with the text shown for it.
 */
using Aufgaben.Model;

namespace Aufgaben.ViewModel
{
   public record GroupingOption(TaskGrouping Value, string Display);
}
