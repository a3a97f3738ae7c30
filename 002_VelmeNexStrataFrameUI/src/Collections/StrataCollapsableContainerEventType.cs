/*
 * Marks whether a container event fires while it is opening or after it has opened.
 */
namespace VelmeNex.StrataFrame.UI.Collections
{
    public enum StrataCollapsableContainerEventType
    {
        Opening = 0,
        Opened = 1
    }
}
