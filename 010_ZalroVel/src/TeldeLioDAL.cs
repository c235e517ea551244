/*
 * Runs SQL against either Access through OleDb or SQL Server, picked by DBConn.DB_Type, and opens
 * a new connection for every call. The get_Data overloads return the result as a DataTable, or
 * null on failure. The Add and Update helpers run ALTER TABLE and UPDATE statements and return
 * ExecuteNonQuery's count. The _TempDB variants always use OleDb with a connection string passed
 * in by the caller. Most errors are caught inside each method, so callers have to check for null
 * or the return value rather than expect exceptions.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace ZalroVel
{
    public class TeldeLioDAL
    {
        /// <summary>
        /// Fills a DataSet under srcTableName and returns its first table. Any failure, or a
        /// DB_Type that matches neither branch, returns null. For example, with DB_Type 2 neither
        /// branch runs, Tables.Count stays 0 and the result is null.
        /// </summary>
        public static DataTable get_Data(string sQuery, string srcTableName)
        {
            DataSet dataSet = new DataSet();
            DataTable QDataTable = null;
            try
            {
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    OleDbConnection conn = new OleDbConnection();
                    conn.ConnectionString = DBConn.ConnectionString;
                    conn.Open();
                    OleDbCommand cmd = new OleDbCommand(sQuery, conn);
                    // A CommandTimeout of 0 lets the query run without a time limit.
                    cmd.CommandTimeout = 0;
                    try
                    {
                        OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                        // Errors from Fill are caught here, so the Dispose and Close calls after
                        // this block still run. Errors from Open or from building the command go
                        // to the outer catch instead, and that connection is never closed.
                        da.Fill(dataSet, srcTableName);
                    }
                    catch
                    {
                    }
                    cmd.Dispose();
                    conn.Close();
                    conn.Dispose();
                }
                else if (DBConn.DB_Type == (int)DBTypes.SQLDB)
                {
                    SqlConnection conn = new SqlConnection();
                    conn.ConnectionString = DBConn.ConnectionString;
                    conn.Open();
                    SqlCommand cmd = new SqlCommand(sQuery, conn);
                    cmd.CommandTimeout = 0;
                    try
                    {
                        SqlDataAdapter da = new SqlDataAdapter(cmd);
                        da.Fill(dataSet, srcTableName);
                    }
                    catch
                    {
                    }
                    cmd.Dispose();
                    conn.Close();
                    conn.Dispose();
                }

            }
            catch (Exception ex)
            {
            }
            try
            {
                // The DataSet gains a table only when Fill succeeded, so an empty Tables
                // collection means failure and leads to null.
                if (dataSet != null && dataSet.Tables != null && dataSet.Tables.Count > 0)
                {
                    QDataTable = dataSet.Tables[0];
                }
            }
            catch (Exception ex)
            {
                QDataTable = null;
            }
            try
            {
                // Disposing the DataSet does not empty its tables, so the table taken above still
                // holds its rows.
                dataSet.Dispose();
            }
            catch (Exception ex)
            {
            }
            return QDataTable;
        }
        /// <summary>
        /// get_Data with one value, passed as the parameter @Value of the query (Jet takes it by
        /// position). Returns the filled table, or null on any error.
        /// </summary>
        public static DataTable get_Data(string sQuery, string srcTableName, object value)
        {
            try
            {
                // The conditional picks the provider: the Access value gets OleDb, and every other
                // DB_Type gets SqlClient. The using blocks dispose the reader, the command and the
                // connection even when an exception is thrown.
                using (System.Data.Common.DbConnection conn = DBConn.DB_Type == (int)DBTypes.Access2K3DB ? new OleDbConnection(DBConn.ConnectionString) : new SqlConnection(DBConn.ConnectionString))
                using (System.Data.Common.DbCommand cmd = conn.CreateCommand())
                {
                    cmd.CommandText = sQuery;
                    // CreateParameter returns a parameter of the connection's own provider type,
                    // so one code path serves both engines.
                    System.Data.Common.DbParameter p = cmd.CreateParameter();
                    p.ParameterName = "@Value";
                    p.Value = value;
                    cmd.Parameters.Add(p);
                    conn.Open();
                    DataTable dt = new DataTable(srcTableName);
                    // DataTable.Load reads every row and builds the columns from the reader's
                    // schema. A query with no matching rows gives an empty table, not null, so
                    // callers can tell it from a failure.
                    using (System.Data.Common.DbDataReader r = cmd.ExecuteReader()) dt.Load(r);
                    return dt;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// Adds a column by building ALTER TABLE text from the names and types given, using MDBType
        /// for Access and SQLType for SQL Server. Any DB_Type other than the Access value goes to
        /// SQL Server here, while get_Data returns null for values it does not know.
        /// </summary>
        public static int AddFieldsWithDefault(string TableName, string FieldName, string MDBType, string SQLType, string DefValue)
        {
            int rtnValue = 0;
            string query = "";
            string mdbquery = "";
            try
            {
                query = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + SQLType;
                mdbquery = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + MDBType;
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    OleDbConnection conn = new OleDbConnection();
                    conn.ConnectionString = DBConn.ConnectionString;
                    conn.Open();
                    OleDbCommand cmd = new OleDbCommand();
                    cmd = new OleDbCommand(mdbquery, conn);
                    try
                    {
                        // An error from the statement itself, such as a column that already
                        // exists, is swallowed, and rtnValue keeps its starting 0.
                        rtnValue = cmd.ExecuteNonQuery();
                    }
                    catch
                    {
                    }
                    cmd.Dispose();
                    conn.Close();
                    conn.Dispose();
                }
                else
                {
                    SqlConnection conn = new SqlConnection();
                    conn.ConnectionString = DBConn.ConnectionString;
                    conn.Open();
                    SqlCommand cmd = new SqlCommand();
                    cmd = new SqlCommand(query, conn);
                    try
                    {
                        rtnValue = cmd.ExecuteNonQuery();
                    }
                    catch
                    {
                    }
                    cmd.Dispose();
                    conn.Close();
                    conn.Dispose();
                }
            }
            catch (Exception e)
            {
                // Only errors from before or during Open reach this catch. An exception with a
                // non-empty message sets the result to 1.
                if (e.Message == "")
                {
                    rtnValue = 0;
                }
                else
                {
                    rtnValue = 1;
                }
            }
            return rtnValue;
        }

        /// <summary>
        /// Sets FieldName to the same value in every row of TableName, since the UPDATE has no
        /// WHERE clause, and returns the number of rows changed. Any error leaves the result at 0.
        /// </summary>
        public static int UpdateFieldsWithDefault(string TableName, string FieldName, string Value)
        {
            int rtnValue = 0;
            string query = "";
            try
            {
                query = "UPDATE [" + TableName + "] SET [" + FieldName + "] = @Value";
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
                {
                    OleDbConnection conn = new OleDbConnection();
                    conn.ConnectionString = DBConn.ConnectionString;
                    conn.Open();
                    OleDbCommand cmd = new OleDbCommand();
                    cmd = new OleDbCommand(query, conn);
                    // A null Value is replaced with an empty string, so the parameter always
                    // carries a value.
                    cmd.Parameters.AddWithValue("@Value", Value ?? "");
                    try
                    {
                        rtnValue = cmd.ExecuteNonQuery();
                    }
                    catch
                    {
                    }
                    cmd.Dispose();
                    conn.Close();
                    conn.Dispose();
                }
                else
                {
                    SqlConnection conn = new SqlConnection();
                    conn.ConnectionString = DBConn.ConnectionString;
                    conn.Open();
                    SqlCommand cmd = new SqlCommand();
                    cmd = new SqlCommand(query, conn);
                    cmd.Parameters.AddWithValue("@Value", Value ?? "");
                    try
                    {
                        rtnValue = cmd.ExecuteNonQuery();
                    }
                    catch
                    {
                    }
                    cmd.Dispose();
                    conn.Close();
                    conn.Dispose();
                }
            }
            catch (Exception e)
            {
            }
            return rtnValue;
        }
        /// <summary>
        /// Returns the text "Exists" when dTable has a column named colName, otherwise null. The ==
        /// comparison is exact and case-sensitive, so "Name" does not match "name". A null table
        /// throws inside the try, and the result is null.
        /// </summary>
        public static string CheckColumnExists(DataTable dTable, string colName)
        {
            string strColumnExists = null;
            int iColumnExistsFlag = 0;

            try
            {
                if (dTable.Rows.Count >= 0)
                {
                    foreach (DataColumn dColumn in dTable.Columns)
                    {
                        // The loop does not stop at the first match, but a later match leaves the
                        // same result.
                        if (dColumn.ColumnName == colName)
                        {
                            strColumnExists = "Exists";
                            iColumnExistsFlag = 1;
                        }
                    }
                }

                if (iColumnExistsFlag == 0)
                {

                    strColumnExists = null;
                }
            }
            catch (Exception ex)
            {

                strColumnExists = null;
            }

            return strColumnExists;

        }

        /// <summary>
        /// Access-only version of AddFieldsWithDefault. It ignores DB_Type and connects with
        /// sConnString, and its result follows the same rules: 0 when the statement itself fails, 1
        /// when an exception with a message is raised before it runs.
        /// </summary>
        public static int AddFieldsWithDefault_TempDB(string TableName, string FieldName, string MDBType, string sConnString = "")
        {
            int rtnValue = 0;
            string query = "";
            try
            {
                query = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + MDBType;
                // The using block closes and disposes the connection even when Open or the command
                // throws.
                using (OleDbConnection conn = new OleDbConnection(sConnString))
                {
                    conn.Open();
                    using (OleDbCommand cmd = new OleDbCommand(query, conn))
                    {
                        try
                        {
                            rtnValue = cmd.ExecuteNonQuery();
                        }
                        catch
                        {
                        }
                    }

                    conn.Close();
                }
            }
            catch (Exception e)
            {
                if (e.Message == "")
                {
                    rtnValue = 0;
                }
                else
                {
                    rtnValue = 1;
                }
            }
            return rtnValue;
        }
        /// <summary>
        /// OleDb-only version of get_Data that uses the caller's connection string instead of
        /// DBConn.ConnectionString. It returns the first filled table, or null when nothing was
        /// filled.
        /// </summary>
        public static DataTable get_Data_TempDB(string sQuery, string srcTableName, string sConnString = "")
        {
            DataSet dataSet = new DataSet();
            DataTable QDataTable = null;
            try
            {
                using (OleDbConnection conn = new OleDbConnection(sConnString))
                {
                    conn.Open();
                    using (OleDbCommand cmd = new OleDbCommand(sQuery, conn))
                    {
                        cmd.CommandTimeout = 0;
                        try
                        {
                            OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                            // Errors from Fill are swallowed here, which leaves the DataSet
                            // without tables, so the method returns null.
                            da.Fill(dataSet, srcTableName);
                            da.Dispose();
                        }
                        catch
                        {
                        }
                    }

                    conn.Close();
                    conn.Dispose();
                }
            }
            catch (Exception ex)
            {
            }
            try
            {
                if (dataSet != null && dataSet.Tables != null && dataSet.Tables.Count > 0)
                {
                    QDataTable = dataSet.Tables[0];
                }
            }
            catch (Exception ex)
            {
                QDataTable = null;
            }
            try
            {
                dataSet.Dispose();
            }
            catch (Exception ex)
            {
            }
            return QDataTable;
        }
    }
}
