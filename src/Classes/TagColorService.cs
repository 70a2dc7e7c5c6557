using System;
using System.Collections.Generic;
using System.Linq;
using Aufgaben.Model;

namespace Aufgaben.Classes
{
    /// <summary>
    /// Mapping between tags and their display color. Persisted in
    /// Settings.TagColors as a list; kept in memory as a dictionary for O(1)
    /// lookup. Every successful mutation writes the entire dictionary back into
    /// the Settings list.
    /// </summary>
    public class TagColorService
    {
        /// <summary>
        /// Fallback color for tags without a user-defined color.
        /// </summary>
        public const string DefaultColor = "#4A90D9";

        /// <summary>Foreground for bright backgrounds.</summary>
        public const string DarkForeground = "#1A1A1A";

        /// <summary>Foreground for dark/saturated backgrounds.</summary>
        public const string LightForeground = "#FFFFFF";

        /// <summary>
        /// Threshold for the brightness-YIQ rule (0-255), RGB order. Pure
        /// white has brightness 255 → dark foreground; pure red is 76 and
        /// pure blue is 29, both below the threshold → light foreground.
        /// </summary>
        public const double ForegroundBrightnessThreshold = 150;

        /// <summary>
        /// Process-wide instance; it is null until something assigns it.
        /// </summary>
        public static TagColorService Current { get; set; }

        private readonly Settings _settings;
        /// <summary>
        /// Tags are compared case-insensitively, so "Work" and "work" share one color, and the
        /// first casing stored is the key that gets persisted.
        /// </summary>
        private readonly Dictionary<string, string> _colors = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public TagColorService(Settings settings)
        {
            _settings = settings ?? throw new ArgumentNullException(nameof(settings));
            // Entries with blank tags or colors that cannot be parsed are skipped. A later
            // duplicate tag, matched ignoring case, overwrites an earlier one. Settings are not
            // rewritten here, so skipped entries stay in the list until the next mutation.
            foreach (TagColor entry in _settings.TagColors ?? new List<TagColor>())
            {
                if (string.IsNullOrWhiteSpace(entry?.Tag)) continue;
                if (!IsValidColor(entry.Color)) continue;
                _colors[entry.Tag.Trim()] = entry.Color.Trim();
            }
        }

        /// <summary>Raw user color for the tag, or null if no color was set.</summary>
        public string GetColor(string tag)
        {
            if (string.IsNullOrWhiteSpace(tag)) return null;
            return _colors.TryGetValue(tag.Trim(), out string color) ? color : null;
        }

        /// <summary>User color or <see cref="DefaultColor"/> when none is set.</summary>
        public string GetEffectiveColor(string tag)
        {
            return GetColor(tag) ?? DefaultColor;
        }

        public void SetColor(string tag, string color)
        {
            if (string.IsNullOrWhiteSpace(tag)) return;
            tag = tag.Trim();

            // A blank color clears the tag's color; nothing is written back when there was no
            // color to remove.
            if (string.IsNullOrWhiteSpace(color))
            {
                if (!_colors.Remove(tag)) return;
            }
            else
            {
                color = color.Trim();
                // An invalid color is ignored, leaving any existing color in place.
                if (!IsValidColor(color)) return;
                // Changing only the hex letter case is a no-op and does not trigger a write-back.
                if (_colors.TryGetValue(tag, out string existing) && existing.Equals(color, StringComparison.OrdinalIgnoreCase)) return;
                _colors[tag] = color;
            }

            WriteBack();
        }

        /// <summary>
        /// Moves the color to the new tag name. An existing color on the new
        /// name is kept. A case-only rename is a no-op, since tags are compared
        /// case-insensitively.
        /// </summary>
        public void RenameTag(string oldTag, string newTag)
        {
            if (string.IsNullOrWhiteSpace(oldTag) || string.IsNullOrWhiteSpace(newTag)) return;
            oldTag = oldTag.Trim();
            newTag = newTag.Trim();
            if (oldTag.Equals(newTag, StringComparison.OrdinalIgnoreCase)) return;

            if (!_colors.TryGetValue(oldTag, out string color)) return;
            _colors.Remove(oldTag);
            // When the new name already has its own color, the old color is dropped and not
            // merged, but the removal still gets written back.
            if (!_colors.ContainsKey(newTag)) _colors[newTag] = color;
            WriteBack();
        }

        public void RemoveTag(string tag)
        {
            if (string.IsNullOrWhiteSpace(tag)) return;
            if (!_colors.Remove(tag.Trim())) return;
            WriteBack();
        }

        /// <summary>
        /// Picks a readable contrast color for the background via the
        /// brightness-YIQ rule (299R + 587G + 114B / 1000) at a threshold of
        /// <see cref="ForegroundBrightnessThreshold"/>. Unparsable input falls
        /// back to <see cref="LightForeground"/>.
        /// </summary>
        public static string GetForegroundColor(string backgroundColor)
        {
            if (!TryParseColor(backgroundColor, out byte r, out byte g, out byte b))
                return LightForeground;

            // For example, the default #4A90D9 gives (299*74 + 587*144 + 114*217)/1000 ≈ 131.4,
            // which is below 150, so text is white.
            return PerceivedBrightness(r, g, b) >= ForegroundBrightnessThreshold
                ? DarkForeground
                : LightForeground;
        }

        /// <summary>Brightness-YIQ value (0-255) for an RGB channel triple.</summary>
        public static double PerceivedBrightness(byte r, byte g, byte b)
        {
            return (299.0 * r + 587.0 * g + 114.0 * b) / 1000.0;
        }

        public static bool IsValidColor(string color)
        {
            return TryParseColor(color, out _, out _, out _);
        }

        private void WriteBack()
        {
            // OrderBy on the keys keeps the persisted list stable across runs even
            // though the dictionary's enumeration order is hash-based.
            _settings.TagColors = _colors
                .OrderBy(kvp => kvp.Key, StringComparer.OrdinalIgnoreCase)
                .Select(kvp => new TagColor { Tag = kvp.Key, Color = kvp.Value })
                .ToList();
        }

        /// <summary>
        /// Accepts #RGB, #RRGGBB, or #AARRGGBB (alpha byte discarded), all
        /// case-insensitive. Names (e.g. "Red") are rejected as not parseable.
        /// </summary>
        private static bool TryParseColor(string color, out byte r, out byte g, out byte b)
        {
            // The outputs are zeroed on every failure path, so callers never see partly parsed
            // channels.
            r = g = b = 0;
            if (string.IsNullOrWhiteSpace(color)) return false;

            string s = color.Trim();
            // Only the hex form is accepted; the leading # is required.
            if (!s.StartsWith('#')) return false;
            s = s.Substring(1);

            // #AARRGGBB → drop alpha.
            if (s.Length == 8) s = s.Substring(2);
            // #RGB → expand to #RRGGBB.
            if (s.Length == 3) s = new string(new[] { s[0], s[0], s[1], s[1], s[2], s[2] });
            // Any length other than 3, 6 or 8 hex digits is rejected, so #RGBA and #RRGGBBA fail.
            if (s.Length != 6) return false;

            // HexNumber does not accept signs or whitespace, so each pair must be two hex digits.
            if (!byte.TryParse(s.Substring(0, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, out r)
                || !byte.TryParse(s.Substring(2, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, out g)
                || !byte.TryParse(s.Substring(4, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, out b))
            {
                r = g = b = 0;
                return false;
            }
            return true;
        }

        /// <summary>
        /// Public entry point to the same parsing rules that IsValidColor and GetForegroundColor
        /// use.
        /// </summary>
        public static bool TryGetChannels(string color, out byte r, out byte g, out byte b)
        {
            return TryParseColor(color, out r, out g, out b);
        }

        /// <summary>
        /// The predefined tag color palette: twelve colors, hex paired with
        /// the German name.
        /// </summary>
        public static IReadOnlyList<(string Hex, string Name)> Palette { get; } = new[]
        {
            ("#4A90D9", "Blau"),
            ("#2C5AA0", "Dunkelblau"),
            ("#17A2B8", "Türkis"),
            ("#3C9A5F", "Grün"),
            ("#7A9B2E", "Olivgrün"),
            ("#E8C34A", "Gelb"),
            ("#E8833A", "Orange"),
            ("#D0433B", "Rot"),
            ("#D9539B", "Pink"),
            ("#8557C7", "Violett"),
            ("#8D6E4B", "Braun"),
            ("#6C757D", "Grau"),
        };
    }
}
