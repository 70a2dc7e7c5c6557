/*
 * Turns tags into frozen brushes. The color comes from the current TagColorService, or its default
 * when there is none. Foreground derives a contrasting text color from that color, and FromHex
 * hands out one shared brush per color string.
 */
using Aufgaben.Classes;
using System.Collections.Generic;
using System.Windows.Media;

namespace Aufgaben.Converters
{
    // Helper for tag colors. Colors are cached because the task list creates many tag markups.
    public static class TagBrushes
    {
        private static readonly Dictionary<string, SolidColorBrush> _cache = new Dictionary<string, SolidColorBrush>();
        private static readonly object _lock = new object();

        public static SolidColorBrush Background(string? tag)
        {
            string hex = TagColorService.Current?.GetEffectiveColor(tag) ?? TagColorService.DefaultColor;
            return FromHex(hex);
        }

        public static SolidColorBrush Foreground(string? tag)
        {
            string hex = TagColorService.Current?.GetEffectiveColor(tag) ?? TagColorService.DefaultColor;
            return FromHex(TagColorService.GetForegroundColor(hex));
        }

        public static SolidColorBrush FromHex(string? hex)
        {
            // Null or invalid input falls back to the default color, so ColorConverter only
            // receives strings that passed IsValidColor.
            string normalized = TagColorService.IsValidColor(hex) ? hex! : TagColorService.DefaultColor;

            // The lock makes the lookup and the insert one step on the shared Dictionary. The key
            // is the string exactly as given, so differently cased spellings of one color get
            // separate entries.
            lock (_lock)
            {
                if (_cache.TryGetValue(normalized, out SolidColorBrush? cached))
                {
                    return cached;
                }

                SolidColorBrush brush = new SolidColorBrush((Color)ColorConverter.ConvertFromString(normalized));
                // Freezing makes the brush unmodifiable, which lets one instance be shared by
                // every tag with that color.
                brush.Freeze();
                _cache[normalized] = brush;
                return brush;
            }
        }
    }
}
