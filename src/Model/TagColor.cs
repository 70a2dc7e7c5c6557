/*
 * Pairs a tag's text with a color string, both starting empty.
 */
namespace Aufgaben.Model;

public class TagColor
{
    public string Tag { get; set; } = string.Empty;
    public string Color { get; set; } = string.Empty;
}
