/*
 * Whether a collapsable button shows a plus sign or a minus sign.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataCollapsableButtonPlusMinus
    {
        Plus = 0, 
        Minus = 1
    }
}
