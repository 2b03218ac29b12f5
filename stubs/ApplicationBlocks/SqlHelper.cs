// Stand-in for SqlHelper of the Data Access Application Block (not served by NuGet): the ExecuteDataset forms the project calls, over System.Data.SqlClient.
using System;
using System.Data;
using System.Data.SqlClient;

namespace Microsoft.ApplicationBlocks.Data
{
    public sealed class SqlHelper
    {
        private SqlHelper() { }

        /// <summary>Runs the stored procedure with the values bound to its parameters in order
        /// (EXEC binds its arguments by position).</summary>
        public static DataSet ExecuteDataset(string connectionString, string spName, params object[] parameterValues)
        {
            SqlParameter[] parameters = new SqlParameter[parameterValues == null ? 0 : parameterValues.Length];
            string commandText = "EXEC " + spName;
            for (int i = 0; i < parameters.Length; i++)
            {
                object value = parameterValues[i];
                // A procedure's char parameter takes a char value; SqlClient sends it as text.
                parameters[i] = new SqlParameter("@p" + i, value is char ? value.ToString() : (value ?? DBNull.Value));
                commandText += (i == 0 ? " " : ", ") + "@p" + i;
            }
            return ExecuteDataset(connectionString, CommandType.Text, commandText, parameters);
        }

        public static DataSet ExecuteDataset(string connectionString, CommandType commandType, string commandText)
        {
            return ExecuteDataset(connectionString, commandType, commandText, (SqlParameter[])null);
        }

        public static DataSet ExecuteDataset(string connectionString, CommandType commandType, string commandText, params SqlParameter[] commandParameters)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(commandText, connection))
            {
                command.CommandType = commandType;
                if (commandParameters != null)
                {
                    foreach (SqlParameter p in commandParameters)
                    {
                        command.Parameters.Add(p);
                    }
                }
                DataSet ds = new DataSet();
                new SqlDataAdapter(command).Fill(ds);
                command.Parameters.Clear();
                return ds;
            }
        }
    }
}
