/*
 * Height of a glass highlight: none, a fixed top percentage, or an absolute value.
 */
namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
    public enum StrataGlassEffectRenderStyle
    {
		None,
		Top15Percent,
        Top25Percent,
		Top35Percent,
        Top45Percent,
        Top50Percent,
		TopAbsoluteValue
    }
}
