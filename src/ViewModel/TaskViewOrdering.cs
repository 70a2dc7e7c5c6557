/*
 * Builds the sort and group descriptions for a WPF collection view of tasks from a grouping mode
 * and a sort order. BuildSortDescriptions puts the grouping key first, so items are ordered group
 * by group, and then appends the keys of the chosen sort order. BuildGroupDescription returns the
 * matching grouping, with converters that map DueDate, Priority and Tags values to group keys.
 * Property names are plain strings, so they must match the property names of the bound items.
 */
using System.ComponentModel;
using System.Collections.Generic;
using System.Windows.Data;
using Aufgaben.Converters;
using Aufgaben.Model;


namespace Aufgaben.ViewModel
{
    public static class TaskViewOrdering
    {
        public static IReadOnlyList<SortDescription> BuildSortDescriptions(TaskGrouping grouping, TaskSortOrder sortOrder)
        {
            var sorts = new List<SortDescription>();

            // Tags grouping and any unlisted value add no leading key, so the items follow the
            // sort order alone.
            switch (grouping)
            {
                case TaskGrouping.DueDate:
                    sorts.Add(new SortDescription("DueDateGroupRank", ListSortDirection.Ascending));
                    break;

                case TaskGrouping.Priority:
                    sorts.Add(new SortDescription("PriorityGroupRank", ListSortDirection.Ascending));
                    break;

                case TaskGrouping.Status:
                    sorts.Add(new SortDescription("Status", ListSortDirection.Ascending));
                    break;
            }

            // For example, Priority grouping with DueDateThenPriority yields PriorityGroupRank
            // ascending, then DueDate ascending, then Priority descending. A sort order not listed
            // here adds no keys.
            switch (sortOrder)
            {
                case TaskSortOrder.DueDateThenPriority:
                    sorts.Add(new SortDescription("DueDate", ListSortDirection.Ascending));
                    sorts.Add(new SortDescription("Priority", ListSortDirection.Descending));
                    break;

                case TaskSortOrder.PriorityThenDueDate:
                    sorts.Add(new SortDescription("Priority", ListSortDirection.Descending));
                    sorts.Add(new SortDescription("DueDate", ListSortDirection.Ascending));
                    break;

                case TaskSortOrder.TitleAlphabetically:
                    sorts.Add(new SortDescription("Title", ListSortDirection.Ascending));
                    break;

                case TaskSortOrder.CreatedDateNewest:
                    sorts.Add(new SortDescription("CreatedDate", ListSortDirection.Descending));
                    break;
            }

            return sorts;
        }

        public static GroupDescription? BuildGroupDescription(TaskGrouping grouping)
        {
            // Returns null for any value not listed here. Status groups on the raw value without a
            // converter.
            return grouping switch
            {
                TaskGrouping.DueDate => new PropertyGroupDescription("DueDate", new DueDateGroupingConverter()),
                TaskGrouping.Priority => new PropertyGroupDescription("Priority", new PriorityGroupingConverter()),
                TaskGrouping.Status => new PropertyGroupDescription("Status"),
                TaskGrouping.Tags => new PropertyGroupDescription("Tags", new TagGroupingConverter()),
                _ => null
            };
        }
    }
}
