/*
 * Five postpone units, with implicit values zero through four in declaration order.
 */
namespace Aufgaben.Model;

public enum PostponeUnit
{
    Tage,
    Arbeitstage,
    Wochen,
    Minuten,
    Stunden
}
