/*
 * Bit flags pick which corners get rounded, and All combines all four (value 15); two more enums
 * set which side rounding starts on and which sides to include.
 */
using System;

namespace VelmeNex.StrataFrame.UI.Rendering.Enums
{
	[Flags]
	public enum StrataRoundedCornerOptions
	{
		None = 0,
		TopLeft = 1,
		TopRight = 2,
		BottomLeft = 4,
		BottomRight = 8,
		All  =	TopLeft | TopRight | BottomLeft | BottomRight
	}

	public enum StrataRoundedCornerSideToStartOn
	{
		Left = 0,
		Top = 1,
		Right = 2,
		Bottom = 3
	}

	[Flags]
	public enum StrataRoundedCornerSidesToInclude
	{
		Left = 0,
		Top = 1,
		Right = 2,
		Bottom = 4,
		All = Left | Top | Right | Bottom
	}
}
