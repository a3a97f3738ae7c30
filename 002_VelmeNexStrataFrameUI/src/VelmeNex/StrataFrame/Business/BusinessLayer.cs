using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Runtime.Serialization;
using VelmeNex.StrataFrame.DataManagement;
using VelmeNex.StrataFrame.Security;
using VelmeNex.StrataFrame.UI.Windows.Forms;

namespace VelmeNex.StrataFrame.Business
{
    public delegate void CheckRulesOnCurrentRowEventHandler(CheckRulesEventArgs e);
    public delegate void SetDefaultValuesEventHandler();
    public delegate void CheckFieldSecurityEventHandler(object sender, CheckFieldSecurityEventArgsBase e);

    /// <summary>
    /// The base of every business object: one table of rows, a position within it, and the
    /// commands that fill it from the data source registered under DataSourceKey.
    /// </summary>
    [Serializable]
    public abstract class BusinessLayer : Component, ISerializable, ICustomTypeDescriptor
    {
        private DataTable _CurrentDataTable;
        private int _CurrentRowIndex;
        private RequiredFieldsCollection _RequiredFields = new RequiredFieldsCollection();

        protected BusinessLayer()
        {
        }

        /// <summary>
        /// Restores the rows and the position written by GetObjectData.
        /// </summary>
        protected BusinessLayer(SerializationInfo info, StreamingContext context)
        {
            _CurrentDataTable = (DataTable)info.GetValue("CurrentDataTable", typeof(DataTable));
            _CurrentRowIndex = info.GetInt32("CurrentRowIndex");
        }

        public event CheckRulesOnCurrentRowEventHandler CheckRulesOnCurrentRow;
        public event SetDefaultValuesEventHandler SetDefaultValues;
        public event CheckFieldSecurityEventHandler CheckFieldSecurity;

        #region What each business object describes
        public abstract List<string> AllFieldsList { get; }
        public abstract Dictionary<string, DbType> FieldDbTypes { get; }
        public abstract BusinessLayerFieldEnumDictionary FieldEnums { get; }
        public abstract Dictionary<string, int> FieldLengths { get; }
        public abstract Dictionary<string, int> FieldNativeDbTypes { get; }
        public abstract Dictionary<string, string> FieldPermissionKeys { get; }
        public abstract string[] PrimaryKeyFields { get; }
        public abstract string Database { get; }
        public abstract string TableName { get; }
        public abstract string TableSchema { get; }
        protected abstract string AllFieldNames { get; }
        protected abstract DataColumn[] CreateTableSchema();
        public abstract Type GetFieldEnumType();
        protected abstract CheckFieldSecurityEventArgsBase CreateNewFieldSecurityEventArgs(Enum field, string customField, string permissionKey, PermissionInfo perm);

        /// <summary>
        /// False on the first read only; that read adds the object's custom field descriptors.
        /// </summary>
        protected abstract bool AreCustomDescriptorsEvaluated { get; }
        protected abstract PropertyDescriptorDictionary PropertyDescriptors { get; }

        protected virtual void OnCheckFieldSecurity(CheckFieldSecurityEventArgsBase e)
        {
            CheckFieldSecurity?.Invoke(this, e);
        }
        #endregion

        #region Data
        public string DataSourceKey { get; set; } = "";

        public virtual RequiredFieldsCollection RequiredFields
        {
            get { return _RequiredFields; }
            set { _RequiredFields = value; }
        }

        public virtual IBusinessParentRelationship ParentRelationship { get; set; }

        /// <summary>
        /// A new object's table has the columns of CreateTableSchema and no rows.
        /// </summary>
        [Browsable(false)]
        public DataTable CurrentDataTable
        {
            get
            {
                if (_CurrentDataTable == null)
                {
                    _CurrentDataTable = new DataTable(TableName);
                    _CurrentDataTable.Columns.AddRange(CreateTableSchema());
                }
                return _CurrentDataTable;
            }
        }

        [Browsable(false)]
        public DataRow CurrentRow
        {
            get { return CurrentDataTable.Rows[_CurrentRowIndex]; }
        }

        /// <summary>
        /// The table with its schema, quoted for SQL Server, e.g. [dbo].[Province].
        /// </summary>
        public string TableNameAndSchema
        {
            get { return "[" + TableSchema + "].[" + TableName + "]"; }
        }

        public string PrimaryKeyField
        {
            get { return PrimaryKeyFields[0]; }
        }

        /// <summary>
        /// Stands on each row in turn and yields this object; the position is restored afterwards.
        /// </summary>
        public IEnumerable<BusinessLayer> GetEnumerable()
        {
            int saved = _CurrentRowIndex;
            try
            {
                for (_CurrentRowIndex = 0; _CurrentRowIndex < CurrentDataTable.Rows.Count; _CurrentRowIndex++)
                {
                    yield return this;
                }
            }
            finally
            {
                _CurrentRowIndex = saved;
            }
        }

        /// <summary>
        /// Adds a row, stands on it and lets the object set its default values.
        /// </summary>
        public void NewRow()
        {
            CurrentDataTable.Rows.Add(CurrentDataTable.NewRow());
            _CurrentRowIndex = CurrentDataTable.Rows.Count - 1;
            SetDefaultValues?.Invoke();
        }

        protected object ExecuteScalar(DbCommand command)
        {
            using (var cmd = DataSources.CreateCommand(DataSourceKey, command))
            {
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Replaces CurrentDataTable with the command's result and stands on its first row. The
        /// result keeps every row it has: a join may repeat a key, so no key constraint is added.
        /// </summary>
        protected void FillDataTable(DbCommand command)
        {
            var table = new DataTable(TableName);
            using (var cmd = DataSources.CreateCommand(DataSourceKey, command))
            using (var reader = cmd.ExecuteReader())
            {
                for (int i = 0; i < reader.FieldCount; i++)
                    table.Columns.Add(table.Columns.Contains(reader.GetName(i)) ? null : reader.GetName(i), reader.GetFieldType(i));
                var values = new object[reader.FieldCount];
                while (reader.Read())
                {
                    reader.GetValues(values);
                    table.Rows.Add(values);
                }
            }
            _CurrentDataTable = table;
            _CurrentRowIndex = 0;
        }
        #endregion

        #region Broken rules
        /// <summary>
        /// The messages of the rules broken on the current row, by field name.
        /// </summary>
        [Browsable(false)]
        public NameValueCollection BrokenRules { get; } = new NameValueCollection();

        /// <summary>
        /// Clears the broken rules and lets the object check the current row; true when none broke.
        /// </summary>
        public bool CheckRules()
        {
            BrokenRules.Clear();
            CheckRulesOnCurrentRow?.Invoke(new CheckRulesEventArgs());
            return BrokenRules.Count == 0;
        }

        protected void AddBrokenRule(Enum field, string errorMessage)
        {
            AddBrokenRule(field.ToString(), errorMessage);
        }

        protected void AddBrokenRule(string fieldName, string errorMessage)
        {
            BrokenRules.Add(fieldName, errorMessage);
        }

        /// <summary>
        /// No message table is loaded, so the key itself is recorded as the message.
        /// </summary>
        protected void AddBrokenRuleByKey(Enum field, string errorMessageKey)
        {
            AddBrokenRule(field.ToString(), errorMessageKey);
        }

        protected void AddBrokenRuleByKey(string fieldName, string errorMessageKey)
        {
            AddBrokenRule(fieldName, errorMessageKey);
        }
        #endregion

        #region Serialization
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("CurrentDataTable", CurrentDataTable);
            info.AddValue("CurrentRowIndex", _CurrentRowIndex);
        }
        #endregion

        #region ICustomTypeDescriptor: the fields are the object's own PropertyDescriptors
        PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties(Attribute[] attributes)
        {
            return ((ICustomTypeDescriptor)this).GetProperties();
        }

        PropertyDescriptorCollection ICustomTypeDescriptor.GetProperties()
        {
            if (!AreCustomDescriptorsEvaluated)
            {
                foreach (PropertyDescriptor property in TypeDescriptor.GetProperties(GetType(), new Attribute[] { new BusinessFieldDisplayInEditor() }))
                {
                    if (!PropertyDescriptors.ContainsKey(property.Name))
                        PropertyDescriptors.Add(property.Name, property);
                }
            }
            var properties = new PropertyDescriptor[PropertyDescriptors.Count];
            PropertyDescriptors.Values.CopyTo(properties, 0);
            return new PropertyDescriptorCollection(properties);
        }

        AttributeCollection ICustomTypeDescriptor.GetAttributes() => TypeDescriptor.GetAttributes(this, true);
        string ICustomTypeDescriptor.GetClassName() => TypeDescriptor.GetClassName(this, true);
        string ICustomTypeDescriptor.GetComponentName() => TypeDescriptor.GetComponentName(this, true);
        TypeConverter ICustomTypeDescriptor.GetConverter() => TypeDescriptor.GetConverter(this, true);
        EventDescriptor ICustomTypeDescriptor.GetDefaultEvent() => TypeDescriptor.GetDefaultEvent(this, true);
        PropertyDescriptor ICustomTypeDescriptor.GetDefaultProperty() => null;
        object ICustomTypeDescriptor.GetEditor(Type editorBaseType) => TypeDescriptor.GetEditor(this, editorBaseType, true);
        EventDescriptorCollection ICustomTypeDescriptor.GetEvents() => TypeDescriptor.GetEvents(this, true);
        EventDescriptorCollection ICustomTypeDescriptor.GetEvents(Attribute[] attributes) => TypeDescriptor.GetEvents(this, attributes, true);
        object ICustomTypeDescriptor.GetPropertyOwner(PropertyDescriptor pd) => this;
        #endregion
    }
}
