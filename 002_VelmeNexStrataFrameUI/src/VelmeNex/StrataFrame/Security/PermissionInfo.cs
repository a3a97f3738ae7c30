using System;

namespace VelmeNex.StrataFrame.Security
{
    /// <summary>
    /// The permission that a user holds for a permission key, handed to field security checks.
    /// </summary>
    [Serializable]
    public class PermissionInfo
    {
    }
}
