using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;
using VelmeNex.StrataFrame.Security;

namespace VelmeNex.StrataFrame.Business
{
    public interface IBusinessParentRelationship
    {
        string[] ForeignKeyField { get; set; }
        string ParentBusinessObjectType { get; set; }
        string[] ParentPrimaryKeyField { get; set; }
    }

    /// <summary>
    /// Names the parent object's type and the key fields that join a child row to its parent.
    /// </summary>
    [Serializable]
    public class BusinessParentRelationship : IBusinessParentRelationship
    {
        public string[] ForeignKeyField { get; set; }
        public string ParentBusinessObjectType { get; set; }
        public string[] ParentPrimaryKeyField { get; set; }
    }

    /// <summary>The names of the fields that must hold a value.</summary>
    [Serializable]
    public class RequiredFieldsCollection : List<string>
    {
    }

    /// <summary>Field name to the field's enum value.</summary>
    [Serializable]
    public class BusinessLayerFieldEnumDictionary : Dictionary<string, Enum>
    {
        public BusinessLayerFieldEnumDictionary(int capacity) : base(capacity)
        {
        }

        protected BusinessLayerFieldEnumDictionary(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }

    /// <summary>Field name to the descriptor that gets and sets it.</summary>
    public class PropertyDescriptorDictionary : Dictionary<string, PropertyDescriptor>
    {
        public PropertyDescriptorDictionary(int capacity) : base(capacity)
        {
        }
    }

    /// <summary>
    /// A descriptor named after the field T, of the given type; subclasses get and set the value.
    /// </summary>
    public abstract class FieldPropertyDescriptor<T> : PropertyDescriptor where T : struct, Enum
    {
        private readonly Type _FieldType;

        protected FieldPropertyDescriptor(T field, Type fieldType) : base(field.ToString(), null)
        {
            Field = field;
            _FieldType = fieldType;
        }

        public T Field { get; }
        public override Type PropertyType => _FieldType;
        public override bool IsReadOnly => false;
        public override bool CanResetValue(object component) => false;
        public override void ResetValue(object component) { }
        public override bool ShouldSerializeValue(object component) => false;
    }

    [Serializable]
    public class BusinessLayerException : Exception
    {
        public BusinessLayerException(string message) : base(message)
        {
        }

        protected BusinessLayerException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }

    public class CheckRulesEventArgs : EventArgs
    {
    }

    public class CheckFieldSecurityEventArgsBase : EventArgs
    {
        public CheckFieldSecurityEventArgsBase(Enum field, string customField, string permissionKey, PermissionInfo permission)
        {
            FieldEnum = field;
            CustomField = customField;
            PermissionKey = permissionKey;
            Permission = permission;
        }

        public Enum FieldEnum { get; }
        public string CustomField { get; }
        public string PermissionKey { get; }
        public PermissionInfo Permission { get; }
    }

    /// <summary>The field security arguments with the field typed to the object's field enum.</summary>
    public class CheckFieldSecurityEventArgs<T> : CheckFieldSecurityEventArgsBase where T : struct, Enum
    {
        public CheckFieldSecurityEventArgs(Enum field, string customField, string permissionKey, PermissionInfo permission)
            : base(field, customField, permissionKey, permission)
        {
        }

        public T Field => (T)FieldEnum;
    }
}
