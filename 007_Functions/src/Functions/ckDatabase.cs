/*
 * Runs SQL queries into a DataSet using a connection string taken from the database SecFile named
 * in configuration. The connection string is resolved first on every call. It is used only if its
 * stored form is protected, and then only in decrypted form. Query parameters are optional, and a
 * failure at any step is reported through errMsg and a false return.
 */
using DraviVo.ThImgOps;
using Functions.Security;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace Functions
{
    public static class ckDatabase
    {
        /// <summary>
        /// Resolves the configured APIDB SecFile and returns its decrypted connection string.
        /// </summary>
        private static bool TryGetConnectionString(out string connectionString, ref string errMsg, bool generateLogs)
        {
            // The out value is set to empty first, so it is defined on every failure path.
            connectionString = "";
            try
            {
                string secFile = ckConfig.oDralanexConfig.APIDBConnectionStr;
                if (string.IsNullOrWhiteSpace(secFile))
                {
                    errMsg = "APIDBConnectionStr is not configured!";
                    return false;
                }

                SecFileDatabase _objSecFile = new SecFileDatabase();
                _objSecFile.getObject(secFile, generateLogs);

                // A null connection string means the SecFile could not be loaded.
                if (_objSecFile.ConectionString == null)
                {
                    errMsg = "Database SecFile: " + secFile + " not found!";
                    return false;
                }

                // Rejects a SecFile whose stored connection string is not protected, even if it
                // would otherwise work.
                if (!Secrets.IsProtected(_objSecFile.ConectionString))
                {
                    errMsg = "Database SecFile: " + secFile + " connection string is not protected!";
                    return false;
                }

                connectionString = _objSecFile.ConectionStringDecrypted;
                return true;
            }
            catch (Exception generalEx)
            {
                // Only the exception type name goes into errMsg, not its message.
                errMsg = "Database SecFile: could not resolve connection string (" + generalEx.GetType().Name + ")";
                if (generateLogs)
                {
                    ckConfig.TrackLog("ckDatabase.TryGetConnectionString", (int)enmLogItemType.Err, errMsg);
                }
                return false;
            }
        }

        /// <summary>
        /// Fills a DataSet from the given SQL using a parametrized SqlCommand.
        /// </summary>
        /// <param name="parameters">Optional name-value pairs, names with the @ prefix</param>
        public static bool dbGetDataSet(string sql, IDictionary<string, object> parameters, ref DataSet oDataSet, ref string errMsg, bool generateLogs = true)
        {
            string connectionString;
            // errMsg is already set by the resolver when this returns early.
            if (!TryGetConnectionString(out connectionString, ref errMsg, generateLogs))
            {
                return false;
            }

            try
            {
                using (SqlConnection cnn = new SqlConnection(connectionString))
                {
                    cnn.Open();

                    using (SqlCommand command = new SqlCommand(sql, cnn))
                    {
                        if (parameters != null)
                        {
                            foreach (KeyValuePair<string, object> parameter in parameters)
                            {
                                // Null values are sent as DBNull.Value; AddWithValue infers the
                                // SQL type from each value's .NET type.
                                command.Parameters.AddWithValue(parameter.Key, (parameter.Value == null) ? DBNull.Value : parameter.Value);
                            }
                        }

                        using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                        {
                            // A DataSet passed in is reused, and Fill adds the query results to
                            // it.
                            if (oDataSet == null)
                            {
                                oDataSet = new DataSet();
                            }
                            adapter.Fill(oDataSet);
                        }
                    }
                }
                return true;
            }
            catch (Exception generalEx)
            {
                errMsg = generalEx.Message;
                if (generateLogs)
                {
                    ckConfig.TrackLog("ckDatabase.dbGetDataSet", (int)enmLogItemType.Err, errMsg);
                    // The trace entry carries the full SQL text along with the error.
                    ckConfig.TrackLog("ckDatabase.dbGetDataSet", (int)enmLogItemType.Trace, "Err: " + errMsg + " SQL: " + sql);
                }
                return false;
            }
        }

        /// <summary>
        /// Fills a DataSet from the given SQL without parameters.
        /// </summary>
        public static bool dbGetDataSet(string sql, ref DataSet oDataSet, ref string errMsg, bool generateLogs = true)
        {
            // Same as the parameterized overload with no parameters.
            return dbGetDataSet(sql, null, ref oDataSet, ref errMsg, generateLogs);
        }
    }
}
