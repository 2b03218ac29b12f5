/*
 * Runs SQL text or stored procedures against SQL Server and hands the results back as a filled
 * DataSet. One static connection string, set through SetConnection, is shared by every call, and
 * each query method builds a fresh SqlConnection from it via GetConnection, so SetConnection must
 * run first. Any exception, including a failed connection or a malformed parameter value, is
 * swallowed and reaches the caller only as a null return.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using System.Security.AccessControl;
using System.Transactions;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Xml.XPath;
using System.Security.Cryptography;

public class DBServer
{
    /// <summary>
    /// Empty until SetConnection is called; while it is still empty every query fails and returns
    /// null.
    /// </summary>
    private static string _ConnectionString = "";

    public DBServer()
    {
    }

    public static void SetConnection(string sConn)
    {
        _ConnectionString = sConn;
    }

    public static string GetConnectionString()
    {
       return _ConnectionString ;
    }
    /// <summary>
    /// Returns a new, unopened connection on each call; SqlDataAdapter.Fill opens it for the query
    /// and closes it again afterwards.
    /// </summary>
    private static SqlConnection GetConnection()
    {

        return new SqlConnection(_ConnectionString);
    }

    public static DataSet RunSqlRnDataSet(string sSQL)
    {
        try
        {
            SqlConnection conn = new SqlConnection(Global.ConnectionString);
            SqlDataAdapter myCommand = new SqlDataAdapter();

            SqlCommand cmdSql = new SqlCommand(sSQL, GetConnection());
            cmdSql.CommandType = CommandType.Text;
            myCommand.SelectCommand = cmdSql;
            DataSet ds = new DataSet();
            myCommand.Fill(ds);
            return ds;
        }
        catch (Exception)
        {
            return null;
        }
    }


    public static DataSet RunSPRnDataSet(string sSPName)
    {
        try
        {
            DataSet ds = new DataSet();
            SqlCommand cmd = new SqlCommand(sSPName, GetConnection());
            SqlDataAdapter sqlda = new SqlDataAdapter(cmd);
            cmd.CommandType = CommandType.StoredProcedure;
            sqlda.Fill(ds);
            return ds;
        }
        catch (Exception)
        {
            return null;
        }
    }

    /// <summary>
    /// Each Hashtable entry maps a parameter name to a string of the form value[@@@##@@@]TypeName,
    /// with TypeName a .NET full type name; for example "42[@@@##@@@]System.Int32" becomes an Int
    /// parameter with value "42".
    /// </summary>
    public static DataSet RunSPRnDataSet(string sSPName, Hashtable ht)
    {
        try
        {
            DataSet ds = new DataSet();
            string sValue = "";
            string sSplit = "[@@@##@@@]";

            SqlCommand cmd = new SqlCommand(sSPName, GetConnection());
            SqlDataAdapter sqlda = new SqlDataAdapter(cmd);

            IDictionaryEnumerator ie = ht.GetEnumerator();
            while (ie.MoveNext())
            {
                sValue = ie.Value.ToString();
                // RemoveEmptyEntries drops empty pieces, so an empty value leaves only the type
                // name at index 0; the sTmp[1] lookup then throws and the method returns null, as
                // it also does when the separator is missing.
                string[] sTmp = sValue.Split(new string[] { sSplit }, System.StringSplitOptions.RemoveEmptyEntries);

                SqlParameter param = new SqlParameter();
                param.ParameterName = ie.Key.ToString();

                if (sTmp[1].Equals("System.DateTime"))
                {
                    param.SqlDbType = SqlDbType.DateTime;
                    param.Value = Convert.ToDateTime(sTmp[0]);
                }
                else if (sTmp[1].Equals("System.String"))
                {
                    param.SqlDbType = SqlDbType.Text;
                    param.Value = sTmp[0].ToString();
                }
                else if (sTmp[1].Equals("System.Int16")
                    || sTmp[1].Equals("System.Int32")
                    || sTmp[1].Equals("System.Int64"))
                {

                    // All three integer widths map to SqlDbType.Int; the value stays a string and
                    // is converted when the command runs.
                    param.SqlDbType = SqlDbType.Int;
                    param.Value = sTmp[0];

                }
                // A type name matching none of the branches still adds the parameter, with its
                // type and value left unset.
                cmd.Parameters.Add(param);
            }
            cmd.CommandType = CommandType.StoredProcedure;
            sqlda.Fill(ds);
            return ds;
        }
        catch (Exception)
        {
            return null;
        }
    }

}
