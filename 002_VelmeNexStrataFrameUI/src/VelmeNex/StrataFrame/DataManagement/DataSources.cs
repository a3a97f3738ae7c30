using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace VelmeNex.StrataFrame.DataManagement
{
    /// <summary>
    /// The connections that business objects use, registered by the calling program under the
    /// data source key that the objects name.
    /// </summary>
    public static class DataSources
    {
        private static readonly Dictionary<string, DbConnection> _Connections = new Dictionary<string, DbConnection>();

        public static void Add(string dataSourceKey, DbConnection connection)
        {
            _Connections[dataSourceKey] = connection;
        }

        public static DbConnection Get(string dataSourceKey)
        {
            DbConnection connection;
            if (!_Connections.TryGetValue(dataSourceKey ?? "", out connection))
                throw new InvalidOperationException("No data source is registered under the key '" + dataSourceKey + "'.");
            return connection;
        }

        /// <summary>
        /// A command of the registered connection, opened if need be, with the given command's
        /// text, type and parameters.
        /// </summary>
        public static DbCommand CreateCommand(string dataSourceKey, DbCommand command)
        {
            var connection = Get(dataSourceKey);
            if (connection.State != ConnectionState.Open)
                connection.Open();

            var result = connection.CreateCommand();
            result.CommandText = command.CommandText;
            result.CommandType = command.CommandType;
            foreach (DbParameter parameter in command.Parameters)
            {
                var copy = result.CreateParameter();
                copy.ParameterName = parameter.ParameterName;
                copy.DbType = parameter.DbType;
                copy.Direction = parameter.Direction;
                copy.Value = parameter.Value ?? DBNull.Value;
                result.Parameters.Add(copy);
            }
            return result;
        }
    }
}
