/*
 * Declares an empty internal class with no members or behavior.
 */
namespace VelmeNex.StrataFrame.UI.Icons
{
    class IconFinder
    {
    }
}
