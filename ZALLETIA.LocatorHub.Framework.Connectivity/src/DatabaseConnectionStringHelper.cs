/*
 * Builds and parses connection strings that start with a provider prefix ("ORACLE:", "SQLSERVER:"
 * or "SQLLITE:"). The helper keeps a user name, a password and a table of named settings for the
 * database type. Most constructors seed that table with empty defaults through
 * CreateDatabaseSpecificSettings. The parsing path also seeds the defaults first, then overwrites
 * entries from the key=value segments it finds. ConnectionAsString reverses the process: it writes
 * the prefix and the settings in a fixed order, and it encrypts everything after the prefix when
 * EncryptionOption is not None. The settings keys differ by type: DataSource for Oracle and
 * SQLite, and ServerName, DatabaseName and UseNtAuthentication for SQL Server.
 */
using System.Collections;
using System.Collections.Specialized;
using System;
using Microsoft.VisualBasic;

namespace ZALLETIA.LocatorHub.Framework.Connectivity
{

    internal class DatabaseConnectionStringHelper
    {
        /// <summary>
        /// Maps setting names to string values. Lookups use the Hashtable's default comparer, so
        /// keys are case-sensitive.
        /// </summary>
        private Hashtable _StringProperties;
        private ConnectionType _TypeOfDatabase;
        private string _UserName;
        private string _Password;

        /// <summary>
        /// Read only by ConnectionAsString. The parsing constructors never set it.
        /// </summary>
        private ObfuscateLevel _EncryptionOption;

        public DatabaseConnectionStringHelper(ConnectionType dbType, string username, string password)
        {
            _TypeOfDatabase = dbType;
            _UserName = username;
            _StringProperties = new Hashtable();
            // CreateDatabaseSpecificSettings reads _TypeOfDatabase and writes into
            // _StringProperties, so both must be assigned before this call.
            CreateDatabaseSpecificSettings();
            _Password = password;
        }

        public DatabaseConnectionStringHelper(ConnectionType dbtype)
        {
            //Minimum neccessary to test an empty connection string.
            _StringProperties = new Hashtable();
            _TypeOfDatabase = dbtype;
            _Password = "";
            _UserName = "";
            // Seeds the empty setting keys for the given type, so GetAdditionalParameter can be
            // used at once.
            CreateDatabaseSpecificSettings();
        }

        public DatabaseConnectionStringHelper(ConnectionType dbType, string username)
        {
            _TypeOfDatabase = dbType;
            _UserName = username;
            _StringProperties = new Hashtable();
            _Password = "";
            CreateDatabaseSpecificSettings();
        }

        /// <summary>
        /// Expects the text without its provider prefix, because the type is supplied separately.
        /// </summary>
        public DatabaseConnectionStringHelper(string connectionString, ConnectionType dbType)
        {
            this.ParseConnectionString(connectionString, dbType);
        }

        //Organises the connection strings into its various parts
        private void ParseConnectionString(string connectionString, ConnectionType dbType)
        {
            // Tracks whether the scan is inside double quotes. The quotes themselves are dropped
            // from the tokenizable copy.
            bool quotesFound = false;
            string finalTokenizableString = "";

            _TypeOfDatabase = dbType;
            _StringProperties = new Hashtable();
            // The defaults are seeded first, so any key absent from the string keeps its empty
            // default after parsing.
            CreateDatabaseSpecificSettings();


            //Tokenize the string by ; outside of quotes
            for (int i = 0; i <= connectionString.Length - 1; i++)
            {
                // Each double quote toggles the quoted state.
                if ((connectionString[i].ToString() == "\""))
                {
                    if (quotesFound)
                    {
                        quotesFound = false;
                    }
                    else
                    {
                        quotesFound = true;
                    }

                    // A quote that reopens right after a closing quote is kept as a literal:
                    // "a""b" becomes a"b.
                    if ((quotesFound & (i > 0)))
                    {
                        if (connectionString[i - 1].ToString() == "\"")
                        {
                            finalTokenizableString += connectionString[i].ToString();
                        }
                    }

                }
                else if ((connectionString[i].ToString() == ";") & quotesFound)
                {
                    // A semicolon inside quotes becomes a marker so that Split(';') does not cut
                    // the value; ExtractSetting turns it back into ';'. For example,
                    // password="a;b" ends as a;b.
                    finalTokenizableString += "!!!!!!!!!!SEMI_MARKER!!!!!!GZP";
                }
                else
                {
                    finalTokenizableString += connectionString[i].ToString();
                }
            }

            if (DatabaseType == ConnectionType.SqlServer)
            {
                // SQL Server starts with NT authentication off, so only an explicit Integrated
                // Security=SSPI turns it on. Convert.ToBoolean reads "false" and "False" alike.
                this.SetAdditionalParameter("UseNtAuthentication", "false");
            }


            // Each segment is matched by its trimmed, upper-cased start, so keys are
            // case-insensitive. Unknown keys are ignored, and a repeated key overwrites the
            // earlier value.
            foreach (string split in finalTokenizableString.Split(';'))
            {
                if ((this._TypeOfDatabase != ConnectionType.SqlLite))
                {
                    if (UCase(Trim(split)).StartsWith("USER ID"))
                    {
                        this.UserName = ExtractSetting(split, "USER ID");
                    }

                    if (UCase(Trim(split)).StartsWith("PASSWORD"))
                    {
                        this.Password = ExtractSetting(split, "PASSWORD");
                    }
                }


                // The user id and password are read for every database type, SQLite included.
                if (UCase(Trim(split)).StartsWith("USER ID"))
                {
                    this.UserName = ExtractSetting(split, "USER ID");
                }

                if (UCase(Trim(split)).StartsWith("PASSWORD"))
                {
                    this.Password = ExtractSetting(split, "PASSWORD");
                }




                if ((_TypeOfDatabase == ConnectionType.Oracle))
                {
                    if ((UCase(Trim(split)).StartsWith("DATA SOURCE")))
                    {
                        // For Oracle, DATA SOURCE is stored under DataSource.
                        this.SetAdditionalParameter("DataSource", ExtractSetting(split, "DATA SOURCE"));
                    }
                }
                else if ((_TypeOfDatabase == ConnectionType.SqlServer))
                {
                    if ((UCase(Trim(split)).StartsWith("DATA SOURCE")))
                    {
                        // For SQL Server, DATA SOURCE is stored under ServerName and INITIAL
                        // CATALOG under DatabaseName.
                        this.SetAdditionalParameter("ServerName", ExtractSetting(split, "DATA SOURCE"));
                    }

                    if ((UCase(Trim(split)).StartsWith("INITIAL CATALOG")))
                    {
                        this.SetAdditionalParameter("DatabaseName", ExtractSetting(split, "INITIAL CATALOG"));
                    }

                    // Only the value SSPI, compared case-insensitively, turns NT authentication
                    // on. Any other value, such as true, leaves it false.
                    if ((UCase(Trim(split)).StartsWith("INTEGRATED SECURITY") && UCase(Trim(ExtractSetting(split, "INTEGRATED SECURITY"))) == "SSPI"))
                    {
                        this.SetAdditionalParameter("UseNtAuthentication", "true");
                    }
                }
                else if ((_TypeOfDatabase == ConnectionType.SqlLite))
                {
                    if ((UCase(Trim(split)).StartsWith("DATA SOURCE")))
                    {
                        this.SetAdditionalParameter("DataSource", ExtractSetting(split, "DATA SOURCE"));
                    }
                }
            }


        }


        //Copy Constructor

        public DatabaseConnectionStringHelper(DatabaseConnectionStringHelper inCopy)
        {
            // Builds a new table so that later SetAdditionalParameter calls on the copy do not
            // touch the source.
            _StringProperties = new Hashtable();
            _Password = inCopy._Password;
            _TypeOfDatabase = inCopy._TypeOfDatabase;
            _UserName = inCopy._UserName;

            foreach (string lKey in inCopy._StringProperties.Keys)
            {
                _StringProperties.Add(lKey, inCopy._StringProperties[lKey]);
            }

        }
        /// <summary>
        /// The prefix is matched case-insensitively on the trimmed text, and exactly its length is
        /// cut off: 7 for ORACLE:, 10 for SQLSERVER: and 8 for SQLLITE:. "sqlserver: data source=x"
        /// therefore parses " data source=x". Any other prefix throws NotSupportedException.
        /// </summary>
        public DatabaseConnectionStringHelper(string inConnectionString)
        {
            if ((inConnectionString.ToUpper().Trim().StartsWith("ORACLE:")))
            {
                this.ParseConnectionString(inConnectionString.Trim().Substring(7), ConnectionType.Oracle);
            }
            else if ((inConnectionString.ToUpper().Trim().StartsWith("SQLSERVER:")))
            {
                this.ParseConnectionString(inConnectionString.Trim().Substring(10), ConnectionType.SqlServer);
            }
            else if ((inConnectionString.ToUpper().Trim().StartsWith("SQLLITE:")))
            {
                this.ParseConnectionString(inConnectionString.Trim().Substring(8), ConnectionType.SqlLite);
            }
            else
            {
                throw new System.NotSupportedException();
            }
        }


        /// <summary>
        /// Defaults to SQL Server with empty credentials and seeded settings.
        /// </summary>
        public DatabaseConnectionStringHelper()
        {
            try
            {
                _StringProperties = new Hashtable();
                _TypeOfDatabase = ConnectionType.SqlServer;
                _Password = "";
                _UserName = "";
                CreateDatabaseSpecificSettings();
            }
            catch (Exception)
            {

            }
        }

        //Creates a hash table for the DB Type
        public void CreateDatabaseSpecificSettings()
        {

            // Uses Hashtable.Add, so calling this a second time on the same table throws
            // ArgumentException for the duplicate keys. Only SetAdditionalParameter can replace a
            // value.
            if ((_TypeOfDatabase == ConnectionType.Oracle))
            {
                _StringProperties.Add("DataSource", "");
            }
            else if ((_TypeOfDatabase == ConnectionType.SqlServer))
            {
                //Microsoft SQL Server
                this._StringProperties.Add("ServerName", "");
                this._StringProperties.Add("DatabaseName", "");
                // Stored as text. ConnectionAsString reads it with Convert.ToBoolean, which
                // accepts any casing of True or False.
                this._StringProperties.Add("UseNtAuthentication", "False");
            }
            else if ((_TypeOfDatabase == ConnectionType.SqlLite))
            {

                this._StringProperties.Add("DataSource", "");

            }
        }

        //This method evaluates two dBConnection objects to determine if they point to the same connection.
        //When the two are the same true is returned., false otherwise
        public bool IsSameConnection(DatabaseConnectionStringHelper otherConnection)
        {
            // Two helpers match when their generated strings are equal after trimming and
            // upper-casing. User, password and settings all count. When encryption is set, the
            // encrypted text is what gets compared.
            if (otherConnection == null)
            {
                return false;
            }

            if ((UCase(Trim(this.ConnectionAsString())) == UCase(Trim(otherConnection.ConnectionAsString()))))
            {
                return true;
            }
            else
            {
                return false;
            }


        }
        public ConnectionType DatabaseType
        {
            get { return _TypeOfDatabase; }
        }
        public string UserName
        {
            get { return _UserName; }
            set { _UserName = value; }
        }
        public string Password
        {
            get { return _Password; }
            set { _Password = value; }
        }

        public string GetAdditionalParameter(string paramName)
        {
            // A missing name returns an empty string, never null.
            if (_StringProperties.ContainsKey(paramName))
            {
                return Convert.ToString(_StringProperties[paramName]);
            }
            else
            {
                return "";
            }
        }

        public void SetAdditionalParameter(string paramName, string invalue)
        {
            // Remove does nothing for an absent key, so this pair acts as insert-or-replace for
            // any name, not only the seeded ones.
            _StringProperties.Remove(paramName);
            _StringProperties.Add(paramName, invalue);
        }

        public StringCollection ParameterNames
        {
            get
            {
                // Returns a snapshot copy, so adding names to it does not change the helper.
                // Hashtable key order is not defined.
                StringCollection retVal = new StringCollection();
                foreach (string lKey in _StringProperties.Keys)
                {
                    retVal.Add(lKey);
                }
                return retVal;
            }
        }


        private string Trim(string instring)
        {
            return instring.Trim();
        }
        private string UCase(string instring)
        {
            return instring.ToUpper();
        }



        /// <summary>
        /// The caller must already have matched the prefix, because exactly prefix.Length
        /// characters are removed. " User Id = scott " becomes "User Id = scott", then "= scott",
        /// then " scott". The space after '=' is kept, and ConnectionAsString trims it later.
        /// </summary>
        private string ExtractSetting(string thephrase, string prefix)
        {
            thephrase = Trim(thephrase);
            thephrase = Trim(thephrase.Remove(0, prefix.Length));
            if (thephrase.StartsWith("="))
            {
                thephrase = thephrase.Remove(0, 1);
            }

            // Restores every quoted semicolon marker to ';', matching case-insensitively from the
            // first character.
            return Strings.Replace(thephrase, "!!!!!!!!!!SEMI_MARKER!!!!!!GZP", ";", 1, -1, CompareMethod.Text);
        }


        internal ObfuscateLevel EncryptionOption
        {
            get { return this._EncryptionOption; }
            set { _EncryptionOption = value; }
        }

        public string ConnectionAsString()
        {
            var name = string.Empty;

            switch (this._TypeOfDatabase)
            {
                case ConnectionType.Oracle:
                    // Oracle output always includes the user id and password, for example "ORACLE:
                    // user id=u;password=p;data source=db".
                    name = "ORACLE: user id=" + Trim(this._UserName) + ";password=" + Trim(this._Password) + ";data source=" + Trim(Convert.ToString(_StringProperties["DataSource"]));
                    break;
                case ConnectionType.SqlServer:

                    // Convert.ToBoolean throws FormatException if UseNtAuthentication was set to
                    // text that is not a boolean.
                    if (Convert.ToBoolean(_StringProperties["UseNtAuthentication"]))
                    {
                        // With integrated security the user id and password are left out of the
                        // string.
                        name = "SQLSERVER: Integrated Security=SSPI;initial catalog=" + Trim(Convert.ToString(_StringProperties["DatabaseName"])) + ";data source=" + Trim(Convert.ToString(_StringProperties["ServerName"]));
                    }
                    else
                    {
                        name = "SQLSERVER: user id=" + Trim(this._UserName) + ";password=" + Trim(this._Password) + ";initial catalog=" + Trim(Convert.ToString(_StringProperties["DatabaseName"])) + ";data source=" + Trim(Convert.ToString (_StringProperties["ServerName"]));

                    }

                    break;
                case ConnectionType.SqlLite:

                    //add coorect params for password decrypting
                    if ((!string.IsNullOrEmpty(this.Password)))
                    {
                        name = "SQLLITE: data source=:cerod:" + Password + ":" + Trim(Convert.ToString(_StringProperties["DataSource"])) + ";  FailIfMissing=True; Synchronous=Full;  Page Size=4096; Cache Size=8000; Legacy Format=False; Pooling=True;";
                    }
                    else
                    {
                        name = "SQLLITE: data source=" + Trim(Convert.ToString(_StringProperties["DataSource"])) + ";  FailIfMissing=True; Synchronous=Full;  Page Size=4096; Cache Size=8000; Legacy Format=False; Pooling=True";
                    }
                    break;
            }

            if (this.EncryptionOption != ObfuscateLevel.None)
            {
                name = ObfuscatedConnectionStringHelper.EncryptConnectionString(name,this.EncryptionOption);
            }

            return name;
        }
    }
}
