using System;

namespace VelmeNex.StrataFrame.UI.Windows.Forms
{
    /// <summary>
    /// Marks a business object property as a field that editors and bound controls show.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class BusinessFieldDisplayInEditor : Attribute
    {
    }
}
