namespace Aufgaben.Base
{
    public static class EnumerableExtensions
    {
        /// <summary>True when the sequence holds no element.</summary>
        public static bool IsEmpty<T>(this IEnumerable<T> source) => !source.Any();
    }
}
