namespace CalbeZo
{
    using System;
    using System.IO;
    using System.Data;
    using System.Data.OleDb;
    using System.Data.SqlClient;
    using System.Windows.Forms;
    
    using Restore.UIControls;
    using System.Security.Principal;
    using System.Security.AccessControl;
    using Microsoft.Experimental.IO;
    using System.Globalization;
   
    
    public partial class calbeZo
    {
        private OleDbDataReader RestoreQuery(long lngSetID, bool bLatestOnly, String sMask,
                        DateTime dtFrom, DateTime dtTo,
                        bool bAllSets, bool bAllDate, String sDateSearch,
                        string sBackupLocation)
        {
            Manager.WriteLog("CALLING RestoreQuery()...");
            System.Int32 intSemiPos = 0;
            String strSQL = null;
            String sSetSQL = null;
            String sExtSQL = null;
            String sMaskSQL = null;
            String sStatSQL = null;
            String strGetLatest = null;
            String sFromSQL = "FullCatalog";
            OleDbCommand filesCommand = new OleDbCommand();
            OleDbDataReader myOleDbDataReader = null;
            String sDateLocationSQL = null;
            string dateCmp = " WHERE";
            string strMaskTemp = null;
            string mask = null;
            CultureInfo objCultureInfo = new CultureInfo("en-US");
            Manager.WriteLog("sMask - " + sMask);
            if (sMask == "-1")
            {
                try
                {
                    filesCommand.Connection = this.oleDB;
                    filesCommand.CommandText = "SELECT * FROM FullCatalog WHERE [Restore] = -1 AND [Status] = 2";
                    Manager.WriteLog("QUERY 1 - " + filesCommand.CommandText);
                    if (filesCommand.Connection.State != ConnectionState.Open)
                    {
                        filesCommand.Connection.Open();
                    }
                    myOleDbDataReader = filesCommand.ExecuteReader();
                }
                catch (Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show("Error in Restore File Selection , Error:" + ex.Message + " in RestoreQuery(Mask:-1)");
                }

                return myOleDbDataReader;
            }

            filesCommand.Connection = this.oleDB;
            try
            {
                DeleteQuery("qryGetLatestBySet");
                DeleteQuery("qryGetLatest");
            }
            catch (Exception ex)
            { Manager.WriteLog("Error - " + ex.Message); }

            try
            {
                sFromSQL = "FullCatalogBySet";
                DeleteQuery(sFromSQL);
                try
                {
                    strSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, " +
                            "FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, " +
                            "FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, " +
                            "FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, " +
                            "SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, " +
                            "FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
                    strSQL = strSQL + "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
                    filesCommand.CommandText = "CREATE PROC FullCatalogBySet AS " + strSQL;
                    Manager.WriteLog("QUERY 2 - " + filesCommand.CommandText);
                    if (filesCommand.Connection.State != ConnectionState.Open)
                    {
                        filesCommand.Connection.Open();
                    }
                    filesCommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                { Manager.WriteLog("Error - " + ex.Message); }
                
                try
                {
                    filesCommand.CommandText = "CREATE PROC qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, " +
                                    "Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.ID) AS ID From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
                    Manager.WriteLog("QUERY 3 - " + filesCommand.CommandText);
                    if (filesCommand.Connection.State != ConnectionState.Open)
                    {
                        filesCommand.Connection.Open();
                    }
                    filesCommand.ExecuteNonQuery();
                }
                catch (Exception ex) { Manager.WriteLog("Error - " + ex.Message); }

                strGetLatest = "CREATE PROC qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, " +
                        "Max(FullCatalog.ID) AS ID FROM FullCatalog ";

                if (!bAllDate)
                {
                    if (sDateSearch == "Before Date")
                    {
                        if (intDBType == (int)Constants.eDatabaseType.Access)
                        {
                            strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp <= #" + dtFrom.ToString(objCultureInfo) + "# ";
                        }
                        else if (intDBType == (int)Constants.eDatabaseType.SQLServer)
                        {
                            strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp <= '" + dtFrom.ToString(objCultureInfo) + "' ";
                        }
                        dateCmp = " AND";
                    }
                    else
                    {
                        if (dtFrom.ToString() != null)
                        {
                            if (intDBType == (int)Constants.eDatabaseType.Access)
                            {
                                strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp >= #" + dtFrom.ToString(objCultureInfo) + "# ";
                            }
                            else if (intDBType == (int)Constants.eDatabaseType.SQLServer)
                            {
                                strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp >= '" + dtFrom.ToString(objCultureInfo) + "' ";
                            }
                            dateCmp = " AND";
                        }
                        if (sDateSearch == "Between Dates")
                        {
                            if (dtTo.ToString() != null)
                            {
                                if (intDBType == (int)Constants.eDatabaseType.Access)
                                {
                                    strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                                }
                                else if (intDBType == (int)Constants.eDatabaseType.SQLServer)
                                {
                                    strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp <= '" + dtTo.ToString(objCultureInfo) + "' ";
                                }
                            }
                        }
                        else if (sDateSearch == "On Date")
                        {
                            dtTo = dtFrom.AddDays(1);
                            if (intDBType == (int)Constants.eDatabaseType.Access)
                            {
                                strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                            }
                            else if (intDBType == (int)Constants.eDatabaseType.SQLServer)
                            {
                                strGetLatest = strGetLatest + dateCmp + " FullCatalog.DateStamp <= '" + dtTo.ToString(objCultureInfo) + "' ";
                            }
                            dateCmp = " AND";
                        }
                    }
                }

                if (sBackupLocation != null)
                {
                    if (intDBType == (int)Constants.eDatabaseType.Access)
                    {
                        if (sBackupLocation == "Local")
                            strGetLatest += (dateCmp + " Mid(FullCatalog.BackupLocation,2,1)='1' ");
                        else if (sBackupLocation == "Cloud")
                            strGetLatest += (dateCmp + " Mid(FullCatalog.BackupLocation,3,1)='1' ");
                        else if (sBackupLocation == "Server")
                            strGetLatest += (dateCmp + " Mid(FullCatalog.BackupLocation,1,1)='1' ");
                    }
                    dateCmp = " AND";
                }

                strGetLatest += " GROUP BY FullCatalog.OrigName";

                try
                {
                    filesCommand.CommandText = strGetLatest;
                    Manager.WriteLog("QUERY 4 - " + filesCommand.CommandText);
                    if (filesCommand.Connection.State != ConnectionState.Open)
                    {
                        filesCommand.Connection.Open();
                    }
                    filesCommand.ExecuteNonQuery();
                }
                catch (Exception ex)
                { Manager.WriteLog("Error - " + ex.Message); }

                if (bLatestOnly)
                {
                    if (lngSetID == 0)
                    {
                        sFromSQL = "FullCatalogLatest";
                        DeleteQuery(sFromSQL);

                        if (intDBType == (int)Constants.eDatabaseType.Access)
                        {
                            strSQL = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
                            strSQL = strSQL + "First(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
                            strSQL = strSQL + "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
                            strSQL = strSQL + "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
                            strSQL = strSQL + "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
                            strSQL = strSQL + "First(FullCatalog.LPathID) AS LPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
                            strSQL = strSQL + "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
                            strSQL = strSQL + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                        }

                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                strSQL = strSQL + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(objCultureInfo) + "# ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    strSQL = strSQL + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(objCultureInfo) + "# ";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        strSQL = strSQL + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1);
                                    strSQL = strSQL + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                                }
                            }
                            if (sBackupLocation != null && intDBType == (int)Constants.eDatabaseType.Access)
                            {
                                if (sBackupLocation == "Local")
                                    strSQL += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                else if (sBackupLocation == "Cloud")
                                    strSQL += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                else if (sBackupLocation == "Server")
                                    strSQL += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                        }
                        else
                        {
                            if (sBackupLocation != null && intDBType == (int)Constants.eDatabaseType.Access)
                            {
                                if (sBackupLocation == "Local")
                                    strSQL += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                else if (sBackupLocation == "Cloud")
                                    strSQL += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                else if (sBackupLocation == "Server")
                                    strSQL += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                        }
                        strSQL = strSQL + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";
                        filesCommand.CommandText = "CREATE PROC " + sFromSQL + " AS " + strSQL;
                        Manager.WriteLog("QUERY 5 - " + filesCommand.CommandText);
                        if (filesCommand.Connection.State != ConnectionState.Open)
                        {
                            filesCommand.Connection.Open();
                        }
                        try
                        {
                            filesCommand.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        { Manager.WriteLog("Error - " + ex.Message); }
                    }
                    else
                    {
                        sFromSQL = "FullCatalogBySet";
                        DeleteQuery(sFromSQL);
                        strSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, " +
                            "FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, " +
                            "FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, " +
                            "FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, " +
                            "SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, " +
                            "FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
                        strSQL = strSQL + "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";
                        intSemiPos = strSQL.IndexOf(";");
                        if (intSemiPos == 0)
                        {
                            intSemiPos = strSQL.Length;
                        }
                        if (sExtSQL != null)
                        {
                            strSQL = strSQL.Substring(0, intSemiPos) + " WHERE FullCatalog.Extension " + sExtSQL;
                        }
                        else
                        {
                            strSQL = strSQL.Substring(0, intSemiPos) + " WHERE FullCatalog.SetNameID = " + lngSetID + " ";
                        }
                        if (!bAllDate)
                        {
                            if (sDateSearch == "Before Date")
                            {
                                strSQL = strSQL + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(objCultureInfo) + "# ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    strSQL = strSQL + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(objCultureInfo) + "# ";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        strSQL = strSQL + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1);
                                    strSQL = strSQL + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                                }
                            }
                        }
                        if (sBackupLocation != null && intDBType == (int)Constants.eDatabaseType.Access)
                        {
                            if (sBackupLocation == "Local")
                                strSQL += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                            else if (sBackupLocation == "Cloud")
                                strSQL += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                            else if (sBackupLocation == "Server")
                                strSQL += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                        }
                        filesCommand.CommandText = "CREATE PROC " + sFromSQL + " AS " + strSQL;
                        Manager.WriteLog("QUERY 6 - " + filesCommand.CommandText);
                        if (filesCommand.Connection.State != ConnectionState.Open)
                        {
                            filesCommand.Connection.Open();
                        }
                        try
                        {
                            filesCommand.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        { Manager.WriteLog("Error - " + ex.Message); }

                        sFromSQL = "FullCatalogLatestBySet";
                        if (intDBType == (int)Constants.eDatabaseType.Access)
                        {
                            strSQL = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
                            strSQL = strSQL + "First(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
                            strSQL = strSQL + "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
                            strSQL = strSQL + "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
                            strSQL = strSQL + "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
                            strSQL = strSQL + "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
                            strSQL = strSQL + "First(FullCatalogBySet.LPathID) AS LPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
                            strSQL = strSQL + "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";

                            strSQL = strSQL + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
                        }

                        strSQL = strSQL + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";

                        DeleteQuery(sFromSQL);
                        filesCommand.CommandText = "CREATE PROC " + sFromSQL + " AS " + strSQL;
                        Manager.WriteLog("QUERY 7 - " + filesCommand.CommandText);
                        if (filesCommand.Connection.State != ConnectionState.Open)
                        {
                            filesCommand.Connection.Open();
                        }
                        try
                        {
                            filesCommand.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        { Manager.WriteLog("Error - " + ex.Message); }

                        sFromSQL = "FullCatalogLatestBySet";

                    }
                }
                else
                {
                    sFromSQL = "FullCatalog";
                    if (!bAllDate)
                    {
                        if (sDateSearch == "Before Date")
                        {
                            sDateLocationSQL = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(objCultureInfo) + "# ";
                        }
                        else
                        {
                            if (dtFrom.ToString() != null)
                            {
                                sDateLocationSQL = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(objCultureInfo) + "# ";
                            }
                            if (sDateSearch == "Between Dates")
                            {
                                if (dtTo.ToString() != null)
                                {
                                    sDateLocationSQL = sDateLocationSQL + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                                }
                            }
                            else if (sDateSearch == "On Date")
                            {
                                dtTo = dtFrom.AddDays(1);
                                sDateLocationSQL = sDateLocationSQL + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(objCultureInfo) + "# ";
                            }
                        }
                    }
                    if (sBackupLocation != null)
                    {
                        if (intDBType == (int)Constants.eDatabaseType.Access)
                        {
                            if (sBackupLocation == "Local")
                                sDateLocationSQL += " And Mid(FullCatalog.BackupLocation,2,1)='1' ";
                            else if (sBackupLocation == "Cloud")
                                sDateLocationSQL += " And Mid(FullCatalog.BackupLocation,3,1)='1' ";
                            else if (sBackupLocation == "Server")
                                sDateLocationSQL += " And Mid(FullCatalog.BackupLocation,1,1)='1' ";
                        }
                        dateCmp = " AND";
                    }
                }
                if (lngSetID != 0)
                {
                    sSetSQL = "(" + sFromSQL + ".SetNameID = " + lngSetID + ")";
                }
                else
                {
                    sSetSQL = null;
                }

                if (sExtSQL != null)
                {
                    sExtSQL = "(" + sFromSQL + ".Extension " + sExtSQL + ")";
                }
                foreach (String sMaskValue in sMask.Split(';'))
                {
                    mask = sMaskValue;
                    mask = mask.Replace("'", "''");
                    if (mask != "" && mask != "*.*" && mask != "*")
                    {
                        if (mask.IndexOf('*') >= 0)
                        {
                            strMaskTemp = mask.Replace("*", "");
                            if (sMaskSQL != null)
                            {
                                sMaskSQL = sMaskSQL + " OR ";
                            }
                            sMaskSQL = sMaskSQL + "(" + sFromSQL + ".OrigName Like '%" + strMaskTemp + "%')";
                        }
                        else
                        {
                            if (sMaskSQL != null)
                            {
                                sMaskSQL = sMaskSQL + " OR ";
                            }
                            sMaskSQL = sMaskSQL + "(" + sFromSQL + ".OrigName Like '%" + mask + "%')";
                        }
                    }
                }
                if (sMaskSQL != null)
                {
                    sMaskSQL = "(" + sMaskSQL + ")";
                }

                sStatSQL = "(" + sFromSQL + ".Status = 2) ";

                if (lngSetID == 0)
                {
                    strSQL = "SELECT " + sFromSQL + ".* from " + sFromSQL;
                    if (sMask == "" || sMask == "*.*" || sMask == "*")
                    {
                        strSQL = strSQL + " WHERE " + sStatSQL;
                    }
                    else
                    {
                        strSQL = strSQL + " WHERE (" + sMaskSQL + " AND " + sStatSQL + ")";
                    }

                    if (sDateLocationSQL != null)
                        strSQL = strSQL + sDateLocationSQL;
                }
                else
                {
                    strSQL = "SELECT " + sFromSQL + ".* from " + sFromSQL + " WHERE (";
                    if (sSetSQL != null)
                    {
                        strSQL = strSQL + sSetSQL;
                    }
                    if (sExtSQL != null)
                    {
                        strSQL = strSQL + " AND " + sExtSQL;
                    }

                    if (sMaskSQL != null)
                    {
                        strSQL = strSQL + " AND " + sMaskSQL;
                    }
                    strSQL = strSQL + " AND " + sStatSQL;
                    if (sDateLocationSQL != null)
                    {
                        strSQL = strSQL + sDateLocationSQL;
                    }
                    strSQL = strSQL + ") ";
                }

                strSQL = strSQL + " ORDER BY " + sFromSQL + ".OrigName ";
                filesCommand.CommandText = strSQL;
                Manager.WriteLog("QUERY 8 - " + filesCommand.CommandText);
                if (filesCommand.Connection.State != ConnectionState.Open)
                {
                    filesCommand.Connection.Open();
                }
                try
                {
                    myOleDbDataReader = filesCommand.ExecuteReader();
                }
                catch (Exception ex)
                {
                    myOleDbDataReader = null;
                    Manager.WriteLog("Error - " + ex.Message);
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in RestoreQuery() - " + ex.Message);
            }

            return myOleDbDataReader;
        }
    }
}
