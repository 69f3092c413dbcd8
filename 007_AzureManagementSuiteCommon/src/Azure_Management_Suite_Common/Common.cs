/*
 * Static helpers let the program work with one of three back-end stores: an Access file through
 * OLE DB, SQL Server, or SQLite. They also read and write an XML email-settings file and append
 * records to a text activity log. Connection details live in static fields that callers set first;
 * OpenSQLConnection reads them at call time, while the MDB and SQLite openers take a file path.
 * Each Open method hands back a connection through an out parameter, which the caller passes to
 * the table-name, query and reader methods and finally to the matching Close method. Most methods
 * catch their exceptions, write them through LogService and report failure as false, null, an
 * empty string or unchanged ref values.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Data.SQLite;
using System.IO;
using System.Windows;
using System.Xml.Serialization;
using Pelvera.Enterprise.Services.Logging;

namespace Azure_Management_Suite_Common
{
    /// <summary>
    /// All members are static, so connection settings assigned by one caller are seen by every
    /// other caller in the process.
    /// </summary>
    public class Common
    {

        #region ERROR_LOG_FILE_BEING_USED
        public static string ERROR_LOG_FILE_NAME = "Azure\\ARKWEAzureErrorLog";
        /// <summary>
        /// Prepended to the caller's tag with no separator in the Open methods: a caller passing
        /// "Login" logs under "AzureSuite-CommonLogin".
        /// </summary>
        private const string ERROR_LOG_COMPONENTNAME = "AzureSuite-Common";
        #endregion

        #region AZURE_MGMT_CONFIG_SETTINGS
        /// <summary>
        /// Process-wide static values with no initializer, so they stay null until something
        /// assigns them.
        /// </summary>
        public static string TenantName;
        public static string TenantUserName;
        public static string ClientID;
        #endregion

        #region BACKEND_CONSTANTS
        public const int EVAL_RECORD_COUNT = 10;
        #endregion

        #region BACKEND_MEMBERS
        /// <summary>
        /// OpenSQLConnection reads these at call time, so the server name and credentials must be
        /// set before it runs; a null server name concatenates as empty, giving "Data Source=" with
        /// no value.
        /// </summary>
        private static string _SQLServerName;
        private static string _SQLServerUserName;
        private static string _SQLServerUserPassword;
        /// <summary>
        /// Defaults to Windows authentication, so the SQL user name and password are not used until
        /// CurrentAuthMode is switched to SQLAuthentication.
        /// </summary>
        private static AuthenticationMode _CurrentAuthMode = AuthenticationMode.WindowsAuthentication;
        /// <summary>
        /// Starts as the Access (MDB) back end until a caller changes BackEndDatabase.
        /// </summary>
        private static DatabaseOption _BackEndDatabase = DatabaseOption.MDB;
        /// <summary>
        /// Has no initializer, so it holds SingleDB, the enum member with value 0, until set.
        /// </summary>
        private static SQLDatabaseCreation _SQLDatabaseCreated;
        /// <summary>
        /// Public field with no property wrapper and no initializer, so it starts as null.
        /// </summary>
        public static string strCommonTotalUnits;
        #endregion

        #region BACKEND_PROPERTIES
        /// <summary>
        /// "Login" IO - SQLServerName
        /// </summary>
        public static string SQLServerName
        {
            get { return _SQLServerName; }
            set { _SQLServerName = value; }
        }

        /// <summary>
        /// "Login" IO - SQLServer Username
        /// </summary>
        public static string SQLServerUserName
        {
            get { return _SQLServerUserName; }
            set { _SQLServerUserName = value; }
        }

        /// <summary>
        /// "Login" IO - SQLServer UserPassword
        /// </summary>
        public static string SQLServerUserPassword
        {
            get { return _SQLServerUserPassword; }
            set { _SQLServerUserPassword = value; }
        }

        /// <summary>
        /// "Login" IO - Authentication Mode
        /// </summary>
        public static AuthenticationMode CurrentAuthMode
        {
            get { return _CurrentAuthMode; }
            set { _CurrentAuthMode = value; }
        }

        /// <summary>
        /// "Login" IO - The Current Backend Database Type
        /// </summary>
        public static DatabaseOption BackEndDatabase
        {
            get { return _BackEndDatabase; }
            set { _BackEndDatabase = value; }
        }

        /// <summary>
        /// "Data Source" IO - The Multiple DBs/Single Db
        /// </summary>
        public static SQLDatabaseCreation SQLDatabaseCreated
        {
            get { return _SQLDatabaseCreated; }
            set { _SQLDatabaseCreated = value; }
        }
        #endregion

        #region BACKEND_ENUMS
        /// <summary>
        /// The Backend Database type options
        /// </summary>
        public enum DatabaseOption
        {
            /// <summary>
            /// Explicit values fix the integer each option maps to when cast; MDB is 0 and is
            /// therefore also what an uninitialized field of this type holds.
            /// </summary>
            MDB = 0,
            SQL = 1,
            SQLite = 2
        };

        /// <summary>
        /// Single Database / Multiple Databases
        /// </summary>
        public enum SQLDatabaseCreation
        {
            SingleDB = 0,
            MultipleDB = 1
        }

        /// <summary>
        /// The SQLServer authentication methods.
        /// </summary>
        public enum AuthenticationMode
        {
            /// <summary>
            /// OpenSQLConnection and CheckSQLExistence branch on exactly these two members and do
            /// nothing for any other value cast into the enum.
            /// </summary>
            WindowsAuthentication = 0,
            SQLAuthentication = 1
        }
        #endregion



        #region MDBCONNECTIVITY
        /// <summary>
        /// this method is used to open the access mdb for usage.
        /// </summary>
        /// <param name="DbName"></param>
        /// <param name="CallingFunction"></param>
        /// <param name="objOledbConnection"></param>
        /// <returns></returns>
        public static bool OpenMDBConnection(string DbName, string CallingFunction, out OleDbConnection objOledbConnection)
        {
            // Returns true only when Open succeeds. The out connection is assigned before Open, so
            // on failure the caller can receive a non-null but unopened connection. Callers should
            // test the returned flag, not the connection.
            bool blnFlag = false;
            objOledbConnection = null;
            try
            {
                objOledbConnection = new OleDbConnection();
                // Uses the Jet 4.0 OLE DB provider, with DbName placed directly into the string as
                // the data source file path.
                objOledbConnection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + DbName;
                objOledbConnection.Open();
                blnFlag = true;
            }
            catch (Exception objException)
            {
                blnFlag = false;
                // The log source is the component name plus the caller's tag, so each entry shows
                // which caller failed to open the file.
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME + CallingFunction, "OpenMDBConnection", objException.Message);
            }
            return blnFlag;
        }
        #endregion

        #region SQLITECONNECTIVITY
        /// <summary>
        /// This function is used to open SQLite DB connection.
        /// </summary>
        /// <param name="DbName"></param>
        /// <param name="CallingFunction"></param>
        /// <param name="objSQliteConnection"></param>
        /// <returns></returns>
        public static bool OpenSQLiteConnection(string DbName, string CallingFunction, out SQLiteConnection objSQliteConnection)
        {
            // Same contract as OpenMDBConnection: true only after Open succeeds, and when it
            // returns false the out connection may be non-null yet closed.
            bool blnIsOpen = false;
            objSQliteConnection = null;
            try
            {
                objSQliteConnection = new SQLiteConnection();
                // Version=3 selects the SQLite 3 format, and datetimeformat=CurrentCulture makes
                // the provider format and parse DateTime values with the current culture, so
                // stored date text follows the machine's regional settings.
                objSQliteConnection.ConnectionString = string.Format("Data Source={0};Version=3;datetimeformat=CurrentCulture", DbName);
                objSQliteConnection.Open();
                blnIsOpen = true;
            }
            catch (Exception objException)
            {
                blnIsOpen = false;
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME + CallingFunction, "OpenSQLiteConnection", objException.Message);
            }
            return blnIsOpen;
        }
        #endregion

        #region SQLCONNECTIVITY
        /// <summary>
        /// This function will yield a SQL Connection based on the Windows or SqlServer Authentication
        /// The SQL Connection will be established with the Current SqlServerName
        /// </summary>
        /// <param name="databaseName"></param>
        /// <param name="connection"></param>
        /// <param name="callingFunction"></param>
        /// <returns></returns>
        public static bool OpenSQLConnection(string databaseName, out SqlConnection connection, string callingFunction = "")
        {
            // Picks the connection string from the static CurrentAuthMode. If the mode is neither
            // member, nothing is created and the method returns false with connection still null.
            bool blnOpened = false;
            connection = null;
            
            try
            {
                if (CurrentAuthMode == Common.AuthenticationMode.WindowsAuthentication)
                {
                    // For example, server "srv01" and database "Sales" give "Data
                    // Source=srv01;Initial catalog=Sales;...". MultipleActiveResultSets allows
                    // several open readers on one connection, and Integrated Security signs in as
                    // the current Windows account.
                    connection = new SqlConnection("Data Source=" + SQLServerName +
                        ";Initial catalog=" + databaseName + 
                        ";MultipleActiveResultSets= TRUE;Integrated Security=True");
                    connection.Open();
                    blnOpened = true;
                }
                else if (CurrentAuthMode == Common.AuthenticationMode.SQLAuthentication)
                {
                    // The builder parses the base string and then sets User ID and Password as
                    // their own keys, so a password containing ';' or '=' is quoted rather than
                    // splitting the string. Null credentials become empty strings.
                    SqlConnectionStringBuilder objBuilder = new SqlConnectionStringBuilder("Data Source=" + SQLServerName +
                        ";Initial catalog=" + databaseName + ";MultipleActiveResultSets= TRUE");
                    objBuilder.UserID = SQLServerUserName ?? string.Empty;
                    objBuilder.Password = SQLServerUserPassword ?? string.Empty;
                    connection = new SqlConnection(objBuilder.ConnectionString);
                    connection.Open();
                    blnOpened = true;
                }
            }
            catch (Exception objException)
            {
                // As in the other openers, a failed Open here can leave a non-null, closed
                // connection in the out parameter.
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME + callingFunction, "OpenSQLConnection", objException.Message);
                blnOpened = false;
            }
            return blnOpened;
        }
        #endregion

        #region CLOSECONNECTIONS
        /// <summary>
        /// Closes the current SQL Connection if Connection Status is Open
        /// </summary>
        /// <param name="objSQLcon"></param>
        public static void CloseSQLConnection(SqlConnection objSQLcon)
        {
            // Acts only on a non-null connection whose State is Open, closing and then disposing
            // it; a null connection or one in any other state is left as it is.
            if ((objSQLcon != null) && (objSQLcon.State == ConnectionState.Open))
            {
                objSQLcon.Close();
                objSQLcon.Dispose();
                objSQLcon = null;
            }
        }

        /// <summary>
        /// Closes the current MDB Connection if Connection Status is Open
        /// </summary>
        /// <param name="objOledbConn"></param>
        public static void CloseMDBConnection(OleDbConnection objOledbConn)
        {
            // Same rule as CloseSQLConnection: only a non-null, open connection is closed and
            // disposed.
            if ((objOledbConn != null) && (objOledbConn.State == ConnectionState.Open))
            {
                objOledbConn.Close();
                objOledbConn.Dispose();
                objOledbConn = null;
            }
        }

        /// <summary>
        /// Closes the current SQLite Connection if Connection Status is Open
        /// </summary>
        /// <param name="objSQLiteConnection"></param>
        public static void CloseSQLiteConnection(SQLiteConnection objSQLiteConnection)
        {
            // Same rule as CloseSQLConnection, applied to a SQLite connection.
            if ((objSQLiteConnection != null) && (objSQLiteConnection.State == ConnectionState.Open))
            {
                objSQLiteConnection.Close();
                objSQLiteConnection.Dispose();
                objSQLiteConnection = null;
            }
        }
        #endregion

        #region CHECKDBEXISTENCE

        /// <summary>
        /// checks whether the file(MDB) is exists or not
        /// </summary>
        /// <param name="MDBLocation"></param>
        /// <returns></returns>

        public static bool DoesMDBExist(string MDBLocation)
        {
            // Only checks that a file exists at the path. File.Exists returns false for null,
            // empty or inaccessible paths and for directories, and the file's content is not
            // examined.
            bool blnMDBExists = false;
            if (File.Exists(MDBLocation))
            {
                blnMDBExists = true;
            }
            return blnMDBExists;
        }
        /// <summary>
        /// Checks whether the file(SQLite DB) exists or not
        /// </summary>
        /// <param name="SQLiteLocation"></param>
        /// <returns></returns>
        public static bool DoesSQLiteExist(string SQLiteLocation)
        {
            // Same existence-only check as DoesMDBExist.
            bool blnSQLiteExists = false;
            if (File.Exists(SQLiteLocation))
            {
                blnSQLiteExists = true;
            }
            return blnSQLiteExists;

        }

        #endregion

        #region EmailSettings
        /// <summary>
        /// store config settings(email settings)
        /// </summary>
        /// <param name="SmtpServerName"></param>
        /// <param name="emailAddress"></param>
        public static void StoreConfigSettings(string SmtpServerName, string emailAddress)
        {
            // Replaces EmailSettings.xml with a newly serialized EmailSettings holding only the
            // two given values; GetPreviousSettings reads the same file back.
            EmailSettings objConfigSettings = new EmailSettings();
            XmlSerializer objXmlSerializer;
            StreamWriter objStreamWriter;
            // The directory comes from Product.CurrentPath("Settings", true). GetPreviousSettings
            // builds the same path expression, and the two must stay identical for writer and
            // reader to meet.
            string FILE_PATH = Path.Combine(Product.CurrentPath("Settings", true), "EmailSettings.xml");
            try
            {

                objXmlSerializer = new XmlSerializer(typeof(EmailSettings));
                objConfigSettings.SMTPServer = SmtpServerName;
                objConfigSettings.FromAddress = emailAddress;
                // append=false truncates any existing file, so each call replaces the whole
                // settings document.
                objStreamWriter = new StreamWriter(FILE_PATH, false);
                objXmlSerializer.Serialize(objStreamWriter, objConfigSettings);
                objStreamWriter.Close();
            }
            catch (Exception objException)
            {
                // Failures are only logged; the caller gets no return value showing whether the
                // file was written.
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "StoreConfigSettings", objException.Message);
            }
        }
        /// <summary>
        /// Returns the current Email Notification Settings
        /// SMTP and your email address
        /// </summary>
        /// <param name="SmtpServerName"></param>
        /// <param name="emailAddress"></param>
        public static void GetPreviousSettings(ref string SmtpServerName, ref string emailAddress)
        {
            // Fills the two ref arguments from EmailSettings.xml; if anything throws before they
            // are assigned, they keep the values the caller passed in.
            EmailSettings objConfigSettings = new EmailSettings();
            XmlSerializer objXmlSerializer;
            StreamReader objStreamReader;
            string FILE_PATH = Path.Combine(Product.CurrentPath("Settings", true), "EmailSettings.xml");
            try
            {
                // On first use the file is created with empty server and address values, so the
                // read below finds a file and returns those empty values instead of failing.
                if (!File.Exists(FILE_PATH))
                {
                    StoreConfigSettings(string.Empty, string.Empty);
                }
                objXmlSerializer = new XmlSerializer(typeof(EmailSettings));
                objStreamReader = new StreamReader(FILE_PATH);
                objConfigSettings = objXmlSerializer.Deserialize(objStreamReader) as EmailSettings;
                objStreamReader.Close();
                SmtpServerName = objConfigSettings.SMTPServer;
                emailAddress = objConfigSettings.FromAddress;
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "GetPreviousSettings", objException.Message);
            }
        }
        #endregion

        #region TableNamesinDB

        /// <summary>
        /// This function is used to get table names present in the database..
        /// </summary>
        /// <param name="objoledbConnection"></param>
        /// <returns></returns>
        public static List<string> GetTableNamesinMDB(OleDbConnection objoledbConnection)
        {
            // Returns null when the connection is null or not open, otherwise a list that may be
            // empty. An exception part-way through the loop still returns the names added before
            // it.
            List<string> strTableNames = null;
            DataTable objDataTable = null;
            try
            {
                if (objoledbConnection != null)
                {
                    if (objoledbConnection.State == ConnectionState.Open)
                    {
                        // With null restrictions the OLE DB Tables schema rowset returns every
                        // entry, including views and system tables. The TABLE_TYPE test below
                        // keeps only rows whose type is exactly "TABLE".
                        objDataTable = objoledbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, null);
                        strTableNames = new List<string>();
                        for (int iCount = 0; iCount < objDataTable.Rows.Count; iCount++)
                        {
                            // The column index is looked up by name for each row. If a column is
                            // absent, IndexOf gives -1 and ItemArray[-1] throws, which is caught
                            // and logged.
                            if (objDataTable.Rows[iCount].ItemArray[objDataTable.Columns.IndexOf("TABLE_TYPE")].ToString() == "TABLE")
                            {
                                strTableNames.Add(objDataTable.Rows[iCount].ItemArray[objDataTable.Columns.IndexOf("TABLE_NAME")].ToString());
                            }
                        }
                    }
                }
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "GetTableNamesinMDB", objException.Message);
            }
            return strTableNames;
        }

        /// <summary>
        /// This function is used to get the tables names from SQL database
        /// </summary>
        /// <param name="objSQLConnection"></param>
        /// <returns></returns>
        public static List<string> GetTableNamesinSQL(SqlConnection objSQLConnection)
        {
            // Returns null when the connection is null or not open. Otherwise it lists the names
            // in sys.tables for the database set as Initial catalog, in no guaranteed order since
            // the query has no ORDER BY.
            SqlCommand objSqlCommand = null;
            SqlDataReader objDataReader = null;
            List<string> strTableNames = null;
            try
            {
                if ((objSQLConnection != null) && (objSQLConnection.State == ConnectionState.Open))
                {
                    objSqlCommand = new SqlCommand("SELECT name FROM SYS.TABLES", objSQLConnection);
                    objDataReader = objSqlCommand.ExecuteReader();
                    // The command is disposed right after ExecuteReader, and the reader is still
                    // read in the loop below.
                    objSqlCommand.Dispose();
                    strTableNames = new List<string>();
                    while (objDataReader.Read())
                    {
                        // Column 0 is name, the only column selected.
                        strTableNames.Add(objDataReader[0].ToString());
                    }
                }
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "GetTableNamesinSQL", objException.Message);
            }
            return strTableNames;
        }

        /// <summary>
        /// Returns all the table names present in the current SQLite database
        /// </summary>
        /// <param name="objSQliteConnection"></param>
        /// <returns></returns>
        public static List<string> GetTableNamesinSQLite(SQLiteConnection objSQliteConnection)
        {
            // Same null-versus-list contract as the MDB and SQL variants.
            List<string> strTableNames = null;
            SQLiteDataReader objDataReader = null;
            SQLiteCommand objDataCommand = null;
            try
            {
                if ((objSQliteConnection != null) && (objSQliteConnection.State == ConnectionState.Open))
                {
                    // Rows with type 'table' are the tables of the main database, and ORDER BY 1
                    // sorts on name, so the list comes back sorted. Internal tables such as
                    // sqlite_sequence can appear in it.
                    objDataCommand = new SQLiteCommand("SELECT name FROM sqlite_master WHERE type = 'table' ORDER BY 1", objSQliteConnection);
                    objDataReader = objDataCommand.ExecuteReader();
                    objDataCommand.Dispose();
                    strTableNames = new List<string>();
                    while (objDataReader.Read())
                    {
                        strTableNames.Add(objDataReader[0].ToString());
                    }
                }
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "GetTableNamesinSQLite", objException.Message);
            }
            return strTableNames;
        }
        #endregion


        #region SQLSERVERINFO

        /// <summary>
        /// This method checks whether a connection can be opened to the given SQL Server
        /// </summary>
        /// <param name="strServerName"></param>
        /// <param name="DatabaseName"></param>
        /// <param name="strUserName"></param>
        /// <param name="iAuthMode"></param>
        /// <param name="strPassword"></param>
        /// <param name="ErrorMessage"></param>
        /// <returns></returns>
        public static bool CheckSQLExistence(string strServerName, string DatabaseName, Common.AuthenticationMode iAuthMode, string strUserName, string strPassword, ref string ErrorMessage)
        {
            // Probes a server using the credentials passed in rather than the static settings,
            // connecting to the master catalog so no user database needs to exist. It returns true
            // if the connection opened, and sets ErrorMessage to the exception text only on
            // failure.
            SqlConnection objDBConn = null;
            bool returnval = false;

            try
            {
                if (iAuthMode == Common.AuthenticationMode.WindowsAuthentication)
                {
                    objDBConn = new SqlConnection("Data Source=" + strServerName + ";Initial catalog= Master;MultipleActiveResultSets= TRUE;Integrated Security=True");
                    objDBConn.Open();
                    returnval = true;
                }

                else if (iAuthMode == Common.AuthenticationMode.SQLAuthentication)
                {
                    SqlConnectionStringBuilder objBuilder = new SqlConnectionStringBuilder("Data Source=" + strServerName + ";Initial catalog=Master;MultipleActiveResultSets= TRUE");
                    objBuilder.UserID = strUserName ?? string.Empty;
                    objBuilder.Password = strPassword ?? string.Empty;
                    objDBConn = new SqlConnection(objBuilder.ConnectionString);
                    objDBConn.Open();
                    returnval = true;
                }
                // Closes the probe connection after success. If the auth mode matched neither
                // branch, objDBConn is still null, which CloseSQLConnection accepts, and false is
                // returned with ErrorMessage untouched.
                CloseSQLConnection(objDBConn);
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "CheckSQLExistence", objException.Message);
                returnval = false;
                ErrorMessage = objException.Message;
            }

            return returnval;
        }
        #endregion

        #region QUERYSTATEMENTMETHODS


        /// <summary>
        /// This method is used to execute query on a SQLITE database.
        /// </summary>
        /// <param name="strquery"></param>
        /// <param name="objSQliteConnection"></param>
        /// <param name="CallingFunction"></param>
        /// <returns></returns>
        public static bool ExecuteSQLiteQuery(string strquery, SQLiteConnection objSQliteConnection, string CallingFunction = "")
        {
            // Runs a statement that returns no rows. A null connection makes the State check
            // throw; that exception is caught, logged and reported as false.
            bool blnResult = false;
            SQLiteCommand objCommand = null;
            try
            {
                if (objSQliteConnection.State == ConnectionState.Open)
                {
                    objCommand = new SQLiteCommand();
                    objCommand.CommandText = strquery;
                    objCommand.CommandTimeout = 0;
                    objCommand.Connection = objSQliteConnection;
                    objCommand.ExecuteNonQuery();
                    blnResult = true;
                }
                else
                {
                    // A connection that is not open is logged with a fixed message and the method
                    // returns false; it does not try to open the connection.
                    LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQLiteQuery -" + CallingFunction, "Connection State was Closed");
                }
            }
            catch (Exception objException)
            {
                blnResult = false;
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQLiteQuery -" + CallingFunction, objException.Message);
            }
            return blnResult;
        }

        /// <summary>
        /// This method is used to execute the query on the Access Database (*.mdb).
        /// </summary>
        /// <param name="strquery"></param>
        /// <param name="objoledbConnection"></param>
        /// <param name="CallingFunction"></param>
        /// <returns></returns>
        public static bool ExecuteMDBQuery(string strquery, OleDbConnection objoledbConnection, string CallingFunction = "")
        {
            // Same contract as ExecuteSQLiteQuery. The result is true once ExecuteNonQuery
            // completes, whatever the row count: an UPDATE that matches 0 rows still returns true.
            bool blnResult = false;
            OleDbCommand objCommand = null;
            try
            {
                if (objoledbConnection.State == ConnectionState.Open)
                {
                    objCommand = new OleDbCommand();
                    objCommand.CommandText = strquery;
                    objCommand.CommandTimeout = 0;
                    objCommand.Connection = objoledbConnection;
                    objCommand.ExecuteNonQuery();
                    blnResult = true;
                }
                else
                {
                    LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteMDBQuery -" + CallingFunction, "Connection State was Closed");
                }
            }
            catch (Exception objException)
            {
                blnResult = false;
                // The method name in the log becomes "ExecuteMDBQuery -" followed by the caller's
                // tag, for example "ExecuteMDBQuery -Login".
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteMDBQuery -" + CallingFunction, objException.Message);
            }
            return blnResult;
        }



        /// <summary>
        /// This method is used to execute the provided query on the current SQLServer connection.
        /// </summary>
        /// <param name="strquery"></param>
        /// <param name="objSqlConnection"></param>
        /// <param name="CallingFunction"></param>
        /// <returns></returns>
        public static bool ExecuteSQLQuery(string strquery, SqlConnection objSqlConnection, string CallingFunction = "")
        {
            // Same contract as the MDB and SQLite versions, run on an open SqlConnection.
            bool blnResult = false;
            SqlCommand objCommand = null;
            try
            {
                if (objSqlConnection.State == ConnectionState.Open)
                {
                    objCommand = new SqlCommand();
                    objCommand.CommandText = strquery;
                    // For SqlCommand and OleDbCommand, a CommandTimeout of 0 means waiting without
                    // a time limit; all three Execute methods set 0.
                    objCommand.CommandTimeout = 0;
                    objCommand.Connection = objSqlConnection;
                    objCommand.ExecuteNonQuery();
                    blnResult = true;
                }
                else
                {
                    LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQLQuery -" + CallingFunction, "Connection State was Closed");
                }
            }
            catch (Exception objException)
            {
                blnResult = false;
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQLQuery -" + CallingFunction, objException.Message);
            }
            return blnResult;
        }
        #endregion

        #region DATAREADERMETHODS

        /// <summary>
        /// This method is used to obtain the resultset of the provided query based on the SQLite database connection.
        /// </summary>
        /// <param name="strQuery"></param>
        /// <param name="objSQliteConnection"></param>
        /// <param name="CallingFunction"></param>
        /// <returns></returns>
        public static DataTable ExecuteSQliteReader(string strQuery, SQLiteConnection objSQliteConnection, string CallingFunction = "")
        {
            // Loads the whole result into memory through a data adapter. It returns null when the
            // connection is not open or an error occurs; a query that matches nothing still gives
            // a table with its columns and no rows.
            SQLiteDataAdapter objDataAdapter = null;
            DataSet objDataset = null;
            try
            {
                if (objSQliteConnection.State == ConnectionState.Open)
                {
                    objDataAdapter = new SQLiteDataAdapter(strQuery, objSQliteConnection);
                    objDataset = new DataSet();
                    // Fill names the first result table "ResultTable", and only Tables[0] is
                    // returned even if the query yields more result sets. Because the connection
                    // is already open, Fill leaves it open.
                    objDataAdapter.Fill(objDataset, "ResultTable");
                    return objDataset.Tables[0];
                }
                else
                {
                    LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQliteReader -" + CallingFunction, "Connection State was Closed");
                }
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQliteReader -" + CallingFunction, objException.Message);
            }
            return null;
        }

        /// <summary>
        /// This method is used to obtain the resultset of the provided query based on the SQLServer database connection.
        /// </summary>
        /// <param name="strQuery"></param>
        /// <param name="objSqlConnection"></param>
        /// <param name="CallingFunction"></param>
        /// <returns></returns>
        public static DataTable ExecuteSQLReader(string strQuery, SqlConnection objSqlConnection, string CallingFunction = "")
        {
            // Same contract as ExecuteSQliteReader, for a SQL Server connection.
            SqlDataAdapter objDataAdapter = null;
            DataSet objDataset = null;
            try
            {
                if (objSqlConnection.State == ConnectionState.Open)
                {
                    objDataAdapter = new SqlDataAdapter(strQuery, objSqlConnection);
                    objDataset = new DataSet();
                    objDataAdapter.Fill(objDataset, "ResultTable");
                    return objDataset.Tables[0];
                }
                else
                {
                    LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQLReader -" + CallingFunction, "Connection State was Closed");
                }
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ExecuteSQLReader", objException.Message);
            }
            return null;
        }

        #endregion

        #region USEFULMETHODS
        /// <summary>
        /// Returns the database name and whether the database is windows authentication mode based or
        /// user defined authentication mode based.
        /// </summary>
        /// <param name="filePath"></param>
        /// <param name="blnIsWindows"></param>
        /// <param name="strServerName"></param>
        /// <param name="strUserName"></param>
        /// <returns></returns>
        public static string FindDatabase(string filePath, ref bool blnIsWindows, ref string strServerName, ref string strUserName)
        {
            // Reads a saved profile XML file. It returns the DATABASE value of the last non-empty
            // row in the "Database Details" table and sets the three ref values from that row. A
            // missing file, an absent table or no matching row returns an empty string and leaves
            // the ref values unchanged.
            string returnvalue = string.Empty;
            DataSet objDataset = new DataSet("DATABASEPROFILE");
            try
            {
                if (!File.Exists(filePath))
                {
                    return returnvalue;
                }
                objDataset.ReadXml(filePath);
                if (objDataset.Tables.Count > 0)
                {
                    DataRow[] objDataRow;
                    // checkChar("") yields two quote characters, so the filter reads
                    // [DATABASE]<>'' and skips rows with an empty name.
                    objDataRow = objDataset.Tables["Database Details"].Select("[DATABASE]<>" + checkChar(""));
                    // Each match overwrites the outputs: with rows named "A" then "B", the result
                    // is "B" with B's flag, server and user.
                    foreach (DataRow objRow in objDataRow)
                    {
                        returnvalue = objRow["DATABASE"].ToString();
                        // Convert.ToBoolean accepts "True" or "False" in any case, with
                        // surrounding spaces. Other text throws after returnvalue is already set
                        // for that row, so that name is returned alongside the earlier flag,
                        // server and user values.
                        blnIsWindows = Convert.ToBoolean(objRow["Iswindows"].ToString());
                        strServerName = objRow["SQLServerName"].ToString();
                        strUserName = objRow["SQLServerUserName"].ToString();
                    }
                }
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "FindDatabase", objException.Message);
            }
            return returnvalue;
        }

        /// <summary>
        /// Checks for specified character
        /// </summary>
        /// <param name="strChar"></param>
        /// <returns></returns>
        private static string checkChar(string strChar)
        {
            // Doubles each single quote and wraps the text in single quotes to form a literal:
            // O'Neil becomes 'O''Neil'. A null input concatenates as empty, giving ''.
            if ((strChar != null) && (strChar.Contains("'")))
            {
                strChar = strChar.Replace("'", "''");
            }
            return "'" + strChar + "'";
        }
        #endregion



        /// <summary>
        /// This method is used to initialize the log file.
        /// </summary>
        public static void InitModifierLog()
        {
            // Makes sure the activity log begins with its header. A missing file is created with
            // the header and the method returns; an existing file with zero lines is rewritten
            // with the same header; a file with any content is left alone.
            bool writeHeader = false;
            string strPath = "";
            
            try
            {
                /*Set Log File Location*/
                strPath = Product.CurrentPath("Activitylog.log", true);
                
                if (!File.Exists(strPath))
                {
                    using (StreamWriter outputFile = File.CreateText(strPath))
                    {
                        // The header holds a title, separator lines, a notice line and the machine
                        // name from Environment.MachineName.
                        outputFile.WriteLine("                        ARKWE\\9x Activitylog");
                        outputFile.WriteLine("------------------------------------------------------------------------------------------------------------");
                        outputFile.WriteLine("Copyright © 1999-2019 Northwind Labs Inc. All Rights Reserved.");
                        outputFile.WriteLine("------------------------------------------------------------------------------------------------------------");
                        outputFile.WriteLine("Current Computer   :   " + Environment.MachineName);
                        outputFile.WriteLine("------------------------------------------------------------------------------------------------------------");
                        outputFile.Close();
                    }
                    return;
                }
                // Every line is read just to test for zero lines, so an empty file is the only
                // case in which the header is rewritten.
                string[] linesText = File.ReadAllLines(Product.CurrentPath("Activitylog.log", true));
                if (linesText.Length <= 0)
                {
                    writeHeader = true;
                }
                if (writeHeader)
                {
                    // new StreamWriter(path) overwrites instead of appending, which only matters
                    // here because the file was just found to be empty.
                    var fileStream = new StreamWriter(strPath);
                        fileStream.WriteLine("                        ARKWE\\9x Activitylog");
                        fileStream.WriteLine("------------------------------------------------------------------------------------------------------------");
                        fileStream.WriteLine("Copyright © 1999-2019 Northwind Labs Inc. All Rights Reserved.");
                        fileStream.WriteLine("------------------------------------------------------------------------------------------------------------");
                        fileStream.WriteLine("Current Computer   :   " + Environment.MachineName);
                        fileStream.WriteLine("------------------------------------------------------------------------------------------------------------");
                        fileStream.Close();
                }               
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "InitModifierLog", objException.Message);
            }
        }

        /// <summary>
        /// Appends one block per VM action to the activity log: a blank line, a "&lt;Manage
        /// VMs&gt;" tag, the local time in the current culture's format, the VM name, the command
        /// text, the resource group and the subscription name.
        /// </summary>
        public static void ManageVMLogNew(string command, VMProperties objVMProperties)
        {
            string strPath = "";
            
            try
            {
                // Runs first so the header exists before the block is appended.
                InitModifierLog();
                /*Set Log File Location*/
                strPath = Product.CurrentPath("Activitylog.log", true);
                // If objVMProperties is null, the throw happens inside this using block. Disposing
                // the writer still flushes the lines written before the throw, and the exception
                // is then logged.
                using (StreamWriter sw = File.AppendText(strPath))
                {
                    sw.WriteLine("");
                    sw.WriteLine("<Manage VMs>");
                    sw.WriteLine("Date and Time: " + DateTime.Now.ToString()); 
                    sw.WriteLine("VM Name: " + objVMProperties.VMName); 
                    sw.WriteLine("Action: " + command);
                    sw.WriteLine("Resource Group: " + objVMProperties.ResourceGroup);
                    sw.WriteLine("Subscription Name: " + objVMProperties.SubscriptionName);
                    sw.Close();
                }
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ManageVMLogNew", objException.Message);
            }
        }

        /// <summary>
        /// Appends an ACL change record to the same activity log. ReportName picks the layout by
        /// exact, case-sensitive match with "AddAccessEntry", "RemoveEntry" or "ModifyEntry".
        /// </summary>
        public static void ManageACLLogNew(string ReportName, SubscriptionsCollection objTreeViewItemCollection, ObservableCollection<ListSelectedUsersandGroups> strSelectedUsersandGroups, ListOfRoles objListOfRoles, string strRemoveAccountName, string strModifyOldRole)
        {
            string strPath = "";
            
            try
            {
                // Runs before any branch, so even an unrecognized ReportName, which writes no
                // record, can still create or reset the log header.
                InitModifierLog();
                /*Set Log File Location*/
                strPath = Product.CurrentPath("Activitylog.log", true);

                #region Add Security Entry
                // Records the selected role and then one line for each entry in
                // strSelectedUsersandGroups.
                if (ReportName == "AddAccessEntry")
                {
                    using (StreamWriter sw = File.AppendText(strPath))
                    {
                        sw.WriteLine("");
                        sw.WriteLine("<Manage ACL>");
                        sw.WriteLine("Date and Time: " + DateTime.Now.ToString());
                        sw.WriteLine("Selected Resource Name: " + objTreeViewItemCollection.ContentName);
                        sw.WriteLine("Action: Add Permissions");
                        sw.WriteLine("Selected Role: " + objListOfRoles.strRoles);
                        sw.WriteLine("Accounts : ");
                        foreach (var acclist in strSelectedUsersandGroups)
                        {
                            sw.WriteLine(acclist.strSelectedUsersandGroups);
                        }
                        sw.Close();
                    }
                }
                #endregion
                #region Remove Security Entry
                else if (ReportName == "RemoveEntry")
                {
                    using (StreamWriter sw = File.AppendText(strPath))
                    {
                        sw.WriteLine("");
                        sw.WriteLine("<Manage ACL>");
                        sw.WriteLine("Date and Time: " + DateTime.Now.ToString());
                        sw.WriteLine("Selected Resource Name: " + objTreeViewItemCollection.ContentName);
                        sw.WriteLine("Action: Remove Permission");
                        // strRemoveAccountName names the removed account here and the changed
                        // account in the ModifyEntry branch.
                        sw.WriteLine("Removed Account : ");
                        sw.WriteLine(strRemoveAccountName);
                        sw.Close();
                    }
                }
                #endregion
                #region Modify Security Entry
                else if (ReportName == "ModifyEntry")
                {
                    using (StreamWriter sw = File.AppendText(strPath))
                    {
                        sw.WriteLine("");
                        sw.WriteLine("<Manage ACL>");
                        sw.WriteLine("Date and Time: " + DateTime.Now.ToString());
                        sw.WriteLine("Selected Resource Name: " + objTreeViewItemCollection.ContentName);
                        sw.WriteLine("Action: Modify Role");
                        sw.WriteLine("Account : ");
                        sw.WriteLine(strRemoveAccountName);
                        // Old and new roles share one line, for example "Old Role: Reader --> New
                        // Role: Owner".
                        sw.WriteLine("Old Role: " + strModifyOldRole + " --> New Role: " + objListOfRoles.strRoles);
                        sw.Close();
                    }
                }
                #endregion
            }
            catch (Exception objException)
            {
                LogService.WriteToLog(ERROR_LOG_COMPONENTNAME, "ManageACLLogNew", objException.Message);
            }
        }
    }
}
