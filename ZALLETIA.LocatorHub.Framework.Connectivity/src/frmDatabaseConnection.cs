/*
 * Lets the user edit and test a database connection string for a DataConnectionDialog binding. The
 * constructor that takes a binding rebuilds the allowed tabs, decrypts or parses the saved string
 * and fills the matching tab. OK validates the selected tab, builds a new string with the chosen
 * protection level and opens a test connection; the string is written back to the binding only if
 * that succeeds. SQL Server instance and database names come from two BackgroundWorkers. The Enter
 * handlers copy inputs into private properties and start the workers, DoWork returns a list, and
 * the completion handlers fill the combos on the UI thread and update the listed and loading
 * flags. Any change to the server or credentials clears the database list so that it is fetched
 * again.
 */
namespace ZALLETIA.LocatorHub.Framework.Connectivity
{
	#region                       Imports

#pragma warning disable 0105
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Data.OleDb;
	using System.Diagnostics.CodeAnalysis;
	using System.Drawing;
	using System.IO;
	using System.Windows.Forms;

	#endregion

	#region                    Sql Connection xmlns

	using System.Data.Sql;
	using System.Data.SqlClient;

	#endregion

#pragma warning restore 0105

	/// <summary>
	/// A modal dialog. A DialogResult of OK means the binding's ConnectionString has been replaced
	/// with a string that opened successfully.
	/// </summary>
	internal class frmDatabaseConnection : Form
	{

		/// <summary>
		/// The message used when a required field on the selected tab is blank. STR_FAIL is the
		/// caption of every validation and connection error box in butOK_Click.
		/// </summary>
		private const string STR_MANDATORY = "Please complete all the required connection details.";
		private const string STR_FAIL = "Connection Failed";
		/// <summary>
		/// Shown both for an empty embedded path and for a path to a file that does not exist.
		/// </summary>
		private const string STR_VALIDFILE = "Please provide a valid File Path";

		/// <summary>
		/// The parsed form of the binding's saved string. It is set once in SetBindingConfiguration
		/// and read only by ConfigureView; butOK_Click builds a new helper rather than editing this
		/// one.
		/// </summary>
		private DatabaseConnectionStringHelper _ConnectionString;
		/// <summary>
		/// Supplies the allowed types and the saved string, and receives the new string on OK. It
		/// stays null with the parameterless constructor, so SetBindingConfiguration and
		/// butOK_Click depend on the other constructor having been used.
		/// </summary>
		private DataConnectionDialog _Binding;

		#region                     ' Constructors '


		/// <summary>
		/// Builds the controls only. No tabs are filtered and no saved connection is loaded.
		/// </summary>
		public frmDatabaseConnection()
		{
			// This call is required by the Windows Form Designer.
			InitializeComponent();
		}

		/// <summary>
		/// SetBindingConfiguration must run after InitializeComponent, because it removes and
		/// re-adds the tab pages the designer creates.
		/// </summary>
		public frmDatabaseConnection(DataConnectionDialog inBinding)
		{
			// This call is required by the Windows Form Designer.
			InitializeComponent();

			_Binding = inBinding;
			SetBindingConfiguration();
		}

		#endregion

		#region                    '' Properties ''

		private bool _CancelOnShow;
		/// <summary>
		/// Set only when the user cancels the decryption warning, and read only by OnShown.
		/// </summary>
		internal bool CancelOnShow
		{
			get { return _CancelOnShow; }
			private set { _CancelOnShow = value; }
		}

		private bool _DatabasesServersListed;
		/// <summary>
		/// Becomes true once a server search returns a list and is never cleared, so the network is
		/// searched at most once per dialog.
		/// </summary>
		private bool DatabaseServersListed {
            get { return _DatabasesServersListed; }
            set { _DatabasesServersListed = value; }
        }

        private bool _DatabasesListed;
        /// <summary>
        /// True after a database lookup completes, whether it succeeded or not.
        /// HandleCriteriaChanged clears it, and ConfigureView waits until it is set.
        /// </summary>
        private bool DatabasesListed
        {
            get { return _DatabasesListed; }
            set { _DatabasesListed = value; }
        }

        private bool _DatabasesLoading;
        /// <summary>
        /// True while the database worker runs. It prevents a second RunWorkerAsync call, which
        /// BackgroundWorker rejects while busy.
        /// </summary>
        private bool DatabasesLoading
        {
            get { return _DatabasesLoading; }
            set { _DatabasesLoading = value; }
        }

        private bool _ServersLoading;
        /// <summary>
        /// The server-search counterpart of DatabasesLoading. It is cleared only when a non-null
        /// list arrives.
        /// </summary>
        private bool ServersLoading
        {
            get { return _ServersLoading; }
            set { _ServersLoading = value; }
        }

        private string _CurrentDatabaseName;
        /// <summary>
        /// Holds the server name copied from cboSqlServer, not a database name, so that the worker
        /// thread never reads the control.
        /// </summary>
        private string CurrentDatabaseName
        {
            get { return _CurrentDatabaseName; }
            set { _CurrentDatabaseName = value; }
        }

        private string _CurrentUsername;
        /// <summary>
        /// Snapshot of the SQL user name for the worker. It is ignored when UseNTAuthentication is
        /// true.
        /// </summary>
        private string CurrentUsername
        {
            get { return _CurrentUsername; }
            set { _CurrentUsername = value; }
        }

        private string _CurrentPassword;
        /// <summary>
        /// Snapshot of the SQL password for the worker. It is ignored when UseNTAuthentication is
        /// true.
        /// </summary>
        private string CurrentPassword
        {
            get { return _CurrentPassword; }
            set { _CurrentPassword = value; }
        }

        private bool _UseNTAuthentication;
        /// <summary>
        /// Chooses between ListSqlDatabasesUsingNtLogin and ListSqlDatabases in
        /// PopulateSqlDatabases.
        /// </summary>
        private bool UseNTAuthentication
        {
            get { return _UseNTAuthentication; }
            set { _UseNTAuthentication = value; }
        }

        /// <summary>
        /// Rebuilds the tab set from the allowed connection types, then loads any saved connection
        /// string into the controls. Tabs are re-added in the order SQL Server, Oracle, Embedded,
        /// so a tab's index depends on which types are allowed.
        /// </summary>
        private void SetBindingConfiguration()
        {
            // suspend form display
            tabDatabase.Visible = false;

            // All three tabs are removed first so that only the allowed ones come back, and always
            // in the same order.
            tabDatabase.TabPages.Remove(tabOracle);
            tabDatabase.TabPages.Remove(tabSqlServer);
            tabDatabase.TabPages.Remove(tabSqlLite);

            // Each type is a flag bit in AllowedDatabaseConnectionTypes. For example, SqlServer |
            // SqlLite shows SQL Server at index 0 and Embedded at index 1, with no Oracle tab.
            if ((_Binding.AllowedDatabaseConnectionTypes & ConnectionOpenDatabaseTypes.SqlServer) == ConnectionOpenDatabaseTypes.SqlServer)
            {
                tabDatabase.TabPages.Add(tabSqlServer);
            }

            if ((_Binding.AllowedDatabaseConnectionTypes & ConnectionOpenDatabaseTypes.Oracle) == ConnectionOpenDatabaseTypes.Oracle)
            {
                tabDatabase.TabPages.Add(tabOracle);
            }

            if ((_Binding.AllowedDatabaseConnectionTypes & ConnectionOpenDatabaseTypes.SqlLite) == ConnectionOpenDatabaseTypes.SqlLite)
            {
                tabDatabase.TabPages.Add(tabSqlLite);
            }

            // resume form display
            tabDatabase.Visible = true;

            // decode connection object
            if (String.IsNullOrEmpty(_Binding.ConnectionString) == false)
            {
                // The selected protection level is taken from the stored string itself. The enum
                // value is cast straight to a combo index, so the enum order must match the items
                // None, Basic, User, Machine.
                if (ObfuscatedConnectionStringHelper.IsEncrypted(_Binding.ConnectionString))
                {
                    // Try and decrypt the connection creds
                    securityComboBox.SelectedIndex = (int)ObfuscatedConnectionStringHelper.GetObfuscateOption(_Binding.ConnectionString);


                    try
                    {

                        _ConnectionString = new DatabaseConnectionStringHelper(ObfuscatedConnectionStringHelper.DecryptConnectionString(_Binding.ConnectionString));
                    }
                    catch (ObfuscatedConnectionStringException)
                    {
                        // Decryption falied

                        DialogResult res = MessageBox.Show("Unable to decrypt connection string.\r\nThe connection string is invalid for this user or machine or otherwise corrupted.\r\n All details will be cleared from the connection dialog.", "Invalid Encription String",MessageBoxButtons.OKCancel,MessageBoxIcon.Warning);
                        // OK keeps the dialog open with empty details and protection reset to
                        // None. Cancel cannot close the form from inside the constructor, so it
                        // only sets CancelOnShow, and OnShown then closes the form.
                        if (res == DialogResult.OK) {
                            securityComboBox.SelectedIndex = 0;
                            _ConnectionString = new DatabaseConnectionStringHelper();
                        }
                        else {
                            CancelOnShow = true;
                            _ConnectionString = new DatabaseConnectionStringHelper();
                        }
                    }
                }
                else
                {
                    // A plain-text string is loaded as it is, and the protection combo shows None.
                    securityComboBox.SelectedIndex = 0;
                    _ConnectionString = new DatabaseConnectionStringHelper(_Binding.ConnectionString);
                }

            }
            else
            {
                // With no saved string an empty helper is used. ConfigureView fills a tab only
                // when its DatabaseType is one of the three types it checks.
                securityComboBox.SelectedIndex = 0;
                _ConnectionString = new DatabaseConnectionStringHelper();
            }
            
            // Must come last, because it selects tabs by index in the rebuilt set and reads
            // _ConnectionString.
            ConfigureView();

        }

        /// <summary>
        /// Runs once the form is visible. This is the earliest point where a cancel decided during
        /// construction can close the dialog with a Cancel result.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            if (CancelOnShow == true)
            {
                // Setting DialogResult before Close makes ShowDialog return Cancel to the caller.
                DialogResult = DialogResult.Cancel;
                Close();
            }
            
        }

        /// <summary>
        /// Copies the parsed connection into the tab that matches its type. Each SelectedIndex
        /// value assumes all three tabs are present in their rebuilt order.
        /// </summary>
        private void ConfigureView()
        {
            // Oracle keeps its source under the "DataSource" parameter, the same key butOK_Click
            // writes for Oracle.
            if (_ConnectionString.DatabaseType == ConnectionType.Oracle)
            {
                // select the oracle tab
                tabDatabase.SelectedIndex = 1;
                // populate the details
                txtOracleSource.Text = _ConnectionString.GetAdditionalParameter("DataSource");
                txtOracleUserName.Text = _ConnectionString.UserName;
                txtOraclePassword.Text = _ConnectionString.Password;
            }
            else
            {
                if (_ConnectionString.DatabaseType == ConnectionType.SqlLite)
                {
                    // select the SqlLite Tab
                    tabDatabase.SelectedIndex = 2;
                    // populate the details
                    string dataSource = _ConnectionString.GetAdditionalParameter("DataSource");

                    // Embedded sources in the form ":cerod:password:dbname" carry the database
                    // password. Splitting into at most 3 parts keeps any later colons inside the
                    // name. For example, ":cerod:abc:C:\x.dbc" gives "cerod", "abc" and
                    // "C:\x.dbc".
                    if (dataSource.StartsWith(":cerod:"))
                    {
                        // This is an encrypted database
                        // :cerod:password:dbname
                        // where the password is the encrypted db password
                        // or the default password if there is no password

                        var items = dataSource.Split(new char[] { ':' }, 3, StringSplitOptions.RemoveEmptyEntries);
                        // The settings are now:
                        // 0 = "cerod"
                        // 1 = password
                        // 2 = dbname

                        // Set the Password
                        var pw = items[1];
                        // set the Database name
                        dataSource = items[2];

                        // "LocatorHub" is the password butOK_Click writes when Default is chosen,
                        // so seeing it here means the Default option was used.
                        if (pw == "LocatorHub") {
                            radioButtonCerodDefaultPassword.Checked = true;
                        }
                        else
                        {
                            // Any password other than the fixed default selects the custom option.
                            // The radio button's CheckedChanged handler then enables the password
                            // box.
                            radioButtonCerodPassword.Checked = true;
                            textBoxCerodPassword.Text = pw;
                        }
                    }
                    
                    // Setting the path also fires txtSqlLitePath_TextChanged, which enables the
                    // password panel only for a .dbc path.
                    txtSqlLitePath.Text = dataSource;
                    
                }
                else if (_ConnectionString.DatabaseType == ConnectionType.SqlServer)
                {
                    // select the sql tab
                    tabDatabase.SelectedIndex = 0;
                    // populate the details
                    cboSqlServer.Text = _ConnectionString.GetAdditionalParameter("ServerName");
                    // Each assignment here fires a TextChanged or CheckedChanged handler that
                    // calls HandleCriteriaChanged. That clears the database list and
                    // DatabasesListed before the lookup below starts.
                    txtSqlUserName.Text = _ConnectionString.UserName;
                    txtSqlPassword.Text = _ConnectionString.Password;
                    // butOK_Click stores this flag as "True" or "False" through Convert.ToString.
                    // Checking radUseNt unchecks radUseSql, because both radio buttons sit on the
                    // same tab page.
                    radUseNt.Checked = Convert.ToBoolean(_ConnectionString.GetAdditionalParameter("UseNtAuthentication"));

                    // Database names are fetched only when a server is given and either a user
                    // name is given or NT authentication is chosen.
                    if (((cboSqlServer.Text.Trim() != "") & ((txtSqlUserName.Text.Trim() != "") | radUseNt.Checked)))
                    {
                        // Starts the background lookup. The loop then pumps messages, because the
                        // completion handler runs on this UI thread and is the only place that
                        // sets DatabasesListed. Without DoEvents the loop would never end.
                        cboDatabase_Enter(null, null);
                        while ((DatabasesListed == false))
                        {
                            Application.DoEvents();
                        }

                        // Selects the saved database by a case-insensitive, trimmed match. If no
                        // name matches, the database box stays empty.
                        for (int i = 0; (i <= (cboDatabase.Items.Count - 1)); i++)
                        {
                            if (Convert.ToString(cboDatabase.Items[i]).Trim().ToUpper() == _ConnectionString.GetAdditionalParameter("DatabaseName").Trim().ToUpper())
                            {
                                // cboDatabase is a DropDownList, so setting Text selects the
                                // matching item rather than typing free text.
                                cboDatabase.Text = Convert.ToString(cboDatabase.Items[i]);
                                break;
                            }
                        }
                    }
                }
            }

            // User name and password are editable only with SQL Server authentication.
            txtSqlUserName.Enabled = radUseSql.Checked;
            txtSqlPassword.Enabled = radUseSql.Checked;
        }

    #endregion

	#region              ' Control Event Handlers '

		/// <summary>
		/// The designer also gives butCancel a Cancel DialogResult and makes it the form's
		/// CancelButton, so Escape comes here as well.
		/// </summary>
		private void butCancel_Click(object sender, EventArgs e)
		{
			DialogResult = DialogResult.Cancel;
			this.Close();
		}

		/// <summary>
		/// Checks only the selected tab. Each failed check shows a message and returns, which
		/// leaves the dialog open and the binding unchanged.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
		private void butOK_Click(object sender, EventArgs e)
		{
			DatabaseConnectionStringHelper cs = null;

			// Tabs are matched by control Name, so renaming a tab in the designer silently
			// bypasses its validation.
			if (tabDatabase.SelectedTab.Name == "tabOracle")
			{
                // A data source and a user name are required. An empty Oracle password is
                // accepted.
                if ((txtOracleSource.Text.Trim() == "") | (txtOracleUserName.Text.Trim() == ""))
                {
                    MessageBox.Show(this, STR_MANDATORY,STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                cs = new DatabaseConnectionStringHelper(ConnectionType.Oracle, txtOracleUserName.Text, txtOraclePassword.Text);
				// The same key ConfigureView reads when it loads an Oracle string.
				cs.SetAdditionalParameter("DataSource", txtOracleSource.Text);
			}
			else if (tabDatabase.SelectedTab.Name == "tabSqlLite")
			{
				if (txtSqlLitePath.Text.Trim() == "")
				{
                    MessageBox.Show(STR_VALIDFILE, STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
				}

                // An existing file is required. The test connection below would otherwise create
                // or fail on a missing file.
                if (File.Exists(txtSqlLitePath.Text) == false)
                {
                    MessageBox.Show(STR_VALIDFILE, STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                // The embedded type carries no user name. Password is set below, and only for .dbc
                // files.
                cs = new DatabaseConnectionStringHelper(ConnectionType.SqlLite, "", "");
                cs.SetAdditionalParameter("DataSource", txtSqlLitePath.Text);

                // Only .dbc files, matched case-insensitively, carry a password. Default stores
                // the fixed password that ConfigureView recognises when reading it back.
                if (txtSqlLitePath.Text.ToLower().EndsWith(".dbc")) {

                    if (this.radioButtonCerodDefaultPassword.Checked) {
                        cs.Password = "LocatorHub";
                    }
                    else {
                        cs.Password = textBoxCerodPassword.Text;

                        // Only an empty custom password is rejected. A password made only of
                        // spaces passes.
                        if (string.IsNullOrEmpty(cs.Password)) {
                            MessageBox.Show("Please provide a password", STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                            return;
                        }
                    }
                }

			}
			else if (tabDatabase.SelectedTab.Name == "tabSqlServer")
            {
                // SQL Server needs a server name, a user name unless NT authentication is chosen,
                // and a database chosen from the list.
                if ((cboSqlServer.Text.Trim() == ""))
                {
                    MessageBox.Show(this, STR_MANDATORY, STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                if (radUseNt.Checked == false)
                {
                    if ((txtSqlUserName.Text.Trim() == ""))
                    {
                        MessageBox.Show(this, STR_MANDATORY, STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                        return;
                    }
                }

                // Because cboDatabase is a DropDownList, its Text stays empty until a list item
                // has been selected.
                if (cboDatabase.Text == "")
                {
                    MessageBox.Show(this, STR_MANDATORY, STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                // The user name and password are stored even when NT authentication is chosen. The
                // flag saved beside them tells which mode applies.
                cs = new DatabaseConnectionStringHelper(ConnectionType.SqlServer, txtSqlUserName.Text, txtSqlPassword.Text);
                // Written as "True" or "False", the form ConfigureView converts back with
                // Convert.ToBoolean.
                cs.SetAdditionalParameter("UseNtAuthentication", Convert.ToString(radUseNt.Checked));
                cs.SetAdditionalParameter("ServerName", cboSqlServer.Text);
                cs.SetAdditionalParameter("DatabaseName", cboDatabase.Text);
            }

            // Set the encryption
            try {
                var type = typeof(ObfuscateLevel);
                // The level is the first word of the combo text. For example, "User - Limit to
                // current user" parses to "User". If parsing fails, the exception is swallowed and
                // the helper keeps its default option.
                var level = (ObfuscateLevel)Enum.Parse(type, securityComboBox.Text.Split(new char[] { ' ' },2)[0]);
                cs.EncryptionOption = level;
            }
            catch { }

            // open the connection and check the details	
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            
            try
            {
                // The connection must open before the dialog accepts. On failure the dialog stays
                // open and the binding is left unchanged.
                DataConnection.OpenDatabaseConnection(cs.ConnectionAsString());
            }
            catch (Exception ex)
            {
                // Failures on a .dbc file are reported as a likely password problem instead of
                // showing the raw exception message.
                if((tabDatabase.SelectedTab.Name == "tabSqlLite") && txtSqlLitePath.Text.ToLower().EndsWith(".dbc")){
                    System.Windows.Forms.MessageBox.Show(this, "Unable to connect to embedded database.\n Please check that the password is valid.", STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                else {
                    System.Windows.Forms.MessageBox.Show(this, "Failed to connect: " + "\n" + ex.Message, STR_FAIL, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
            }


            // The binding receives the string only after a successful test. The string includes
            // the chosen protection level.
            DialogResult = DialogResult.OK;
			_Binding.ConnectionString = cs.ConnectionAsString();
			// Close ends ShowDialog with the OK result set above. That is the only path to OK,
			// since butOK has no DialogResult of its own.
			this.Close();
		}

		#endregion

		#region            ' Other Event Handlers '

		/// <summary>
		/// radUseNt has no handler of its own. Because the two radio buttons form one group, this
		/// event fires on every switch between the two modes.
		/// </summary>
		private void radUseSql_CheckedChanged(object sender, EventArgs e)
		{
			HandleCriteriaChanged();
		}

		private void cboSqlServer_TextChanged(object sender, EventArgs e)
		{
			HandleCriteriaChanged();
		}

		private void txtSqlUserName_TextChanged(object sender, EventArgs e)
		{
			HandleCriteriaChanged();
		}

		/// <summary>
		/// A new password invalidates a list fetched with the old one, so it resets the list like
		/// the other inputs do.
		/// </summary>
		private void txtSqlPassword_TextChanged(object sender, EventArgs e)
		{
			HandleCriteriaChanged();
		}

                
                #endregion

                #region          ' Back Ground Worker Event Handlers '

		/// <summary>
		/// Snapshots the server and credentials into fields, because the worker thread must not
		/// read controls. The two flags stop a second lookup from starting while one is running or
		/// after the list is already filled.
		/// </summary>
		private void cboDatabase_Enter(object sender, EventArgs e)
		{
            try
            {
                // The non-short-circuit & evaluates both flags, and a lookup starts only when
                // neither is set. ConfigureView calls this with null arguments, which are not
                // used.
                if (DatabasesListed == false & DatabasesLoading == false)
                {
                    DatabasesLoading = true;
                    CurrentDatabaseName = cboSqlServer.Text;
                    UseNTAuthentication = radUseNt.Checked;
                    CurrentUsername = txtSqlUserName.Text;
                    CurrentPassword = txtSqlPassword.Text;
                    // This placeholder is shown until the completion handler clears the items.
                    cboDatabase.Items.Add("Connecting to Database Please Wait....");
                    // DoWork runs PopulateSqlDatabases on a pool thread, and RunWorkerCompleted
                    // brings the result back to the UI thread.
                    populateDatabaseNamesThread.RunWorkerAsync();
                }
            }
            catch (Exception)
            {
            }

		}

		/// <summary>
		/// The network search for servers runs only once per dialog, on the first time the server
		/// box gets focus.
		/// </summary>
		private void cboSqlServer_Enter(object sender, EventArgs e)
		{
            try
            {
                if (DatabaseServersListed == false & ServersLoading == false)
                {
                    ServersLoading = true;
                    // This placeholder stays in the list until a non-null result replaces the
                    // items.
                    cboSqlServer.Items.Add("Searching Network Please Wait....");
                    populateDatabaseThread.RunWorkerAsync();
                }
            }
            catch (Exception)
            {
            }
                
        }

		/// <summary>
		/// Runs on the worker thread. Any failure returns null, which leaves the server list as it
		/// was.
		/// </summary>
		private List<string> PopulateSqlServers()
		{
			List<string> servers = null;
			try
			{
				Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
				if (DatabaseServersListed == false)
				{
					servers = GetSqlServerDataList();

				}
            }
			catch
			{
			}
			finally
			{
				Cursor.Current = System.Windows.Forms.Cursors.Default;
			}
			return servers;
		}

		/// <summary>
		/// Runs on the worker thread and uses only the snapshotted fields. Returns null if listing
		/// is already done, or if it fails before a list exists.
		/// </summary>
		private List<string> PopulateSqlDatabases()
		{
			List<string> databases = null;
			try
			{
				Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;

				if (DatabasesListed == false)
				{
					// The server name is passed from CurrentDatabaseName. Only the snapshotted
					// values are read, never the controls.
					if (UseNTAuthentication)
						databases = ListSqlDatabasesUsingNtLogin(CurrentDatabaseName);
					else
						databases = ListSqlDatabases(CurrentDatabaseName, CurrentUsername, CurrentPassword);

				}

			}
            catch
			{
			}
			finally
			{
				Cursor.Current = System.Windows.Forms.Cursors.Default;
			}

			return databases;
		}

		#endregion

		#region            ' Private Functions'

		/// <summary>
		/// Any change to server or credentials invalidates the database list. Clearing
		/// DatabasesListed makes the next focus on the database box fetch the names again.
		/// </summary>
		private void HandleCriteriaChanged()
		{
			// Keeps the credential boxes enabled only under SQL authentication, as ConfigureView
			// does after loading.
			txtSqlUserName.Enabled = radUseSql.Checked;
			txtSqlPassword.Enabled = radUseSql.Checked;

			// Clearing both Text and Items drops any selected database, so butOK_Click will
			// require a new choice from a fresh list.
			cboDatabase.Text = "";
			DatabasesListed = false;
			cboDatabase.Items.Clear();
		}

		/// <summary>
		/// Broadcasts for SQL Server instances on the network, which can take several seconds. That
		/// is why it runs off the UI thread.
		/// </summary>
		private List<string> GetSqlServerDataList()
		{
			List<string> dataList = new List<string>();

			SqlDataSourceEnumerator enumerator = SqlDataSourceEnumerator.Instance;
			DataTable dataTable = enumerator.GetDataSources();
			foreach (DataRow row in dataTable.Rows)
			{
				// A default instance has an empty InstanceName and is listed by its server name
				// alone. A named instance becomes "server\instance", so SRV1 with SQLEXPRESS gives
				// SRV1\SQLEXPRESS.
				string instanceName = row["InstanceName"].ToString();
				dataList.Add(String.IsNullOrEmpty(instanceName) ? row["ServerName"].ToString() : row["ServerName"].ToString() + "\\" + instanceName);
				dataList.Sort();
			}
			return dataList;
		}

		/// <summary>
		/// Lists databases through the master catalog using SQL authentication. A null argument
		/// becomes an empty value. Any failure returns an empty list instead of throwing.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
		public List<string> ListSqlDatabases(string server, string UserName, string Password)
		{
			List<string> dataList = new List<string>();

			SqlConnection connection = new SqlConnection();
			SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
			builder.UserID = UserName ?? "";
			builder.Password = Password ?? "";
			// sysdatabases is read from master, so the initial catalog is fixed to master whatever
			// database the user picks later.
			builder.InitialCatalog = "master";
			builder.DataSource = server ?? "";
			connection.ConnectionString = builder.ConnectionString;
			try
			{
				connection.Open();

				// Set up a command with the given query and associate
				// this with the current connection.

				SqlCommand command = connection.CreateCommand();
				// Returns every database name on the server, system databases included, in name
				// order.
				command.CommandText = " SELECT name from sysdatabases ORDER BY NAME ASC ";

				// Execute the command and use a DataReader to display the
				// databases.

				SqlDataReader dbreader = command.ExecuteReader();
				while (dbreader.Read())
				{
					dataList.Add(Convert.ToString(dbreader[0]));
				}

				dbreader.Close();
				dbreader = null;
				// List.Sort uses the culture-aware string comparer, so the final order can differ
				// from the server's ORDER BY collation.
				dataList.Sort();
			}
			catch
			{
				// Clearing on failure discards rows already read, so a caller gets either a full
				// list or an empty one.
				dataList.Clear();
			}


			return dataList;
		}

		/// <summary>
		/// Same as ListSqlDatabases but with integrated Windows security, so no user name or
		/// password is sent.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
		public List<string> ListSqlDatabasesUsingNtLogin(string server)
		{
			List<string> dataList = new List<string>();

			SqlConnection connection = new SqlConnection();
			SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
			// Connects as the Windows account the application runs under, with no user name or
			// password in the string.
			builder.IntegratedSecurity = true;
			builder.InitialCatalog = "master";
			builder.DataSource = server ?? "";
			connection.ConnectionString = builder.ConnectionString;
			try
			{
				connection.Open();

				// Set up a command with the given query and associate
				// this with the current connection.

				SqlCommand command = connection.CreateCommand();
				command.CommandText = " SELECT name from sysdatabases ORDER BY NAME ASC ";

				// Execute the command and use a DataReader to display the
				// databases.

				SqlDataReader dbreader = command.ExecuteReader();
				while (dbreader.Read())
				{
					dataList.Add(Convert.ToString(dbreader[0]));
				}

				dbreader.Close();
				dbreader = null;
				dataList.Sort();
			}
			catch
			{
				// The same all-or-nothing result as ListSqlDatabases: an error after some rows
				// were read gives an empty list.
				dataList.Clear();
			}

			return dataList;
		}

		/// <summary>
		/// PopulateSqlServers catches its own errors, so e.Result ends up as either a list or null
		/// for the completion handler.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
		private void populateDatabaseThread_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
		{
			try
			{
				e.Result = PopulateSqlServers();
			}
			catch
			{
			}
        }

        /// <summary>
        /// Runs on the UI thread. Items.Clear can close an open drop-down, so the previous
        /// DroppedDown state is restored after refilling.
        /// </summary>
        private void populateDatabaseThread_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            try
            {
                // A null result leaves the placeholder item and both flags as they are.
                // ServersLoading stays true, so no further search starts.
                List<string> servers = e.Result as List<string>;
                if ((servers != null))
                {
                    bool kpDropped = cboSqlServer.DroppedDown;
                    cboSqlServer.Items.Clear();
                    foreach (string server in servers)
                    {
                        cboSqlServer.Items.Add(server);
                    }

                    cboSqlServer.DroppedDown = kpDropped;
                    // Marks the list as filled so that later focus events do not search again.
                    DatabaseServersListed = true;
                    ServersLoading = false;
                }
                // Puts the caret after the typed text so that append-style autocomplete does not
                // leave it selected.
                cboSqlServer.SelectionStart = cboSqlServer.Text.Length;
            }
            catch
            {
            }
        }

        /// <summary>
        /// PopulateSqlDatabases catches its own errors, so e.Result is either a list or null.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        private void populateDatabaseNamesThread_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            try
            {
                e.Result = PopulateSqlDatabases();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Runs on the UI thread. An empty or failed result shows "Unable to connect", but the list
        /// is still marked as done. Another lookup happens only after the criteria change.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        private void populateDatabaseNamesThread_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            try
            {
                // Clearing first removes the waiting placeholder that cboDatabase_Enter added.
                cboDatabase.Items.Clear();
                List<string> databases = e.Result as List<string>;
                if ((databases != null && databases.Count > 0))
                {
                    foreach (string database in databases)
                    {
                        cboDatabase.Items.Add(database);
                    }
                }
                else
                    cboDatabase.Items.Add("Unable to connect");

                // Setting this flag ends the message-pumping wait loop in ConfigureView.
                DatabasesListed = true;
                DatabasesLoading = false;
            }
            catch (Exception)
            {
            }
        }
        #endregion

        #region Cerod

        /// <summary>
        /// The filter starts on .db files, and CheckFileExists makes the picker accept only
        /// existing files. The chosen path goes into txtSqlLitePath, whose TextChanged handler
        /// updates the password panel.
        /// </summary>
        private void butSqlLiteSource_Click(object sender, EventArgs e)
        {
            try
            {
                using (OpenFileDialog dlg = new OpenFileDialog())
                {
                    dlg.Filter =
                        "File Database (*.db)|*.db|" +
                        "Compressed File Database (*.dbc)|*.dbc|" +
                        "All files (*.*)|*.*";
                    dlg.FilterIndex = 1;
                    dlg.CheckFileExists = true;
                    dlg.Title = "Open File Database"; 
                    if (dlg.ShowDialog() == DialogResult.OK) {
                        txtSqlLitePath.Text = dlg.FileName;
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The password panel is enabled only for paths ending in .DBC, in any case.
        /// </summary>
        private void txtSqlLitePath_TextChanged(object sender, EventArgs e)
        {
            var ct = sender as TextBox ;
            // sender is the path box itself. If the cast gives null, or the text is empty, the
            // panel stays disabled.
            panelCerod.Enabled = ct  != null && !String.IsNullOrEmpty(ct.Text) && ct.Text.ToUpper().EndsWith(".DBC");
        }

        /// <summary>
        /// The custom password box can be edited only while its radio button is checked.
        /// </summary>
        private void radioButtonCerodPassword_CheckedChanged(object sender, EventArgs e)
        {
            var rb = sender as RadioButton;
            // Fires on both check and uncheck, so choosing Default disables the custom password
            // box again.
            textBoxCerodPassword.Enabled = rb.Checked;
        }
        #endregion

        private void securityComboBox_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components;
        internal System.Windows.Forms.Button butCancel;
        internal System.Windows.Forms.Button butOK;
        internal System.Windows.Forms.TabControl tabDatabase;
        internal System.Windows.Forms.TabPage tabSqlServer;
        internal System.Windows.Forms.ComboBox cboSqlServer;
        internal System.Windows.Forms.Label Label7;
        internal System.Windows.Forms.RadioButton radUseSql;
        internal System.Windows.Forms.RadioButton radUseNt;
        internal System.Windows.Forms.ComboBox cboDatabase;
        internal System.Windows.Forms.Label Label6;
        internal System.Windows.Forms.TextBox txtSqlPassword;
        internal System.Windows.Forms.TextBox txtSqlUserName;
        internal System.Windows.Forms.Label Label4;
        internal System.Windows.Forms.Label Label5;
        internal System.Windows.Forms.TabPage tabOracle;
        internal System.Windows.Forms.TextBox txtOraclePassword;
        internal System.Windows.Forms.TextBox txtOracleUserName;
        internal System.Windows.Forms.TextBox txtOracleSource;
        internal System.Windows.Forms.Label Label3;
        internal System.Windows.Forms.Label Label2;
        internal System.Windows.Forms.Label Label1;
        internal System.Windows.Forms.ImageList imlImages;
        /// <summary>
        /// Searches for SQL Server instances. Its DoWork and RunWorkerCompleted handlers are wired
        /// in InitializeComponent.
        /// </summary>
        private System.ComponentModel.BackgroundWorker populateDatabaseThread;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.PictureBox pictureBox1;
        /// <summary>
        /// Lists the databases on the chosen server. Its handlers are wired in InitializeComponent.
        /// </summary>
        private System.ComponentModel.BackgroundWorker populateDatabaseNamesThread;
        private System.Windows.Forms.TabPage tabSqlLite;
        private System.Windows.Forms.Button butSqlLiteSource;
        internal System.Windows.Forms.TextBox txtSqlLitePath;
        internal System.Windows.Forms.Label label10;
        /// <summary>
        /// Starts disabled. Only txtSqlLitePath_TextChanged enables it, and only for .dbc paths.
        /// </summary>
        private System.Windows.Forms.Panel panelCerod;
        private System.Windows.Forms.TextBox textBoxCerodPassword;
        private System.Windows.Forms.RadioButton radioButtonCerodPassword;
        /// <summary>
        /// Checked in the designer, so a .dbc file uses the fixed default password unless the user
        /// picks the custom option.
        /// </summary>
        private System.Windows.Forms.RadioButton radioButtonCerodDefaultPassword;
        internal System.Windows.Forms.Label labelCerodPassword;
        private System.Windows.Forms.GroupBox groupBox1;
        /// <summary>
        /// Both directions rely on the order None, Basic, User, Machine. Loading casts the enum
        /// value to an index, and saving parses the first word of the selected text.
        /// </summary>
        private System.Windows.Forms.ComboBox securityComboBox;
        private System.Windows.Forms.Label label11;

        /// <summary>
        /// components owns the ImageList created with it. Child controls are disposed by
        /// base.Dispose.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Adds the tab pages in the order SQL Server, Oracle, Embedded, the same order
        /// SetBindingConfiguration restores. butCancel becomes the CancelButton, while butOK closes
        /// the form only from butOK_Click after a successful test.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmDatabaseConnection));
            this.butCancel = new System.Windows.Forms.Button();
            this.butOK = new System.Windows.Forms.Button();
            this.tabDatabase = new System.Windows.Forms.TabControl();
            this.tabSqlServer = new System.Windows.Forms.TabPage();
            this.cboSqlServer = new System.Windows.Forms.ComboBox();
            this.Label7 = new System.Windows.Forms.Label();
            this.radUseSql = new System.Windows.Forms.RadioButton();
            this.radUseNt = new System.Windows.Forms.RadioButton();
            this.cboDatabase = new System.Windows.Forms.ComboBox();
            this.Label6 = new System.Windows.Forms.Label();
            this.txtSqlPassword = new System.Windows.Forms.TextBox();
            this.txtSqlUserName = new System.Windows.Forms.TextBox();
            this.Label4 = new System.Windows.Forms.Label();
            this.Label5 = new System.Windows.Forms.Label();
            this.tabOracle = new System.Windows.Forms.TabPage();
            this.txtOraclePassword = new System.Windows.Forms.TextBox();
            this.txtOracleUserName = new System.Windows.Forms.TextBox();
            this.txtOracleSource = new System.Windows.Forms.TextBox();
            this.Label3 = new System.Windows.Forms.Label();
            this.Label2 = new System.Windows.Forms.Label();
            this.Label1 = new System.Windows.Forms.Label();
            this.tabSqlLite = new System.Windows.Forms.TabPage();
            this.panelCerod = new System.Windows.Forms.Panel();
            this.textBoxCerodPassword = new System.Windows.Forms.TextBox();
            this.radioButtonCerodPassword = new System.Windows.Forms.RadioButton();
            this.radioButtonCerodDefaultPassword = new System.Windows.Forms.RadioButton();
            this.labelCerodPassword = new System.Windows.Forms.Label();
            this.butSqlLiteSource = new System.Windows.Forms.Button();
            this.txtSqlLitePath = new System.Windows.Forms.TextBox();
            this.label10 = new System.Windows.Forms.Label();
            this.imlImages = new System.Windows.Forms.ImageList(this.components);
            this.populateDatabaseThread = new System.ComponentModel.BackgroundWorker();
            this.label8 = new System.Windows.Forms.Label();
            this.panel3 = new System.Windows.Forms.Panel();
            this.label9 = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.populateDatabaseNamesThread = new System.ComponentModel.BackgroundWorker();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.securityComboBox = new System.Windows.Forms.ComboBox();
            this.label11 = new System.Windows.Forms.Label();
            this.tabDatabase.SuspendLayout();
            this.tabSqlServer.SuspendLayout();
            this.tabOracle.SuspendLayout();
            this.tabSqlLite.SuspendLayout();
            this.panelCerod.SuspendLayout();
            this.panel3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // butCancel
            // 
            this.butCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.butCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.butCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.butCancel.Location = new System.Drawing.Point(318, 306);
            this.butCancel.Margin = new System.Windows.Forms.Padding(2);
            this.butCancel.Name = "butCancel";
            this.butCancel.Size = new System.Drawing.Size(75, 24);
            this.butCancel.TabIndex = 10;
            this.butCancel.Text = "&Cancel";
            this.butCancel.Click += new System.EventHandler(this.butCancel_Click);
            // 
            // butOK
            // 
            this.butOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.butOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.butOK.Location = new System.Drawing.Point(239, 306);
            this.butOK.Margin = new System.Windows.Forms.Padding(2);
            this.butOK.Name = "butOK";
            this.butOK.Size = new System.Drawing.Size(75, 24);
            this.butOK.TabIndex = 9;
            this.butOK.Text = "&OK";
            this.butOK.Click += new System.EventHandler(this.butOK_Click);
            // 
            // tabDatabase
            // 
            this.tabDatabase.Controls.Add(this.tabSqlServer);
            this.tabDatabase.Controls.Add(this.tabOracle);
            this.tabDatabase.Controls.Add(this.tabSqlLite);
            this.tabDatabase.ImageList = this.imlImages;
            this.tabDatabase.Location = new System.Drawing.Point(11, 77);
            this.tabDatabase.Margin = new System.Windows.Forms.Padding(2);
            this.tabDatabase.Name = "tabDatabase";
            this.tabDatabase.SelectedIndex = 0;
            this.tabDatabase.Size = new System.Drawing.Size(383, 225);
            this.tabDatabase.TabIndex = 1;
            // 
            // tabSqlServer
            // 
            this.tabSqlServer.Controls.Add(this.cboSqlServer);
            this.tabSqlServer.Controls.Add(this.Label7);
            this.tabSqlServer.Controls.Add(this.radUseSql);
            this.tabSqlServer.Controls.Add(this.radUseNt);
            this.tabSqlServer.Controls.Add(this.cboDatabase);
            this.tabSqlServer.Controls.Add(this.Label6);
            this.tabSqlServer.Controls.Add(this.txtSqlPassword);
            this.tabSqlServer.Controls.Add(this.txtSqlUserName);
            this.tabSqlServer.Controls.Add(this.Label4);
            this.tabSqlServer.Controls.Add(this.Label5);
            this.tabSqlServer.ImageIndex = 0;
            this.tabSqlServer.Location = new System.Drawing.Point(4, 23);
            this.tabSqlServer.Margin = new System.Windows.Forms.Padding(2);
            this.tabSqlServer.Name = "tabSqlServer";
            this.tabSqlServer.Size = new System.Drawing.Size(375, 198);
            this.tabSqlServer.TabIndex = 0;
            this.tabSqlServer.Text = "SQL Server";
            // 
            // cboSqlServer
            // 
            this.cboSqlServer.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Append;
            this.cboSqlServer.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems;
            this.cboSqlServer.Location = new System.Drawing.Point(113, 15);
            this.cboSqlServer.Margin = new System.Windows.Forms.Padding(2);
            this.cboSqlServer.Name = "cboSqlServer";
            this.cboSqlServer.Size = new System.Drawing.Size(235, 21);
            this.cboSqlServer.TabIndex = 2;
            this.cboSqlServer.TextChanged += new System.EventHandler(this.cboSqlServer_TextChanged);
            this.cboSqlServer.Enter += new System.EventHandler(this.cboSqlServer_Enter);
            // 
            // Label7
            // 
            this.Label7.Location = new System.Drawing.Point(16, 20);
            this.Label7.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label7.Name = "Label7";
            this.Label7.Size = new System.Drawing.Size(63, 16);
            this.Label7.TabIndex = 0;
            this.Label7.Text = "Server:";
            // 
            // radUseSql
            // 
            this.radUseSql.Checked = true;
            this.radUseSql.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.radUseSql.Location = new System.Drawing.Point(168, 44);
            this.radUseSql.Margin = new System.Windows.Forms.Padding(2);
            this.radUseSql.Name = "radUseSql";
            this.radUseSql.Size = new System.Drawing.Size(180, 15);
            this.radUseSql.TabIndex = 4;
            this.radUseSql.TabStop = true;
            this.radUseSql.Text = "Use SQL Server Authentication";
            this.radUseSql.CheckedChanged += new System.EventHandler(this.radUseSql_CheckedChanged);
            // 
            // radUseNt
            // 
            this.radUseNt.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.radUseNt.Location = new System.Drawing.Point(16, 43);
            this.radUseNt.Margin = new System.Windows.Forms.Padding(2);
            this.radUseNt.Name = "radUseNt";
            this.radUseNt.Size = new System.Drawing.Size(156, 16);
            this.radUseNt.TabIndex = 3;
            this.radUseNt.Text = "Use NT Authentication";
            // 
            // cboDatabase
            // 
            this.cboDatabase.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cboDatabase.Location = new System.Drawing.Point(113, 110);
            this.cboDatabase.Margin = new System.Windows.Forms.Padding(2);
            this.cboDatabase.Name = "cboDatabase";
            this.cboDatabase.Size = new System.Drawing.Size(235, 21);
            this.cboDatabase.TabIndex = 7;
            this.cboDatabase.Enter += new System.EventHandler(this.cboDatabase_Enter);
            // 
            // Label6
            // 
            this.Label6.Location = new System.Drawing.Point(16, 113);
            this.Label6.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label6.Name = "Label6";
            this.Label6.Size = new System.Drawing.Size(63, 15);
            this.Label6.TabIndex = 0;
            this.Label6.Text = "Database:";
            // 
            // txtSqlPassword
            // 
            this.txtSqlPassword.Location = new System.Drawing.Point(113, 85);
            this.txtSqlPassword.Margin = new System.Windows.Forms.Padding(2);
            this.txtSqlPassword.Name = "txtSqlPassword";
            this.txtSqlPassword.PasswordChar = '*';
            this.txtSqlPassword.Size = new System.Drawing.Size(235, 20);
            this.txtSqlPassword.TabIndex = 6;
            this.txtSqlPassword.TextChanged += new System.EventHandler(this.txtSqlPassword_TextChanged);
            // 
            // txtSqlUserName
            // 
            this.txtSqlUserName.Location = new System.Drawing.Point(113, 63);
            this.txtSqlUserName.Margin = new System.Windows.Forms.Padding(2);
            this.txtSqlUserName.Name = "txtSqlUserName";
            this.txtSqlUserName.Size = new System.Drawing.Size(235, 20);
            this.txtSqlUserName.TabIndex = 5;
            this.txtSqlUserName.TextChanged += new System.EventHandler(this.txtSqlUserName_TextChanged);
            // 
            // Label4
            // 
            this.Label4.Location = new System.Drawing.Point(16, 88);
            this.Label4.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label4.Name = "Label4";
            this.Label4.Size = new System.Drawing.Size(109, 15);
            this.Label4.TabIndex = 9;
            this.Label4.Text = "Password:";
            // 
            // Label5
            // 
            this.Label5.Location = new System.Drawing.Point(16, 66);
            this.Label5.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label5.Name = "Label5";
            this.Label5.Size = new System.Drawing.Size(109, 15);
            this.Label5.TabIndex = 8;
            this.Label5.Text = "User Name:";
            // 
            // tabOracle
            // 
            this.tabOracle.Controls.Add(this.txtOraclePassword);
            this.tabOracle.Controls.Add(this.txtOracleUserName);
            this.tabOracle.Controls.Add(this.txtOracleSource);
            this.tabOracle.Controls.Add(this.Label3);
            this.tabOracle.Controls.Add(this.Label2);
            this.tabOracle.Controls.Add(this.Label1);
            this.tabOracle.ImageIndex = 1;
            this.tabOracle.Location = new System.Drawing.Point(4, 23);
            this.tabOracle.Margin = new System.Windows.Forms.Padding(2);
            this.tabOracle.Name = "tabOracle";
            this.tabOracle.Size = new System.Drawing.Size(375, 198);
            this.tabOracle.TabIndex = 1;
            this.tabOracle.Text = "Oracle";
            // 
            // txtOraclePassword
            // 
            this.txtOraclePassword.Location = new System.Drawing.Point(113, 79);
            this.txtOraclePassword.Margin = new System.Windows.Forms.Padding(2);
            this.txtOraclePassword.Name = "txtOraclePassword";
            this.txtOraclePassword.PasswordChar = '*';
            this.txtOraclePassword.Size = new System.Drawing.Size(232, 20);
            this.txtOraclePassword.TabIndex = 4;
            // 
            // txtOracleUserName
            // 
            this.txtOracleUserName.Location = new System.Drawing.Point(113, 55);
            this.txtOracleUserName.Margin = new System.Windows.Forms.Padding(2);
            this.txtOracleUserName.Name = "txtOracleUserName";
            this.txtOracleUserName.Size = new System.Drawing.Size(232, 20);
            this.txtOracleUserName.TabIndex = 3;
            // 
            // txtOracleSource
            // 
            this.txtOracleSource.Location = new System.Drawing.Point(113, 15);
            this.txtOracleSource.Margin = new System.Windows.Forms.Padding(2);
            this.txtOracleSource.Name = "txtOracleSource";
            this.txtOracleSource.Size = new System.Drawing.Size(232, 20);
            this.txtOracleSource.TabIndex = 2;
            // 
            // Label3
            // 
            this.Label3.Location = new System.Drawing.Point(16, 83);
            this.Label3.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label3.Name = "Label3";
            this.Label3.Size = new System.Drawing.Size(110, 15);
            this.Label3.TabIndex = 2;
            this.Label3.Text = "Password:";
            // 
            // Label2
            // 
            this.Label2.Location = new System.Drawing.Point(16, 59);
            this.Label2.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(110, 15);
            this.Label2.TabIndex = 1;
            this.Label2.Text = "User Name:";
            // 
            // Label1
            // 
            this.Label1.Location = new System.Drawing.Point(16, 20);
            this.Label1.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(110, 16);
            this.Label1.TabIndex = 0;
            this.Label1.Text = "Data Source:";
            // 
            // tabSqlLite
            // 
            this.tabSqlLite.BackColor = System.Drawing.SystemColors.Control;
            this.tabSqlLite.Controls.Add(this.panelCerod);
            this.tabSqlLite.Controls.Add(this.butSqlLiteSource);
            this.tabSqlLite.Controls.Add(this.txtSqlLitePath);
            this.tabSqlLite.Controls.Add(this.label10);
            this.tabSqlLite.ImageIndex = 4;
            this.tabSqlLite.Location = new System.Drawing.Point(4, 23);
            this.tabSqlLite.Margin = new System.Windows.Forms.Padding(2);
            this.tabSqlLite.Name = "tabSqlLite";
            this.tabSqlLite.Padding = new System.Windows.Forms.Padding(2);
            this.tabSqlLite.Size = new System.Drawing.Size(375, 198);
            this.tabSqlLite.TabIndex = 3;
            this.tabSqlLite.Text = "Embedded";
            // 
            // panelCerod
            // 
            this.panelCerod.Controls.Add(this.textBoxCerodPassword);
            this.panelCerod.Controls.Add(this.radioButtonCerodPassword);
            this.panelCerod.Controls.Add(this.radioButtonCerodDefaultPassword);
            this.panelCerod.Controls.Add(this.labelCerodPassword);
            this.panelCerod.Enabled = false;
            this.panelCerod.Location = new System.Drawing.Point(5, 44);
            this.panelCerod.Name = "panelCerod";
            this.panelCerod.Size = new System.Drawing.Size(365, 93);
            this.panelCerod.TabIndex = 7;
            // 
            // textBoxCerodPassword
            // 
            this.textBoxCerodPassword.Location = new System.Drawing.Point(108, 31);
            this.textBoxCerodPassword.Name = "textBoxCerodPassword";
            this.textBoxCerodPassword.Size = new System.Drawing.Size(235, 20);
            this.textBoxCerodPassword.TabIndex = 6;
            this.textBoxCerodPassword.UseSystemPasswordChar = true;
            // 
            // radioButtonCerodPassword
            // 
            this.radioButtonCerodPassword.AutoSize = true;
            this.radioButtonCerodPassword.Location = new System.Drawing.Point(90, 34);
            this.radioButtonCerodPassword.Name = "radioButtonCerodPassword";
            this.radioButtonCerodPassword.Size = new System.Drawing.Size(14, 13);
            this.radioButtonCerodPassword.TabIndex = 5;
            this.radioButtonCerodPassword.UseVisualStyleBackColor = true;
            this.radioButtonCerodPassword.CheckedChanged += new System.EventHandler(this.radioButtonCerodPassword_CheckedChanged);
            // 
            // radioButtonCerodDefaultPassword
            // 
            this.radioButtonCerodDefaultPassword.AutoSize = true;
            this.radioButtonCerodDefaultPassword.Checked = true;
            this.radioButtonCerodDefaultPassword.Location = new System.Drawing.Point(90, 10);
            this.radioButtonCerodDefaultPassword.Name = "radioButtonCerodDefaultPassword";
            this.radioButtonCerodDefaultPassword.Size = new System.Drawing.Size(59, 17);
            this.radioButtonCerodDefaultPassword.TabIndex = 4;
            this.radioButtonCerodDefaultPassword.TabStop = true;
            this.radioButtonCerodDefaultPassword.Text = "Default";
            this.radioButtonCerodDefaultPassword.UseVisualStyleBackColor = true;
            // 
            // labelCerodPassword
            // 
            this.labelCerodPassword.Location = new System.Drawing.Point(11, 12);
            this.labelCerodPassword.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.labelCerodPassword.Name = "labelCerodPassword";
            this.labelCerodPassword.Size = new System.Drawing.Size(110, 16);
            this.labelCerodPassword.TabIndex = 5;
            this.labelCerodPassword.Text = "Password:";
            // 
            // butSqlLiteSource
            // 
            this.butSqlLiteSource.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.butSqlLiteSource.Location = new System.Drawing.Point(327, 18);
            this.butSqlLiteSource.Margin = new System.Windows.Forms.Padding(2);
            this.butSqlLiteSource.Name = "butSqlLiteSource";
            this.butSqlLiteSource.Size = new System.Drawing.Size(23, 18);
            this.butSqlLiteSource.TabIndex = 3;
            this.butSqlLiteSource.Text = "...";
            this.butSqlLiteSource.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            this.butSqlLiteSource.UseVisualStyleBackColor = true;
            this.butSqlLiteSource.Click += new System.EventHandler(this.butSqlLiteSource_Click);
            // 
            // txtSqlLitePath
            // 
            this.txtSqlLitePath.BackColor = System.Drawing.Color.White;
            this.txtSqlLitePath.Location = new System.Drawing.Point(113, 17);
            this.txtSqlLitePath.Margin = new System.Windows.Forms.Padding(2);
            this.txtSqlLitePath.Name = "txtSqlLitePath";
            this.txtSqlLitePath.Size = new System.Drawing.Size(210, 20);
            this.txtSqlLitePath.TabIndex = 2;
            this.txtSqlLitePath.TextChanged += new System.EventHandler(this.txtSqlLitePath_TextChanged);
            // 
            // label10
            // 
            this.label10.Location = new System.Drawing.Point(16, 19);
            this.label10.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(110, 16);
            this.label10.TabIndex = 4;
            this.label10.Text = "File Path:";
            // 
            // imlImages
            // 
            this.imlImages.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imlImages.ImageStream")));
            this.imlImages.TransparentColor = System.Drawing.Color.Transparent;
            this.imlImages.Images.SetKeyName(0, "");
            this.imlImages.Images.SetKeyName(1, "");
            this.imlImages.Images.SetKeyName(2, "");
            this.imlImages.Images.SetKeyName(3, "");
            this.imlImages.Images.SetKeyName(4, "Database 16 h p.png");
            // 
            // populateDatabaseThread
            // 
            this.populateDatabaseThread.DoWork += new System.ComponentModel.DoWorkEventHandler(this.populateDatabaseThread_DoWork);
            this.populateDatabaseThread.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.populateDatabaseThread_RunWorkerCompleted);
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label8.Location = new System.Drawing.Point(7, 11);
            this.label8.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(129, 13);
            this.label8.TabIndex = 2;
            this.label8.Text = "Database Connection";
            // 
            // panel3
            // 
            this.panel3.BackColor = System.Drawing.Color.White;
            this.panel3.Controls.Add(this.label9);
            this.panel3.Controls.Add(this.label8);
            this.panel3.Controls.Add(this.pictureBox1);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel3.Location = new System.Drawing.Point(0, 0);
            this.panel3.Margin = new System.Windows.Forms.Padding(2);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(405, 63);
            this.panel3.TabIndex = 19;
            // 
            // label9
            // 
            this.label9.Location = new System.Drawing.Point(8, 28);
            this.label9.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(322, 28);
            this.label9.TabIndex = 3;
            this.label9.Text = "Define the connection settings you wish to use when connecting to the database.";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.pictureBox1.Image = Properties.Resources.Database_48_h_p;
            this.pictureBox1.Location = new System.Drawing.Point(346, 6);
            this.pictureBox1.Margin = new System.Windows.Forms.Padding(2);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(47, 50);
            this.pictureBox1.TabIndex = 1;
            this.pictureBox1.TabStop = false;
            // 
            // populateDatabaseNamesThread
            // 
            this.populateDatabaseNamesThread.DoWork += new System.ComponentModel.DoWorkEventHandler(this.populateDatabaseNamesThread_DoWork);
            this.populateDatabaseNamesThread.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.populateDatabaseNamesThread_RunWorkerCompleted);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.securityComboBox);
            this.groupBox1.Controls.Add(this.label11);
            this.groupBox1.Location = new System.Drawing.Point(22, 239);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(362, 50);
            this.groupBox1.TabIndex = 2;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Connection String Protection";
            // 
            // securityComboBox
            // 
            this.securityComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.securityComboBox.FormattingEnabled = true;
            this.securityComboBox.Items.AddRange(new object[] {
            "None",
            "Basic - Any user, any machine",
            "User - Limit to current user",
            "Machine - Limit to current machine"});
            this.securityComboBox.Location = new System.Drawing.Point(107, 17);
            this.securityComboBox.Name = "securityComboBox";
            this.securityComboBox.Size = new System.Drawing.Size(235, 21);
            this.securityComboBox.TabIndex = 8;
            this.securityComboBox.SelectedIndexChanged += new System.EventHandler(this.securityComboBox_SelectedIndexChanged);
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(9, 20);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(33, 13);
            this.label11.TabIndex = 0;
            this.label11.Text = "Level";
            // 
            // frmDatabaseConnection
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.butCancel;
            this.ClientSize = new System.Drawing.Size(405, 341);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.panel3);
            this.Controls.Add(this.butCancel);
            this.Controls.Add(this.butOK);
            this.Controls.Add(this.tabDatabase);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Margin = new System.Windows.Forms.Padding(2);
            this.Name = "frmDatabaseConnection";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Database Connection";
            this.tabDatabase.ResumeLayout(false);
            this.tabSqlServer.ResumeLayout(false);
            this.tabSqlServer.PerformLayout();
            this.tabOracle.ResumeLayout(false);
            this.tabOracle.PerformLayout();
            this.tabSqlLite.ResumeLayout(false);
            this.tabSqlLite.PerformLayout();
            this.panelCerod.ResumeLayout(false);
            this.panelCerod.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion
    }
}
