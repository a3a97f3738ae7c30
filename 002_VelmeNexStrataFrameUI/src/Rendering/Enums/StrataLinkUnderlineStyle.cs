/*
 * When a link draws its underline: always, only on hover, or never.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataLinkUnderlineStyle
    {
        AlwaysOn = 0,
        HoverOnly = 1,
        NeverOn = 2,
    }
}
