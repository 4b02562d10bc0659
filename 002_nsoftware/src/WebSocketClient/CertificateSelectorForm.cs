/*
 * A modal dialog lets the user pick a certificate or key and exposes the choice through
 * SelectedEntry. The sources are the machine or user certificate stores, a PFX file, PEM or PPK
 * key files, or pasted or loaded public key and SSH public key data. A CertificateBackend is
 * created with the form as its callback target, and its ICertificateEvents calls append to the
 * shared stores and certificates lists; LoadStores and ListCertificates clear those lists, call
 * the backend, then copy the results into a combo box or list view. Switching tabs reloads the
 * store lists, choosing a store lists its certificates, and clicks, Open buttons or the
 * SelectedEntry setter fill selectedEntry and enable OK and Clear. With privateKeysOnly set,
 * certificates without a private key are dropped and the two public key tabs are removed.
 */
namespace WebSocketClient {
	/// <summary>
	/// The form is both the window and the backend's callback target; every ICertificateEvents
	/// member is implemented explicitly, so the callbacks are reachable only through the interface.
	/// </summary>
	internal class CertificateSelectorForm : System.Windows.Forms.Form, ICertificateEvents
	{
	  /// <summary>
	  /// Parses the backend's expiration text with the invariant culture in the exact shape
	  /// two-digit day, English month abbreviation such as "Mar", four-digit year and 24-hour time,
	  /// then renders it as a short date in the current culture. Any other shape throws
	  /// FormatException, which leaves ListCertificates part way through filling its list view.
	  /// </summary>
	  private static string FormatExpirationDate(string date) {
			return System.DateTime.ParseExact(date, "dd-MMM-yyyy HH:mm:ss", invariantCulture).ToShortDateString();
		}
		protected System.Windows.Forms.CheckBox showPasswordCheckBox;
		protected System.Windows.Forms.Label keyFileDescriptionLabel;
		protected System.Windows.Forms.Button cancelButton;
		protected System.Windows.Forms.Button okButton;
		protected System.Windows.Forms.Button clearButton;
		protected System.Windows.Forms.TabControl mainTabControl;
		protected System.Windows.Forms.TabPage systemStoreTab;
		protected System.Windows.Forms.TabPage userStoreTab;
		protected System.Windows.Forms.TabPage pfxTab;
		protected System.Windows.Forms.TabPage pemTab;
		protected System.Windows.Forms.TabPage ppkTab;
		protected System.Windows.Forms.TabPage publicKeyTab;
		protected System.Windows.Forms.TabPage sshPublicKeyTab;
		protected System.Windows.Forms.TabPage keyFileTab;
		protected System.Windows.Forms.GroupBox systemStoreGroupBox;
		protected System.Windows.Forms.GroupBox systemCertificatesGroupBox;
		protected System.Windows.Forms.ComboBox systemStoreComboBox;
		protected System.Windows.Forms.ListView systemCertificateList;
		protected System.Windows.Forms.ColumnHeader systemIssuedToHeader;
		protected System.Windows.Forms.ColumnHeader systemIssuedByHeader;
		protected System.Windows.Forms.ColumnHeader systemExpirationHeader;
		protected System.Windows.Forms.ColumnHeader systemThumbprintHeader;
		protected System.Windows.Forms.GroupBox userCertificatesGroupBox;
		protected System.Windows.Forms.ListView userCertificateList;
		protected System.Windows.Forms.ColumnHeader userIssuedToHeader;
		protected System.Windows.Forms.ColumnHeader userIssuedByHeader;
		protected System.Windows.Forms.ColumnHeader userExpirationHeader;
		protected System.Windows.Forms.ColumnHeader userThumbprintHeader;
		protected System.Windows.Forms.GroupBox userStoreGroupBox;
		protected System.Windows.Forms.ComboBox userStoreComboBox;
		protected System.Windows.Forms.GroupBox userAccountGroupBox;
		protected System.Windows.Forms.GroupBox pfxCertificatesGroupBox;
		protected System.Windows.Forms.ListView pfxCertificateList;
		protected System.Windows.Forms.ColumnHeader pfxIssuedToHeader;
		protected System.Windows.Forms.ColumnHeader pfxIssuedByHeader;
		protected System.Windows.Forms.ColumnHeader pfxExpirationHeader;
		protected System.Windows.Forms.ColumnHeader pfxThumbprintHeader;
		protected System.Windows.Forms.GroupBox pfxFileGroupBox;
		protected System.Windows.Forms.Button pfxOpenButton;
		protected System.Windows.Forms.GroupBox pemKeyGroupBox;
		protected System.Windows.Forms.TextBox pemKeyTextBox;
		protected System.Windows.Forms.GroupBox ppkKeyGroupBox;
		protected System.Windows.Forms.TextBox ppkKeyTextBox;
		protected System.Windows.Forms.TextBox pfxFileTextBox;
		protected System.Windows.Forms.GroupBox publicKeyDataGroupBox;
		protected System.Windows.Forms.TextBox publicKeyDataTextBox;
		protected System.Windows.Forms.GroupBox publicKeyFileGroupBox;
		protected System.Windows.Forms.Button publicKeyOpenButton;
		protected System.Windows.Forms.Button publicKeyBrowseButton;
		protected System.Windows.Forms.TextBox publicKeyFileTextBox;
		protected System.Windows.Forms.OpenFileDialog openFileDialog;
		protected System.Windows.Forms.Label currentUserLabel;
		protected System.Windows.Forms.Button changeUserButton;
		protected System.Windows.Forms.Label pfxPasswordLabel;
		protected System.Windows.Forms.TextBox pfxPasswordTextBox;
		protected System.Windows.Forms.Label pfxFileLocationLabel;
		protected System.Windows.Forms.GroupBox pemFileGroupBox;
		protected System.Windows.Forms.Label pemPasswordLabel;
		protected System.Windows.Forms.TextBox pemPasswordTextBox;
		protected System.Windows.Forms.Label pemFileLocationLabel;
		protected System.Windows.Forms.Button pemOpenButton;
		protected System.Windows.Forms.TextBox pemFileTextBox;
		protected System.Windows.Forms.Button pemBrowseButton;
		protected System.Windows.Forms.GroupBox ppkFileGroupBox;
		protected System.Windows.Forms.Label ppkPasswordLabel;
		protected System.Windows.Forms.TextBox ppkPasswordTextBox;
		protected System.Windows.Forms.Label ppkFileLocationLabel;
		protected System.Windows.Forms.Button ppkOpenButton;
		protected System.Windows.Forms.TextBox ppkFileTextBox;
		protected System.Windows.Forms.Button ppkBrowseButton;
		protected System.Windows.Forms.GroupBox sshKeyDataGroupBox;
		protected System.Windows.Forms.TextBox sshKeyDataTextBox;
		protected System.Windows.Forms.GroupBox sshKeyFileGroupBox;
		protected System.Windows.Forms.Button sshOpenButton;
		protected System.Windows.Forms.Button sshBrowseButton;
		protected System.Windows.Forms.TextBox sshKeyFileTextBox;
		protected System.Windows.Forms.GroupBox keyFileGroupBox;
		protected System.Windows.Forms.Label keyFilePasswordLabel;
		protected System.Windows.Forms.TextBox keyFilePasswordTextBox;
		protected System.Windows.Forms.Label keyFileLocationLabel;
		protected System.Windows.Forms.Button keyFileOpenButton;
		protected System.Windows.Forms.TextBox keyFilePathTextBox;
		protected System.Windows.Forms.Button keyFileBrowseButton;
		protected System.Windows.Forms.GroupBox keyDataGroupBox;
		protected System.Windows.Forms.Label keyFormatLabel;
		protected System.Windows.Forms.TextBox keyFormatTextBox;
		protected System.Windows.Forms.TextBox keyDataTextBox;
		/// <summary>
		/// Handed to LogonForm.ApplyLocalization through the Resources property when the user
		/// account is changed.
		/// </summary>
		private System.Resources.ResourceManager resourceManager;

		/// <summary>
		/// Chains to the main constructor with privateKeysOnly false, so certificates without
		/// private keys are listed and the public key tabs stay.
		/// </summary>
		public CertificateSelectorForm()
			: this(false)
		{
		}

		/// <summary>
		/// The dialog's result. It is set by list clicks, SelectCertificate and the Show methods,
		/// and cleared by the Clear button; a Show method given null also leaves it null.
		/// </summary>
		private CertificateEntry selectedEntry = null;
		/// <summary>
		/// Receives this form twice in its constructor, so its list results arrive through the
		/// ICertificateEvents methods below.
		/// </summary>
		private CertificateBackend backend = null;
		/// <summary>
		/// Holds the impersonation started by Change User; it is undone only when that handler
		/// fails.
		/// </summary>
		private UserImpersonator impersonator = null;
		/// <summary>
		/// Scratch list filled by FireCertList while backend.ListCertificates runs;
		/// ListCertificates empties it before and after, so it never carries entries between calls.
		/// </summary>
		private System.Collections.ArrayList certificates = new System.Collections.ArrayList();
		/// <summary>
		/// Scratch list filled by FireStoreList during LoadStores and emptied before and after each
		/// load.
		/// </summary>
		private System.Collections.ArrayList stores = new System.Collections.ArrayList();

		/// <summary>
		/// Read by FireCertList to drop keyless certificates, by the constructor to remove the
		/// public key tabs, and by browseButton_Click to choose the PEM file filter.
		/// </summary>
		private bool privateKeysOnly = false;
		/// <summary>
		/// Controls must exist before the backend and tab changes use them, so InitializeComponent
		/// runs first.
		/// </summary>
		public CertificateSelectorForm(bool privateKeysOnly) {
			this.privateKeysOnly = privateKeysOnly;
			InitializeComponent();
			backend = new CertificateBackend((object)this, (object)this);
			impersonator = new UserImpersonator();
			// The key file tab is removed in every case, so its controls and ShowKeyFile are not
			// reachable through the tab strip.
			this.mainTabControl.TabPages.Remove(keyFileTab);
			if (this.privateKeysOnly)
			{
				//change form caption and restrict to private keys only
				this.Name = "PrivateKeySelectorForm";
				this.Text = "Select a Private Key";
				this.mainTabControl.TabPages.Remove(publicKeyTab);
				this.mainTabControl.TabPages.Remove(sshPublicKeyTab);
			}
			// The handler is invoked directly rather than relying on the SelectedTab assignment to
			// raise the event, so the user store combo box and certificate list are filled before
			// the form is shown.
			this.mainTabControl.SelectedTab = userStoreTab;
			mainTabControl_SelectedIndexChanged(null, null);
		}

		/// <summary>
		/// Builds and lays out every control. The three certificate list views share
		/// certificateList_Click, and the Open and Browse buttons share browseButton_Click and
		/// openButton_Click, which branch on sender. OK and Cancel carry DialogResult values, so
		/// clicking them closes the modal dialog with that result. OK and Clear start disabled
		/// until something is selected.
		/// </summary>
		private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CertificateSelectorForm));
			this.cancelButton = new System.Windows.Forms.Button();
			this.okButton = new System.Windows.Forms.Button();
			this.clearButton = new System.Windows.Forms.Button();
			this.openFileDialog = new System.Windows.Forms.OpenFileDialog();
			this.mainTabControl = new System.Windows.Forms.TabControl();
			this.systemStoreTab = new System.Windows.Forms.TabPage();
			this.systemCertificatesGroupBox = new System.Windows.Forms.GroupBox();
			this.systemCertificateList = new System.Windows.Forms.ListView();
			this.systemIssuedToHeader = new System.Windows.Forms.ColumnHeader();
			this.systemIssuedByHeader = new System.Windows.Forms.ColumnHeader();
			this.systemExpirationHeader = new System.Windows.Forms.ColumnHeader();
			this.systemThumbprintHeader = new System.Windows.Forms.ColumnHeader();
			this.systemStoreGroupBox = new System.Windows.Forms.GroupBox();
			this.systemStoreComboBox = new System.Windows.Forms.ComboBox();
			this.userStoreTab = new System.Windows.Forms.TabPage();
			this.userAccountGroupBox = new System.Windows.Forms.GroupBox();
			this.currentUserLabel = new System.Windows.Forms.Label();
			this.changeUserButton = new System.Windows.Forms.Button();
			this.userCertificatesGroupBox = new System.Windows.Forms.GroupBox();
			this.userCertificateList = new System.Windows.Forms.ListView();
			this.userIssuedToHeader = new System.Windows.Forms.ColumnHeader();
			this.userIssuedByHeader = new System.Windows.Forms.ColumnHeader();
			this.userExpirationHeader = new System.Windows.Forms.ColumnHeader();
			this.userThumbprintHeader = new System.Windows.Forms.ColumnHeader();
			this.userStoreGroupBox = new System.Windows.Forms.GroupBox();
			this.userStoreComboBox = new System.Windows.Forms.ComboBox();
			this.pfxTab = new System.Windows.Forms.TabPage();
			this.pfxCertificatesGroupBox = new System.Windows.Forms.GroupBox();
			this.pfxCertificateList = new System.Windows.Forms.ListView();
			this.pfxIssuedToHeader = new System.Windows.Forms.ColumnHeader();
			this.pfxIssuedByHeader = new System.Windows.Forms.ColumnHeader();
			this.pfxExpirationHeader = new System.Windows.Forms.ColumnHeader();
			this.pfxThumbprintHeader = new System.Windows.Forms.ColumnHeader();
			this.pfxFileGroupBox = new System.Windows.Forms.GroupBox();
			this.showPasswordCheckBox = new System.Windows.Forms.CheckBox();
			this.pfxPasswordLabel = new System.Windows.Forms.Label();
			this.pfxFileTextBox = new System.Windows.Forms.TextBox();
			this.pfxPasswordTextBox = new System.Windows.Forms.TextBox();
			this.pfxOpenButton = new System.Windows.Forms.Button();
			this.pfxFileLocationLabel = new System.Windows.Forms.Label();
			this.pemTab = new System.Windows.Forms.TabPage();
			this.pemFileGroupBox = new System.Windows.Forms.GroupBox();
			this.pemPasswordLabel = new System.Windows.Forms.Label();
			this.pemPasswordTextBox = new System.Windows.Forms.TextBox();
			this.pemFileLocationLabel = new System.Windows.Forms.Label();
			this.pemOpenButton = new System.Windows.Forms.Button();
			this.pemFileTextBox = new System.Windows.Forms.TextBox();
			this.pemBrowseButton = new System.Windows.Forms.Button();
			this.pemKeyGroupBox = new System.Windows.Forms.GroupBox();
			this.pemKeyTextBox = new System.Windows.Forms.TextBox();
			this.ppkTab = new System.Windows.Forms.TabPage();
			this.ppkFileGroupBox = new System.Windows.Forms.GroupBox();
			this.ppkPasswordLabel = new System.Windows.Forms.Label();
			this.ppkPasswordTextBox = new System.Windows.Forms.TextBox();
			this.ppkFileLocationLabel = new System.Windows.Forms.Label();
			this.ppkOpenButton = new System.Windows.Forms.Button();
			this.ppkFileTextBox = new System.Windows.Forms.TextBox();
			this.ppkBrowseButton = new System.Windows.Forms.Button();
			this.ppkKeyGroupBox = new System.Windows.Forms.GroupBox();
			this.ppkKeyTextBox = new System.Windows.Forms.TextBox();
			this.publicKeyTab = new System.Windows.Forms.TabPage();
			this.publicKeyDataGroupBox = new System.Windows.Forms.GroupBox();
			this.publicKeyDataTextBox = new System.Windows.Forms.TextBox();
			this.publicKeyFileGroupBox = new System.Windows.Forms.GroupBox();
			this.publicKeyOpenButton = new System.Windows.Forms.Button();
			this.publicKeyFileTextBox = new System.Windows.Forms.TextBox();
			this.publicKeyBrowseButton = new System.Windows.Forms.Button();
			this.sshPublicKeyTab = new System.Windows.Forms.TabPage();
			this.sshKeyFileGroupBox = new System.Windows.Forms.GroupBox();
			this.sshOpenButton = new System.Windows.Forms.Button();
			this.sshKeyFileTextBox = new System.Windows.Forms.TextBox();
			this.sshBrowseButton = new System.Windows.Forms.Button();
			this.sshKeyDataGroupBox = new System.Windows.Forms.GroupBox();
			this.sshKeyDataTextBox = new System.Windows.Forms.TextBox();
			this.keyFileTab = new System.Windows.Forms.TabPage();
			this.keyFileGroupBox = new System.Windows.Forms.GroupBox();
			this.keyFilePasswordLabel = new System.Windows.Forms.Label();
			this.keyFilePasswordTextBox = new System.Windows.Forms.TextBox();
			this.keyFileLocationLabel = new System.Windows.Forms.Label();
			this.keyFileOpenButton = new System.Windows.Forms.Button();
			this.keyFilePathTextBox = new System.Windows.Forms.TextBox();
			this.keyFileBrowseButton = new System.Windows.Forms.Button();
			this.keyDataGroupBox = new System.Windows.Forms.GroupBox();
			this.keyFormatLabel = new System.Windows.Forms.Label();
			this.keyFormatTextBox = new System.Windows.Forms.TextBox();
			this.keyDataTextBox = new System.Windows.Forms.TextBox();
			this.keyFileDescriptionLabel = new System.Windows.Forms.Label();
			this.mainTabControl.SuspendLayout();
			this.systemStoreTab.SuspendLayout();
			this.systemCertificatesGroupBox.SuspendLayout();
			this.systemStoreGroupBox.SuspendLayout();
			this.userStoreTab.SuspendLayout();
			this.userAccountGroupBox.SuspendLayout();
			this.userCertificatesGroupBox.SuspendLayout();
			this.userStoreGroupBox.SuspendLayout();
			this.pfxTab.SuspendLayout();
			this.pfxCertificatesGroupBox.SuspendLayout();
			this.pfxFileGroupBox.SuspendLayout();
			this.pemTab.SuspendLayout();
			this.pemFileGroupBox.SuspendLayout();
			this.pemKeyGroupBox.SuspendLayout();
			this.ppkTab.SuspendLayout();
			this.ppkFileGroupBox.SuspendLayout();
			this.ppkKeyGroupBox.SuspendLayout();
			this.publicKeyTab.SuspendLayout();
			this.publicKeyDataGroupBox.SuspendLayout();
			this.publicKeyFileGroupBox.SuspendLayout();
			this.sshPublicKeyTab.SuspendLayout();
			this.sshKeyFileGroupBox.SuspendLayout();
			this.sshKeyDataGroupBox.SuspendLayout();
			this.keyFileTab.SuspendLayout();
			this.keyFileGroupBox.SuspendLayout();
			this.keyDataGroupBox.SuspendLayout();
			this.SuspendLayout();
			// 
			// Cancel
			// 
			this.cancelButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right) );
			this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cancelButton.Location = new System.Drawing.Point(525, 334);
			this.cancelButton.Name = "cancelButton";
			this.cancelButton.Size = new System.Drawing.Size(75, 23);
			this.cancelButton.TabIndex = 6;
			this.cancelButton.Text = "&Cancel";
			// 
			// OK
			// 
			this.okButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right) );
			this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.okButton.Enabled = false;
			this.okButton.Location = new System.Drawing.Point(444, 334);
			this.okButton.Name = "okButton";
			this.okButton.Size = new System.Drawing.Size(75, 23);
			this.okButton.TabIndex = 5;
			this.okButton.Text = "&OK";
			// 
			// Clear
			// 
			this.clearButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right) );
			this.clearButton.Enabled = false;
			this.clearButton.Location = new System.Drawing.Point(12, 334);
			this.clearButton.Name = "clearButton";
			this.clearButton.Size = new System.Drawing.Size(75, 23);
			this.clearButton.TabIndex = 6;
			this.clearButton.Text = "Clea&r";
			this.clearButton.Click += new System.EventHandler(this.clearButton_Click);
			// 
			// tc
			// 
			this.mainTabControl.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.mainTabControl.Controls.Add(this.systemStoreTab);
			this.mainTabControl.Controls.Add(this.userStoreTab);
			this.mainTabControl.Controls.Add(this.pfxTab);
			this.mainTabControl.Controls.Add(this.pemTab);
			this.mainTabControl.Controls.Add(this.ppkTab);
			this.mainTabControl.Controls.Add(this.publicKeyTab);
			this.mainTabControl.Controls.Add(this.sshPublicKeyTab);
			this.mainTabControl.Controls.Add(this.keyFileTab);
			this.mainTabControl.Location = new System.Drawing.Point(12, 12);
			this.mainTabControl.Name = "mainTabControl";
			this.mainTabControl.SelectedIndex = 0;
			this.mainTabControl.Size = new System.Drawing.Size(588, 316);
			this.mainTabControl.TabIndex = 7;
			this.mainTabControl.SelectedIndexChanged += new System.EventHandler(this.mainTabControl_SelectedIndexChanged);
			// 
			// tpSysStore
			// 
			this.systemStoreTab.Controls.Add(this.systemCertificatesGroupBox);
			this.systemStoreTab.Controls.Add(this.systemStoreGroupBox);
			this.systemStoreTab.Location = new System.Drawing.Point(4, 22);
			this.systemStoreTab.Name = "systemStoreTab";
			this.systemStoreTab.Size = new System.Drawing.Size(580, 290);
			this.systemStoreTab.TabIndex = 0;
			this.systemStoreTab.Text = "System Store";
			// 
			// gbSysCerts
			// 
			this.systemCertificatesGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.systemCertificatesGroupBox.Controls.Add(this.systemCertificateList);
			this.systemCertificatesGroupBox.Location = new System.Drawing.Point(3, 55);
			this.systemCertificatesGroupBox.Name = "systemCertificatesGroupBox";
			this.systemCertificatesGroupBox.Size = new System.Drawing.Size(574, 232);
			this.systemCertificatesGroupBox.TabIndex = 1;
			this.systemCertificatesGroupBox.TabStop = false;
			this.systemCertificatesGroupBox.Text = "Certificates";
			// 
			// lvSysCerts
			// 
			this.systemCertificateList.AllowColumnReorder = true;
			this.systemCertificateList.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.systemCertificateList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.systemIssuedToHeader,
            this.systemIssuedByHeader,
            this.systemExpirationHeader,
            this.systemThumbprintHeader});
			this.systemCertificateList.FullRowSelect = true;
			this.systemCertificateList.HideSelection = false;
			this.systemCertificateList.Location = new System.Drawing.Point(6, 19);
			this.systemCertificateList.MultiSelect = false;
			this.systemCertificateList.Name = "systemCertificateList";
			this.systemCertificateList.Size = new System.Drawing.Size(562, 207);
			this.systemCertificateList.TabIndex = 0;
			this.systemCertificateList.UseCompatibleStateImageBehavior = false;
			this.systemCertificateList.View = System.Windows.Forms.View.Details;
			this.systemCertificateList.Click += new System.EventHandler(this.certificateList_Click);
			// 
			// chSysIssuedTo
			// 
			this.systemIssuedToHeader.Text = "Issued To";
			this.systemIssuedToHeader.Width = 178;
			// 
			// chSysIssuedBy
			// 
			this.systemIssuedByHeader.Text = "Issued By";
			this.systemIssuedByHeader.Width = 178;
			// 
			// chSysExpirationDate
			// 
			this.systemExpirationHeader.Text = "Expiration Date";
			this.systemExpirationHeader.Width = 85;
			// 
			// chSysThumbprint
			// 
			this.systemThumbprintHeader.Text = "Thumbprint";
			this.systemThumbprintHeader.Width = 120;
			// 
			// gbSysStoreDropDown
			// 
			this.systemStoreGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.systemStoreGroupBox.Controls.Add(this.systemStoreComboBox);
			this.systemStoreGroupBox.Location = new System.Drawing.Point(3, 3);
			this.systemStoreGroupBox.Name = "systemStoreGroupBox";
			this.systemStoreGroupBox.Size = new System.Drawing.Size(574, 46);
			this.systemStoreGroupBox.TabIndex = 0;
			this.systemStoreGroupBox.TabStop = false;
			this.systemStoreGroupBox.Text = "Store";
			// 
			// cbSysStore
			// 
			this.systemStoreComboBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.systemStoreComboBox.Location = new System.Drawing.Point(6, 19);
			this.systemStoreComboBox.Name = "systemStoreComboBox";
			this.systemStoreComboBox.Size = new System.Drawing.Size(562, 21);
			this.systemStoreComboBox.TabIndex = 0;
			this.systemStoreComboBox.SelectedIndexChanged += new System.EventHandler(this.systemStoreComboBox_SelectedIndexChanged);
			// 
			// tpUserStore
			// 
			this.userStoreTab.Controls.Add(this.userAccountGroupBox);
			this.userStoreTab.Controls.Add(this.userCertificatesGroupBox);
			this.userStoreTab.Controls.Add(this.userStoreGroupBox);
			this.userStoreTab.Location = new System.Drawing.Point(4, 22);
			this.userStoreTab.Name = "userStoreTab";
			this.userStoreTab.Size = new System.Drawing.Size(580, 290);
			this.userStoreTab.TabIndex = 1;
			this.userStoreTab.Text = "User Store";
			// 
			// gbUserAccount
			// 
			this.userAccountGroupBox.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.userAccountGroupBox.Controls.Add(this.currentUserLabel);
			this.userAccountGroupBox.Controls.Add(this.changeUserButton);
			this.userAccountGroupBox.Location = new System.Drawing.Point(329, 3);
			this.userAccountGroupBox.Name = "userAccountGroupBox";
			this.userAccountGroupBox.Size = new System.Drawing.Size(248, 46);
			this.userAccountGroupBox.TabIndex = 1;
			this.userAccountGroupBox.TabStop = false;
			this.userAccountGroupBox.Text = "User Account";
			// 
			// lblCurrentUser
			// 
			this.currentUserLabel.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.currentUserLabel.Location = new System.Drawing.Point(6, 22);
			this.currentUserLabel.Name = "currentUserLabel";
			this.currentUserLabel.Size = new System.Drawing.Size(155, 18);
			this.currentUserLabel.TabIndex = 0;
			this.currentUserLabel.Text = "Current User";
			// 
			// btnChangeUser
			// 
			this.changeUserButton.Location = new System.Drawing.Point(167, 17);
			this.changeUserButton.Name = "changeUserButton";
			this.changeUserButton.Size = new System.Drawing.Size(75, 23);
			this.changeUserButton.TabIndex = 1;
			this.changeUserButton.Text = "Change...";
			this.changeUserButton.Click += new System.EventHandler(this.changeUserButton_Click);
			// 
			// gbUserCerts
			// 
			this.userCertificatesGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.userCertificatesGroupBox.Controls.Add(this.userCertificateList);
			this.userCertificatesGroupBox.Location = new System.Drawing.Point(3, 55);
			this.userCertificatesGroupBox.Name = "userCertificatesGroupBox";
			this.userCertificatesGroupBox.Size = new System.Drawing.Size(574, 232);
			this.userCertificatesGroupBox.TabIndex = 2;
			this.userCertificatesGroupBox.TabStop = false;
			this.userCertificatesGroupBox.Text = "Certificates";
			// 
			// lvUserCerts
			// 
			this.userCertificateList.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.userCertificateList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.userIssuedToHeader,
            this.userIssuedByHeader,
            this.userExpirationHeader,
            this.userThumbprintHeader});
			this.userCertificateList.FullRowSelect = true;
			this.userCertificateList.HideSelection = false;
			this.userCertificateList.Location = new System.Drawing.Point(6, 19);
			this.userCertificateList.MultiSelect = false;
			this.userCertificateList.Name = "userCertificateList";
			this.userCertificateList.Size = new System.Drawing.Size(562, 207);
			this.userCertificateList.TabIndex = 0;
			this.userCertificateList.UseCompatibleStateImageBehavior = false;
			this.userCertificateList.View = System.Windows.Forms.View.Details;
			this.userCertificateList.Click += new System.EventHandler(this.certificateList_Click);
			// 
			// chUserIssuedTo
			// 
			this.userIssuedToHeader.Text = "Issued To";
			this.userIssuedToHeader.Width = 178;
			// 
			// chUserIssuedBy
			// 
			this.userIssuedByHeader.Text = "Issued By";
			this.userIssuedByHeader.Width = 178;
			// 
			// chUserExpirationDate
			// 
			this.userExpirationHeader.Text = "Expiration Date";
			this.userExpirationHeader.Width = 85;
			// 
			// chUserThumbprint
			// 
			this.userThumbprintHeader.Text = "Thumbprint";
			this.userThumbprintHeader.Width = 120;
			// 
			// gbUserStoreDropDown
			// 
			this.userStoreGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.userStoreGroupBox.Controls.Add(this.userStoreComboBox);
			this.userStoreGroupBox.Location = new System.Drawing.Point(3, 3);
			this.userStoreGroupBox.Name = "userStoreGroupBox";
			this.userStoreGroupBox.Size = new System.Drawing.Size(320, 46);
			this.userStoreGroupBox.TabIndex = 0;
			this.userStoreGroupBox.TabStop = false;
			this.userStoreGroupBox.Text = "Store";
			// 
			// cbUserStore
			// 
			this.userStoreComboBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.userStoreComboBox.Location = new System.Drawing.Point(6, 19);
			this.userStoreComboBox.Name = "userStoreComboBox";
			this.userStoreComboBox.Size = new System.Drawing.Size(308, 21);
			this.userStoreComboBox.TabIndex = 0;
			this.userStoreComboBox.SelectedIndexChanged += new System.EventHandler(this.userStoreComboBox_SelectedIndexChanged);
			// 
			// tpFromPfxFile
			// 
			this.pfxTab.Controls.Add(this.pfxCertificatesGroupBox);
			this.pfxTab.Controls.Add(this.pfxFileGroupBox);
			this.pfxTab.Location = new System.Drawing.Point(4, 22);
			this.pfxTab.Name = "pfxTab";
			this.pfxTab.Size = new System.Drawing.Size(580, 290);
			this.pfxTab.TabIndex = 2;
			this.pfxTab.Text = "PFX File";
			// 
			// gbPfxCerts
			// 
			this.pfxCertificatesGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pfxCertificatesGroupBox.Controls.Add(this.pfxCertificateList);
			this.pfxCertificatesGroupBox.Location = new System.Drawing.Point(3, 83);
			this.pfxCertificatesGroupBox.Name = "pfxCertificatesGroupBox";
			this.pfxCertificatesGroupBox.Size = new System.Drawing.Size(574, 204);
			this.pfxCertificatesGroupBox.TabIndex = 1;
			this.pfxCertificatesGroupBox.TabStop = false;
			this.pfxCertificatesGroupBox.Text = "Certificates";
			// 
			// lvPfxCerts
			// 
			this.pfxCertificateList.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pfxCertificateList.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.pfxIssuedToHeader,
            this.pfxIssuedByHeader,
            this.pfxExpirationHeader,
            this.pfxThumbprintHeader});
			this.pfxCertificateList.FullRowSelect = true;
			this.pfxCertificateList.HideSelection = false;
			this.pfxCertificateList.Location = new System.Drawing.Point(6, 19);
			this.pfxCertificateList.MultiSelect = false;
			this.pfxCertificateList.Name = "pfxCertificateList";
			this.pfxCertificateList.Size = new System.Drawing.Size(562, 179);
			this.pfxCertificateList.TabIndex = 0;
			this.pfxCertificateList.UseCompatibleStateImageBehavior = false;
			this.pfxCertificateList.View = System.Windows.Forms.View.Details;
			this.pfxCertificateList.Click += new System.EventHandler(this.certificateList_Click);
			// 
			// chPfxIssuedTo
			// 
			this.pfxIssuedToHeader.Text = "Issued To";
			this.pfxIssuedToHeader.Width = 178;
			// 
			// chPfxIssuedBy
			// 
			this.pfxIssuedByHeader.Text = "Issued By";
			this.pfxIssuedByHeader.Width = 178;
			// 
			// chPfxExpirationDate
			// 
			this.pfxExpirationHeader.Text = "Expiration Date";
			this.pfxExpirationHeader.Width = 85;
			// 
			// chPfxThumbprint
			// 
			this.pfxThumbprintHeader.Text = "Thumbprint";
			this.pfxThumbprintHeader.Width = 120;
			// 
			// gbPfxDropDown
			// 
			this.pfxFileGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pfxFileGroupBox.Controls.Add(this.showPasswordCheckBox);
			this.pfxFileGroupBox.Controls.Add(this.pfxPasswordLabel);
			this.pfxFileGroupBox.Controls.Add(this.pfxFileTextBox);
			this.pfxFileGroupBox.Controls.Add(this.pfxPasswordTextBox);
			this.pfxFileGroupBox.Controls.Add(this.pfxOpenButton);
			this.pfxFileGroupBox.Controls.Add(this.pfxFileLocationLabel);
			this.pfxFileGroupBox.Location = new System.Drawing.Point(3, 3);
			this.pfxFileGroupBox.Name = "pfxFileGroupBox";
			this.pfxFileGroupBox.Size = new System.Drawing.Size(574, 74);
			this.pfxFileGroupBox.TabIndex = 0;
			this.pfxFileGroupBox.TabStop = false;
			this.pfxFileGroupBox.Text = "PFX File";
			// 
			// cbPfxShowPassword
			// 
			this.showPasswordCheckBox.AutoSize = true;
			this.showPasswordCheckBox.Location = new System.Drawing.Point(466, 49);
			this.showPasswordCheckBox.Name = "showPasswordCheckBox";
			this.showPasswordCheckBox.Size = new System.Drawing.Size(102, 17);
			this.showPasswordCheckBox.TabIndex = 5;
			this.showPasswordCheckBox.Text = "S&how Password";
			this.showPasswordCheckBox.UseVisualStyleBackColor = true;
			this.showPasswordCheckBox.CheckedChanged += new System.EventHandler(this.showPasswordCheckBox_CheckedChanged);
			// 
			// lblPfxPassword
			// 
			this.pfxPasswordLabel.Location = new System.Drawing.Point(6, 50);
			this.pfxPasswordLabel.Name = "pfxPasswordLabel";
			this.pfxPasswordLabel.Size = new System.Drawing.Size(120, 13);
			this.pfxPasswordLabel.TabIndex = 3;
			this.pfxPasswordLabel.Text = "&Password (Optional):";
			// 
			// txtPfxFile
			// 
			this.pfxFileTextBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pfxFileTextBox.Location = new System.Drawing.Point(132, 18);
			this.pfxFileTextBox.Name = "pfxFileTextBox";
			this.pfxFileTextBox.Size = new System.Drawing.Size(328, 20);
			this.pfxFileTextBox.TabIndex = 1;
			this.pfxFileTextBox.TextChanged += new System.EventHandler(this.pfxFileTextBox_TextChanged);
			// 
			// txtPfxPassword
			// 
			this.pfxPasswordTextBox.Location = new System.Drawing.Point(132, 47);
			this.pfxPasswordTextBox.Name = "pfxPasswordTextBox";
			this.pfxPasswordTextBox.Size = new System.Drawing.Size(328, 20);
			this.pfxPasswordTextBox.TabIndex = 4;
			this.pfxPasswordTextBox.UseSystemPasswordChar = true;
			// 
			// btnPfxOpen
			// 
			this.pfxOpenButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.pfxOpenButton.Location = new System.Drawing.Point(466, 16);
			this.pfxOpenButton.Name = "pfxOpenButton";
			this.pfxOpenButton.Size = new System.Drawing.Size(75, 23);
			this.pfxOpenButton.TabIndex = 2;
			this.pfxOpenButton.Text = "Op&en";
			this.pfxOpenButton.Click += new System.EventHandler(this.browseButton_Click);
			// 
			// lblPfxFileLocation
			// 
			this.pfxFileLocationLabel.Location = new System.Drawing.Point(6, 21);
			this.pfxFileLocationLabel.Name = "pfxFileLocationLabel";
			this.pfxFileLocationLabel.Size = new System.Drawing.Size(120, 13);
			this.pfxFileLocationLabel.TabIndex = 0;
			this.pfxFileLocationLabel.Text = "PFX &File Location:";
			// 
			// tpFromPemFile
			// 
			this.pemTab.Controls.Add(this.pemFileGroupBox);
			this.pemTab.Controls.Add(this.pemKeyGroupBox);
			this.pemTab.Location = new System.Drawing.Point(4, 22);
			this.pemTab.Name = "pemTab";
			this.pemTab.Size = new System.Drawing.Size(580, 290);
			this.pemTab.TabIndex = 3;
			this.pemTab.Text = "PEM";
			// 
			// gbPemDropDown
			// 
			this.pemFileGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pemFileGroupBox.Controls.Add(this.pemPasswordLabel);
			this.pemFileGroupBox.Controls.Add(this.pemPasswordTextBox);
			this.pemFileGroupBox.Controls.Add(this.pemFileLocationLabel);
			this.pemFileGroupBox.Controls.Add(this.pemOpenButton);
			this.pemFileGroupBox.Controls.Add(this.pemFileTextBox);
			this.pemFileGroupBox.Controls.Add(this.pemBrowseButton);
			this.pemFileGroupBox.Location = new System.Drawing.Point(3, 3);
			this.pemFileGroupBox.Name = "pemFileGroupBox";
			this.pemFileGroupBox.Size = new System.Drawing.Size(574, 74);
			this.pemFileGroupBox.TabIndex = 0;
			this.pemFileGroupBox.TabStop = false;
			this.pemFileGroupBox.Text = "PEM File";
			// 
			// lblPemPassword
			// 
			this.pemPasswordLabel.Location = new System.Drawing.Point(6, 50);
			this.pemPasswordLabel.Name = "pemPasswordLabel";
			this.pemPasswordLabel.Size = new System.Drawing.Size(120, 13);
			this.pemPasswordLabel.TabIndex = 3;
			this.pemPasswordLabel.Text = "&Password (Optional):";
			// 
			// txtPemPassword
			// 
			this.pemPasswordTextBox.Location = new System.Drawing.Point(132, 47);
			this.pemPasswordTextBox.Name = "pemPasswordTextBox";
			this.pemPasswordTextBox.Size = new System.Drawing.Size(200, 20);
			this.pemPasswordTextBox.TabIndex = 4;
			this.pemPasswordTextBox.UseSystemPasswordChar = true;
			// 
			// lblPemFileLocation
			// 
			this.pemFileLocationLabel.Location = new System.Drawing.Point(6, 21);
			this.pemFileLocationLabel.Name = "pemFileLocationLabel";
			this.pemFileLocationLabel.Size = new System.Drawing.Size(120, 13);
			this.pemFileLocationLabel.TabIndex = 0;
			this.pemFileLocationLabel.Text = "PEM &File Location:";
			// 
			// btnPemOpen
			// 
			this.pemOpenButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.pemOpenButton.Location = new System.Drawing.Point(493, 45);
			this.pemOpenButton.Name = "pemOpenButton";
			this.pemOpenButton.Size = new System.Drawing.Size(75, 23);
			this.pemOpenButton.TabIndex = 5;
			this.pemOpenButton.Text = "Op&en";
			this.pemOpenButton.Click += new System.EventHandler(this.openButton_Click);
			// 
			// txtPemFile
			// 
			this.pemFileTextBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pemFileTextBox.Location = new System.Drawing.Point(132, 18);
			this.pemFileTextBox.Name = "pemFileTextBox";
			this.pemFileTextBox.Size = new System.Drawing.Size(355, 20);
			this.pemFileTextBox.TabIndex = 1;
			this.pemFileTextBox.TextChanged += new System.EventHandler(this.pemFileTextBox_TextChanged);
			// 
			// btnPemBrowse
			// 
			this.pemBrowseButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.pemBrowseButton.Location = new System.Drawing.Point(493, 16);
			this.pemBrowseButton.Name = "pemBrowseButton";
			this.pemBrowseButton.Size = new System.Drawing.Size(75, 23);
			this.pemBrowseButton.TabIndex = 2;
			this.pemBrowseButton.Text = "&Browse...";
			this.pemBrowseButton.Click += new System.EventHandler(this.browseButton_Click);
			// 
			// gbPemData
			// 
			this.pemKeyGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pemKeyGroupBox.Controls.Add(this.pemKeyTextBox);
			this.pemKeyGroupBox.Location = new System.Drawing.Point(3, 83);
			this.pemKeyGroupBox.Name = "pemKeyGroupBox";
			this.pemKeyGroupBox.Size = new System.Drawing.Size(574, 204);
			this.pemKeyGroupBox.TabIndex = 1;
			this.pemKeyGroupBox.TabStop = false;
			this.pemKeyGroupBox.Text = "PEM-Encoded Key";
			// 
			// txtPemData
			// 
			this.pemKeyTextBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.pemKeyTextBox.Font = new System.Drawing.Font("Courier New", 8.25F);
			this.pemKeyTextBox.Location = new System.Drawing.Point(6, 19);
			this.pemKeyTextBox.Multiline = true;
			this.pemKeyTextBox.Name = "pemKeyTextBox";
			this.pemKeyTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.pemKeyTextBox.Size = new System.Drawing.Size(562, 179);
			this.pemKeyTextBox.TabIndex = 0;
			// 
			// tpFromPuttyFile
			// 
			this.ppkTab.Controls.Add(this.ppkFileGroupBox);
			this.ppkTab.Controls.Add(this.ppkKeyGroupBox);
			this.ppkTab.Location = new System.Drawing.Point(4, 22);
			this.ppkTab.Name = "ppkTab";
			this.ppkTab.Size = new System.Drawing.Size(580, 290);
			this.ppkTab.TabIndex = 3;
			this.ppkTab.Text = "PPK";
			// 
			// gbPuttyDropDown
			// 
			this.ppkFileGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.ppkFileGroupBox.Controls.Add(this.ppkPasswordLabel);
			this.ppkFileGroupBox.Controls.Add(this.ppkPasswordTextBox);
			this.ppkFileGroupBox.Controls.Add(this.ppkFileLocationLabel);
			this.ppkFileGroupBox.Controls.Add(this.ppkOpenButton);
			this.ppkFileGroupBox.Controls.Add(this.ppkFileTextBox);
			this.ppkFileGroupBox.Controls.Add(this.ppkBrowseButton);
			this.ppkFileGroupBox.Location = new System.Drawing.Point(3, 3);
			this.ppkFileGroupBox.Name = "ppkFileGroupBox";
			this.ppkFileGroupBox.Size = new System.Drawing.Size(574, 74);
			this.ppkFileGroupBox.TabIndex = 0;
			this.ppkFileGroupBox.TabStop = false;
			this.ppkFileGroupBox.Text = "PPK File";
			// 
			// lblPuttyPassword
			// 
			this.ppkPasswordLabel.Location = new System.Drawing.Point(6, 50);
			this.ppkPasswordLabel.Name = "ppkPasswordLabel";
			this.ppkPasswordLabel.Size = new System.Drawing.Size(120, 13);
			this.ppkPasswordLabel.TabIndex = 3;
			this.ppkPasswordLabel.Text = "&Password (Optional):";
			// 
			// txtPuttyPassword
			// 
			this.ppkPasswordTextBox.Location = new System.Drawing.Point(132, 47);
			this.ppkPasswordTextBox.Name = "ppkPasswordTextBox";
			this.ppkPasswordTextBox.Size = new System.Drawing.Size(200, 20);
			this.ppkPasswordTextBox.TabIndex = 4;
			this.ppkPasswordTextBox.UseSystemPasswordChar = true;
			// 
			// lblPuttyFileLocation
			// 
			this.ppkFileLocationLabel.Location = new System.Drawing.Point(6, 21);
			this.ppkFileLocationLabel.Name = "ppkFileLocationLabel";
			this.ppkFileLocationLabel.Size = new System.Drawing.Size(120, 13);
			this.ppkFileLocationLabel.TabIndex = 0;
			this.ppkFileLocationLabel.Text = "PPK &File Location:";
			// 
			// btnPuttyOpen
			// 
			this.ppkOpenButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.ppkOpenButton.Location = new System.Drawing.Point(493, 45);
			this.ppkOpenButton.Name = "ppkOpenButton";
			this.ppkOpenButton.Size = new System.Drawing.Size(75, 23);
			this.ppkOpenButton.TabIndex = 5;
			this.ppkOpenButton.Text = "Op&en";
			this.ppkOpenButton.Click += new System.EventHandler(this.openButton_Click);
			// 
			// txtPuttyFile
			// 
			this.ppkFileTextBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.ppkFileTextBox.Location = new System.Drawing.Point(132, 18);
			this.ppkFileTextBox.Name = "ppkFileTextBox";
			this.ppkFileTextBox.Size = new System.Drawing.Size(355, 20);
			this.ppkFileTextBox.TabIndex = 1;
			this.ppkFileTextBox.TextChanged += new System.EventHandler(this.ppkFileTextBox_TextChanged);
			// 
			// btnPuttyBrowse
			// 
			this.ppkBrowseButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.ppkBrowseButton.Location = new System.Drawing.Point(493, 16);
			this.ppkBrowseButton.Name = "ppkBrowseButton";
			this.ppkBrowseButton.Size = new System.Drawing.Size(75, 23);
			this.ppkBrowseButton.TabIndex = 2;
			this.ppkBrowseButton.Text = "&Browse...";
			this.ppkBrowseButton.Click += new System.EventHandler(this.browseButton_Click);
			// 
			// gbPuttyData
			// 
			this.ppkKeyGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.ppkKeyGroupBox.Controls.Add(this.ppkKeyTextBox);
			this.ppkKeyGroupBox.Location = new System.Drawing.Point(3, 83);
			this.ppkKeyGroupBox.Name = "ppkKeyGroupBox";
			this.ppkKeyGroupBox.Size = new System.Drawing.Size(574, 204);
			this.ppkKeyGroupBox.TabIndex = 1;
			this.ppkKeyGroupBox.TabStop = false;
			this.ppkKeyGroupBox.Text = "PEM-Encoded Key";
			// 
			// txtPuttyData
			// 
			this.ppkKeyTextBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.ppkKeyTextBox.Font = new System.Drawing.Font("Courier New", 8.25F);
			this.ppkKeyTextBox.Location = new System.Drawing.Point(6, 19);
			this.ppkKeyTextBox.Multiline = true;
			this.ppkKeyTextBox.Name = "ppkKeyTextBox";
			this.ppkKeyTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.ppkKeyTextBox.Size = new System.Drawing.Size(562, 179);
			this.ppkKeyTextBox.TabIndex = 0;
			// 
			// tpPublicKey
			// 
			this.publicKeyTab.Controls.Add(this.publicKeyDataGroupBox);
			this.publicKeyTab.Controls.Add(this.publicKeyFileGroupBox);
			this.publicKeyTab.Location = new System.Drawing.Point(4, 22);
			this.publicKeyTab.Name = "publicKeyTab";
			this.publicKeyTab.Size = new System.Drawing.Size(580, 290);
			this.publicKeyTab.TabIndex = 4;
			this.publicKeyTab.Text = "Public Key / Certificate";
			// 
			// gbPublicKeyData
			// 
			this.publicKeyDataGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.publicKeyDataGroupBox.Controls.Add(this.publicKeyDataTextBox);
			this.publicKeyDataGroupBox.Location = new System.Drawing.Point(3, 55);
			this.publicKeyDataGroupBox.Name = "publicKeyDataGroupBox";
			this.publicKeyDataGroupBox.Size = new System.Drawing.Size(574, 232);
			this.publicKeyDataGroupBox.TabIndex = 1;
			this.publicKeyDataGroupBox.TabStop = false;
			this.publicKeyDataGroupBox.Text = "Public Key Data";
			// 
			// txtPublicKeyData
			// 
			this.publicKeyDataTextBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.publicKeyDataTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ( (byte)(0) ));
			this.publicKeyDataTextBox.Location = new System.Drawing.Point(6, 19);
			this.publicKeyDataTextBox.Multiline = true;
			this.publicKeyDataTextBox.Name = "publicKeyDataTextBox";
			this.publicKeyDataTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.publicKeyDataTextBox.Size = new System.Drawing.Size(562, 207);
			this.publicKeyDataTextBox.TabIndex = 0;
			this.publicKeyDataTextBox.ModifiedChanged += new System.EventHandler(this.publicKeyDataTextBox_ModifiedChanged);
			// 
			// gbPublicKeyDropDown
			// 
			this.publicKeyFileGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.publicKeyFileGroupBox.Controls.Add(this.publicKeyOpenButton);
			this.publicKeyFileGroupBox.Controls.Add(this.publicKeyFileTextBox);
			this.publicKeyFileGroupBox.Controls.Add(this.publicKeyBrowseButton);
			this.publicKeyFileGroupBox.Location = new System.Drawing.Point(3, 3);
			this.publicKeyFileGroupBox.Name = "publicKeyFileGroupBox";
			this.publicKeyFileGroupBox.Size = new System.Drawing.Size(574, 46);
			this.publicKeyFileGroupBox.TabIndex = 0;
			this.publicKeyFileGroupBox.TabStop = false;
			this.publicKeyFileGroupBox.Text = "Public Key";
			// 
			// btnPublicKeyOpen
			// 
			this.publicKeyOpenButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.publicKeyOpenButton.Location = new System.Drawing.Point(493, 17);
			this.publicKeyOpenButton.Name = "publicKeyOpenButton";
			this.publicKeyOpenButton.Size = new System.Drawing.Size(75, 23);
			this.publicKeyOpenButton.TabIndex = 2;
			this.publicKeyOpenButton.Text = "Op&en";
			this.publicKeyOpenButton.Click += new System.EventHandler(this.openButton_Click);
			// 
			// txtPublicKeyFile
			// 
			this.publicKeyFileTextBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.publicKeyFileTextBox.Location = new System.Drawing.Point(6, 19);
			this.publicKeyFileTextBox.Name = "publicKeyFileTextBox";
			this.publicKeyFileTextBox.Size = new System.Drawing.Size(400, 20);
			this.publicKeyFileTextBox.TabIndex = 0;
			// 
			// btnPublicKeyBrowse
			// 
			this.publicKeyBrowseButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.publicKeyBrowseButton.Location = new System.Drawing.Point(412, 17);
			this.publicKeyBrowseButton.Name = "publicKeyBrowseButton";
			this.publicKeyBrowseButton.Size = new System.Drawing.Size(75, 23);
			this.publicKeyBrowseButton.TabIndex = 1;
			this.publicKeyBrowseButton.Text = "&Browse...";
			this.publicKeyBrowseButton.Click += new System.EventHandler(this.browseButton_Click);
			// 
			// tpSshPublicKeyFile
			// 
			this.sshPublicKeyTab.Controls.Add(this.sshKeyFileGroupBox);
			this.sshPublicKeyTab.Controls.Add(this.sshKeyDataGroupBox);
			this.sshPublicKeyTab.Location = new System.Drawing.Point(4, 22);
			this.sshPublicKeyTab.Name = "sshPublicKeyTab";
			this.sshPublicKeyTab.Size = new System.Drawing.Size(580, 290);
			this.sshPublicKeyTab.TabIndex = 5;
			this.sshPublicKeyTab.Text = "SSH Public Key";
			// 
			// gbSshPublicKeyDropDown
			// 
			this.sshKeyFileGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.sshKeyFileGroupBox.Controls.Add(this.sshOpenButton);
			this.sshKeyFileGroupBox.Controls.Add(this.sshKeyFileTextBox);
			this.sshKeyFileGroupBox.Controls.Add(this.sshBrowseButton);
			this.sshKeyFileGroupBox.Location = new System.Drawing.Point(3, 3);
			this.sshKeyFileGroupBox.Name = "sshKeyFileGroupBox";
			this.sshKeyFileGroupBox.Size = new System.Drawing.Size(574, 46);
			this.sshKeyFileGroupBox.TabIndex = 0;
			this.sshKeyFileGroupBox.TabStop = false;
			this.sshKeyFileGroupBox.Text = "SSH Public Key";
			// 
			// btnSshPublicKeyFileOpen
			// 
			this.sshOpenButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.sshOpenButton.Location = new System.Drawing.Point(493, 17);
			this.sshOpenButton.Name = "sshOpenButton";
			this.sshOpenButton.Size = new System.Drawing.Size(75, 23);
			this.sshOpenButton.TabIndex = 2;
			this.sshOpenButton.Text = "Op&en";
			this.sshOpenButton.Click += new System.EventHandler(this.openButton_Click);
			// 
			// txtSshPublicKeyFile
			// 
			this.sshKeyFileTextBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.sshKeyFileTextBox.Location = new System.Drawing.Point(6, 19);
			this.sshKeyFileTextBox.Name = "sshKeyFileTextBox";
			this.sshKeyFileTextBox.Size = new System.Drawing.Size(400, 20);
			this.sshKeyFileTextBox.TabIndex = 0;
			// 
			// btnSshPublicKeyFileBrowse
			// 
			this.sshBrowseButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.sshBrowseButton.Location = new System.Drawing.Point(412, 17);
			this.sshBrowseButton.Name = "sshBrowseButton";
			this.sshBrowseButton.Size = new System.Drawing.Size(75, 23);
			this.sshBrowseButton.TabIndex = 1;
			this.sshBrowseButton.Text = "&Browse...";
			this.sshBrowseButton.Click += new System.EventHandler(this.browseButton_Click);
			// 
			// gbSshPublicKeyData
			// 
			this.sshKeyDataGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.sshKeyDataGroupBox.Controls.Add(this.sshKeyDataTextBox);
			this.sshKeyDataGroupBox.Location = new System.Drawing.Point(3, 55);
			this.sshKeyDataGroupBox.Name = "sshKeyDataGroupBox";
			this.sshKeyDataGroupBox.Size = new System.Drawing.Size(574, 232);
			this.sshKeyDataGroupBox.TabIndex = 1;
			this.sshKeyDataGroupBox.TabStop = false;
			this.sshKeyDataGroupBox.Text = "SSH Public Key Data";
			// 
			// txtSshPublicKeyData
			// 
			this.sshKeyDataTextBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.sshKeyDataTextBox.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ( (byte)(0) ));
			this.sshKeyDataTextBox.Location = new System.Drawing.Point(6, 19);
			this.sshKeyDataTextBox.Multiline = true;
			this.sshKeyDataTextBox.Name = "sshKeyDataTextBox";
			this.sshKeyDataTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.sshKeyDataTextBox.Size = new System.Drawing.Size(562, 207);
			this.sshKeyDataTextBox.TabIndex = 0;
			this.sshKeyDataTextBox.ModifiedChanged += new System.EventHandler(this.sshKeyDataTextBox_ModifiedChanged);
			// 
			// tpKeyFile
			// 
			this.keyFileTab.Controls.Add(this.keyFileGroupBox);
			this.keyFileTab.Controls.Add(this.keyDataGroupBox);
			this.keyFileTab.Location = new System.Drawing.Point(4, 22);
			this.keyFileTab.Name = "keyFileTab";
			this.keyFileTab.Size = new System.Drawing.Size(580, 290);
			this.keyFileTab.TabIndex = 6;
			this.keyFileTab.Text = "Key File";
			// 
			// gbKeyFileSelection
			// 
			this.keyFileGroupBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.keyFileGroupBox.Controls.Add(this.keyFileDescriptionLabel);
			this.keyFileGroupBox.Controls.Add(this.keyFilePasswordLabel);
			this.keyFileGroupBox.Controls.Add(this.keyFilePasswordTextBox);
			this.keyFileGroupBox.Controls.Add(this.keyFileLocationLabel);
			this.keyFileGroupBox.Controls.Add(this.keyFileOpenButton);
			this.keyFileGroupBox.Controls.Add(this.keyFilePathTextBox);
			this.keyFileGroupBox.Controls.Add(this.keyFileBrowseButton);
			this.keyFileGroupBox.Location = new System.Drawing.Point(3, 3);
			this.keyFileGroupBox.Name = "keyFileGroupBox";
			this.keyFileGroupBox.Size = new System.Drawing.Size(574, 105);
			this.keyFileGroupBox.TabIndex = 0;
			this.keyFileGroupBox.TabStop = false;
			this.keyFileGroupBox.Text = "Key File";
			// 
			// lblKeyFilePassword
			// 
			this.keyFilePasswordLabel.Location = new System.Drawing.Point(6, 80);
			this.keyFilePasswordLabel.Name = "keyFilePasswordLabel";
			this.keyFilePasswordLabel.Size = new System.Drawing.Size(120, 13);
			this.keyFilePasswordLabel.TabIndex = 3;
			this.keyFilePasswordLabel.Text = "&Password (Optional):";
			// 
			// txtKeyFilePassword
			// 
			this.keyFilePasswordTextBox.Location = new System.Drawing.Point(132, 77);
			this.keyFilePasswordTextBox.Name = "keyFilePasswordTextBox";
			this.keyFilePasswordTextBox.Size = new System.Drawing.Size(200, 20);
			this.keyFilePasswordTextBox.TabIndex = 2;
			this.keyFilePasswordTextBox.UseSystemPasswordChar = true;
			// 
			// lblKeyFileLocation
			// 
			this.keyFileLocationLabel.Location = new System.Drawing.Point(6, 51);
			this.keyFileLocationLabel.Name = "keyFileLocationLabel";
			this.keyFileLocationLabel.Size = new System.Drawing.Size(120, 13);
			this.keyFileLocationLabel.TabIndex = 0;
			this.keyFileLocationLabel.Text = "&File Location:";
			// 
			// btnKeyFileOpen
			// 
			this.keyFileOpenButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.keyFileOpenButton.Location = new System.Drawing.Point(493, 75);
			this.keyFileOpenButton.Name = "keyFileOpenButton";
			this.keyFileOpenButton.Size = new System.Drawing.Size(75, 23);
			this.keyFileOpenButton.TabIndex = 3;
			this.keyFileOpenButton.Text = "Op&en";
			this.keyFileOpenButton.Click += new System.EventHandler(this.openButton_Click);
			// 
			// txtKeyFile
			// 
			this.keyFilePathTextBox.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.keyFilePathTextBox.Location = new System.Drawing.Point(132, 48);
			this.keyFilePathTextBox.Name = "keyFilePathTextBox";
			this.keyFilePathTextBox.Size = new System.Drawing.Size(355, 20);
			this.keyFilePathTextBox.TabIndex = 0;
			this.keyFilePathTextBox.TextChanged += new System.EventHandler(this.keyFilePathTextBox_TextChanged);
			// 
			// btnKeyFileBrowse
			// 
			this.keyFileBrowseButton.Anchor = ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right) );
			this.keyFileBrowseButton.Location = new System.Drawing.Point(493, 46);
			this.keyFileBrowseButton.Name = "keyFileBrowseButton";
			this.keyFileBrowseButton.Size = new System.Drawing.Size(75, 23);
			this.keyFileBrowseButton.TabIndex = 1;
			this.keyFileBrowseButton.Text = "&Browse...";
			this.keyFileBrowseButton.Click += new System.EventHandler(this.browseButton_Click);
			// 
			// gbKeyFileInfo
			// 
			this.keyDataGroupBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.keyDataGroupBox.Controls.Add(this.keyFormatLabel);
			this.keyDataGroupBox.Controls.Add(this.keyFormatTextBox);
			this.keyDataGroupBox.Controls.Add(this.keyDataTextBox);
			this.keyDataGroupBox.Location = new System.Drawing.Point(3, 114);
			this.keyDataGroupBox.Name = "keyDataGroupBox";
			this.keyDataGroupBox.Size = new System.Drawing.Size(574, 173);
			this.keyDataGroupBox.TabIndex = 1;
			this.keyDataGroupBox.TabStop = false;
			this.keyDataGroupBox.Text = "Key Data";
			// 
			// lblKeyFileFormat
			// 
			this.keyFormatLabel.Location = new System.Drawing.Point(6, 16);
			this.keyFormatLabel.Name = "keyFormatLabel";
			this.keyFormatLabel.Size = new System.Drawing.Size(120, 13);
			this.keyFormatLabel.TabIndex = 1;
			this.keyFormatLabel.Text = "Key Format :";
			// 
			// txtKeyFileFormat
			// 
			this.keyFormatTextBox.Location = new System.Drawing.Point(132, 13);
			this.keyFormatTextBox.Name = "keyFormatTextBox";
			this.keyFormatTextBox.ReadOnly = true;
			this.keyFormatTextBox.Size = new System.Drawing.Size(200, 20);
			this.keyFormatTextBox.TabIndex = 2;
			// 
			// txtKeyFileData
			// 
			this.keyDataTextBox.Anchor = ( ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.keyDataTextBox.Font = new System.Drawing.Font("Courier New", 8.25F);
			this.keyDataTextBox.Location = new System.Drawing.Point(6, 39);
			this.keyDataTextBox.Multiline = true;
			this.keyDataTextBox.Name = "keyDataTextBox";
			this.keyDataTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.keyDataTextBox.Size = new System.Drawing.Size(562, 128);
			this.keyDataTextBox.TabIndex = 4;
			// 
			// lblKeyFileCaption
			// 
			this.keyFileDescriptionLabel.Anchor = ( ( (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right) );
			this.keyFileDescriptionLabel.ForeColor = System.Drawing.SystemColors.ControlText;
			this.keyFileDescriptionLabel.Location = new System.Drawing.Point(6, 16);
			this.keyFileDescriptionLabel.Name = "keyFileDescriptionLabel";
			this.keyFileDescriptionLabel.Size = new System.Drawing.Size(562, 26);
			this.keyFileDescriptionLabel.TabIndex = 6;
			this.keyFileDescriptionLabel.Text = "Use the Browse button below to select a private key file. Key files of all standa" +
    "rd formats are supported including: PFX, PPK, OpenSSH, PEM, etc. After selecting" +
    " a file enter the password (if any) and press Open to load the key.";
			// 
			// CertificateSelectorForm
			// 
			this.AcceptButton = this.okButton;
			this.CancelButton = this.cancelButton;
			this.ClientSize = new System.Drawing.Size(612, 369);
			this.Controls.Add(this.mainTabControl);
			this.Controls.Add(this.okButton);
			this.Controls.Add(this.clearButton);
			this.Controls.Add(this.cancelButton);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "CertificateSelectorForm";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Select a Public Key or Certificate";
			this.mainTabControl.ResumeLayout(false);
			this.systemStoreTab.ResumeLayout(false);
			this.systemCertificatesGroupBox.ResumeLayout(false);
			this.systemStoreGroupBox.ResumeLayout(false);
			this.userStoreTab.ResumeLayout(false);
			this.userAccountGroupBox.ResumeLayout(false);
			this.userCertificatesGroupBox.ResumeLayout(false);
			this.userStoreGroupBox.ResumeLayout(false);
			this.pfxTab.ResumeLayout(false);
			this.pfxCertificatesGroupBox.ResumeLayout(false);
			this.pfxFileGroupBox.ResumeLayout(false);
			this.pfxFileGroupBox.PerformLayout();
			this.pemTab.ResumeLayout(false);
			this.pemFileGroupBox.ResumeLayout(false);
			this.pemFileGroupBox.PerformLayout();
			this.pemKeyGroupBox.ResumeLayout(false);
			this.pemKeyGroupBox.PerformLayout();
			this.ppkTab.ResumeLayout(false);
			this.ppkFileGroupBox.ResumeLayout(false);
			this.ppkFileGroupBox.PerformLayout();
			this.ppkKeyGroupBox.ResumeLayout(false);
			this.ppkKeyGroupBox.PerformLayout();
			this.publicKeyTab.ResumeLayout(false);
			this.publicKeyDataGroupBox.ResumeLayout(false);
			this.publicKeyDataGroupBox.PerformLayout();
			this.publicKeyFileGroupBox.ResumeLayout(false);
			this.publicKeyFileGroupBox.PerformLayout();
			this.sshPublicKeyTab.ResumeLayout(false);
			this.sshKeyFileGroupBox.ResumeLayout(false);
			this.sshKeyFileGroupBox.PerformLayout();
			this.sshKeyDataGroupBox.ResumeLayout(false);
			this.sshKeyDataGroupBox.PerformLayout();
			this.keyFileTab.ResumeLayout(false);
			this.keyFileGroupBox.ResumeLayout(false);
			this.keyFileGroupBox.PerformLayout();
			this.keyDataGroupBox.ResumeLayout(false);
			this.keyDataGroupBox.PerformLayout();
			this.ResumeLayout(false);

		}

		/// <summary>
		/// Emptying the four path boxes fires their TextChanged handlers, which also wipe the
		/// related password boxes, key text and the PFX certificate list.
		/// </summary>
		private void clearButton_Click(object sender, System.EventArgs e) {
			systemCertificateList.SelectedItems.Clear();
			this.userCertificateList.SelectedItems.Clear();
			this.pfxCertificateList.SelectedItems.Clear();
			this.pfxFileTextBox.Text = this.pemFileTextBox.Text = this.ppkFileTextBox.Text = this.keyFilePathTextBox.Text = "";
			this.selectedEntry = null;
			this.clearButton.Enabled = false;
		}

		/// <summary>
		/// Called with null arguments from the constructor and the SelectedEntry setter as well as
		/// by the tab control. Only the two store tabs reload; file and key tabs keep their
		/// contents.
		/// </summary>
		private void mainTabControl_SelectedIndexChanged(object sender, System.EventArgs e) {
			if (this.DesignMode) return;
			// OK is disabled on every switch. Loading stores selects the first store, whose
			// listing auto-selects the first certificate and enables OK again if the store is not
			// empty.
			this.okButton.Enabled = false;
			if (this.mainTabControl.SelectedTab == this.systemStoreTab) {
				LoadStores((int)nsoftware.AlsaTro.CertStoreTypes.cstMachine, this.systemStoreComboBox);
			} else if (this.mainTabControl.SelectedTab == this.userStoreTab) {
				LoadUserStores();
			}
		}

		/// <summary>
		/// Chain, key, error and log callbacks are accepted and ignored; only the certificate and
		/// store list callbacks feed the form.
		/// </summary>
		void ICertificateEvents.FireCertChain(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, int trustStatus, int trustInfo) {
		}
		void ICertificateEvents.FireCertList(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, bool hasPrivateKey) {
			// In private-key mode, certificates reported without a private key never reach the
			// list.
			if (privateKeysOnly && !hasPrivateKey) return;
			// The entry records the backend's current store type, store and password alongside the
			// encoded certificate, so the SelectedEntry setter can later reopen the same source.
			certificates.Add(new CertificateEntry(backend.GetStoreType(), backend.GetStore(), backend.GetStorePassword(), certEncoded));
		}
		void ICertificateEvents.FireKeyList(string keyContainer, int keyType, string algId, int keyLen) {
		}
		void ICertificateEvents.FireError(int errorCode, string description) {
		}
		void ICertificateEvents.FireStoreList(string certStore) {
			stores.Add(certStore);
		}
		void ICertificateEvents.FireLog(int logLevel, string message, string logType) {
		}

		/// <summary>
		/// Reading returns the current pick. Writing moves the dialog to the tab for the entry's
		/// store type and reloads that source so the entry is shown selected again.
		/// </summary>
		protected CertificateEntry SelectedEntry {
			get {
				return this.selectedEntry;
			}
			// Two passes over the store type: the first picks the tab, then the tab handler
			// reloads store lists, and the second reopens the source and selects the entry. Store
			// types missing from both switches leave the tab unchanged and select nothing.
			set {
				try {
					if (value != null) {
						switch (value.GetStoreType()) {
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstUser: { this.mainTabControl.SelectedTab = userStoreTab; break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstMachine: { this.mainTabControl.SelectedTab = systemStoreTab; break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPFXFile: { this.mainTabControl.SelectedTab = pfxTab; break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPEMKeyFile: { this.mainTabControl.SelectedTab = pemTab; break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPPKFile: { this.mainTabControl.SelectedTab = ppkTab; break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPublicKeyFile: case (int)nsoftware.AlsaTro.CertStoreTypes.cstPublicKeyBlob: { this.mainTabControl.SelectedTab = publicKeyTab; break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstSSHPublicKeyBlob: case (int)nsoftware.AlsaTro.CertStoreTypes.cstSSHPublicKeyFile: { this.mainTabControl.SelectedTab = sshPublicKeyTab; break; }
						}
					} else {
						// A null value resets to the system store tab; selectedEntry then ends as
						// the first certificate of the first machine store, if any.
						this.mainTabControl.SelectedTab = systemStoreTab;
					}
					mainTabControl_SelectedIndexChanged(null, null);
					if (value != null) {
						switch (value.GetStoreType()) {
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstUser: { SelectCertificate(this.userCertificateList, value); break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstMachine: { SelectCertificate(this.systemCertificateList, value); break; }
							// The path is set before the password because setting the path fires
							// pfxFileTextBox_TextChanged, which wipes the password box and the
							// list; reversing the order would open the file with an empty
							// password.
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPFXFile: { pfxFileTextBox.Text = CertificateTextHelper.DecodeUtf8(value.GetStore()); pfxPasswordTextBox.Text = value.GetStorePassword(); OpenStore((int)nsoftware.AlsaTro.CertStoreTypes.cstPFXFile, pfxFileTextBox.Text, pfxPasswordTextBox.Text); ListCertificates(this.pfxCertificateList); SelectCertificate(this.pfxCertificateList, value); break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPEMKeyFile: { ShowPemKey(value); break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPPKFile: { ShowPpkKey(value); break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstPublicKeyFile: case (int)nsoftware.AlsaTro.CertStoreTypes.cstPublicKeyBlob: { ShowPublicKey(value); break; }
							case (int)nsoftware.AlsaTro.CertStoreTypes.cstSSHPublicKeyBlob: case (int)nsoftware.AlsaTro.CertStoreTypes.cstSSHPublicKeyFile: { ShowSshPublicKey(value); break; }
						}
					}
				} catch (System.Exception ex) {
					System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Reloading Certificate", 
					                                     System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				}
			}
		}

		private void LoadUserStores() {
			string domain = System.Environment.UserDomainName;
			string user = System.Environment.UserName;
			if (domain.Length > 0) {
				currentUserLabel.Text = domain + "\\" + user;
			} else {
				currentUserLabel.Text = user;
			}
			LoadStores((int)nsoftware.AlsaTro.CertStoreTypes.cstUser, this.userStoreComboBox);
		}

		/// <summary>
		/// Only the user and machine store types call a listing method; any other type leaves the
		/// combo box empty. When stores are found, selecting index 0 triggers the combo box
		/// handler, which opens that store and lists its certificates.
		/// </summary>
		private void LoadStores(int storeType, System.Windows.Forms.ComboBox comboBox) {
			stores.Clear();
			comboBox.Items.Clear();
			backend.SetStoreType(storeType);
			switch (storeType) {
				case (int)nsoftware.AlsaTro.CertStoreTypes.cstUser: { backend.ListUserStores(); break; }
				case (int)nsoftware.AlsaTro.CertStoreTypes.cstMachine: { backend.ListSystemStores(); break; }
			}
			foreach(string store in stores) {
				comboBox.Items.Add(store);
			}
			if (comboBox.Items.Count > 0) {
				comboBox.SelectedIndex = 0;
			}
			stores.Clear();
		}

		/// <summary>
		/// Type and password are set before OpenStore so the open uses them; the store name is
		/// passed as UTF-8 bytes from EncodeUtf8.
		/// </summary>
		private void OpenStore(int storeType, string store, string password) {
			backend.SetStoreType(storeType);
			backend.SetStorePassword(password);
			backend.OpenStore(CertificateTextHelper.EncodeUtf8(store));
		}

		/// <summary>
		/// The store name is the combo box's selected text, opened with an empty password.
		/// </summary>
		private void userStoreComboBox_SelectedIndexChanged(object sender, System.EventArgs e) {
			OpenStore((int)nsoftware.AlsaTro.CertStoreTypes.cstUser, (string)((System.Windows.Forms.ComboBox)sender).SelectedItem, "");
			ListCertificates(this.userCertificateList);
		}

		private void systemStoreComboBox_SelectedIndexChanged(object sender, System.EventArgs e) {
			OpenStore((int)nsoftware.AlsaTro.CertStoreTypes.cstMachine, (string)((System.Windows.Forms.ComboBox)sender).SelectedItem, "");
			ListCertificates(this.systemCertificateList);
		}

		/// <summary>
		/// Each row shows subject, issuer, formatted expiration and thumbprint, and keeps its
		/// CertificateEntry in Tag for later clicks and SelectCertificate. A non-empty list
		/// auto-selects its first row, which sets selectedEntry and enables OK and Clear.
		/// </summary>
		private void ListCertificates(System.Windows.Forms.ListView listView) {
			listView.Items.Clear();
			listView.Focus();
			certificates.Clear();
			backend.ListCertificates();
			foreach (CertificateEntry entry in certificates) {
				System.Windows.Forms.ListViewItem item = new System.Windows.Forms.ListViewItem();
				item.Text = entry.GetSubject();
				item.SubItems.Add(entry.GetIssuer());
				item.SubItems.Add(FormatExpirationDate(entry.GetExpirationDate()));
				item.SubItems.Add(entry.GetThumbprint());
				item.Tag = entry;
				listView.Items.Add(item);
			}
			certificates.Clear();
			if (listView.Items.Count > 0) {
				SelectCertificate(listView, (CertificateEntry)listView.Items[0].Tag);
			}
		}

		/// <summary>
		/// Mouse clicks are the only way a user pick reaches the backend; selection made in code
		/// through SelectCertificate does not call backend.SetSelectedCertificate.
		/// </summary>
		private void certificateList_Click(object sender, System.EventArgs e) {
			System.Windows.Forms.ListView listView = sender as System.Windows.Forms.ListView;
			if (listView == null || listView.SelectedItems.Count <= 0) return;
			this.selectedEntry = (CertificateEntry)listView.SelectedItems[0].Tag;
			backend.SetSelectedCertificate(this.selectedEntry);
			this.clearButton.Enabled = this.okButton.Enabled = true;
		}

		/// <summary>
		/// Matches rows to the entry by subject text only, not by thumbprint. With no match the
		/// selection is cleared and selectedEntry keeps its previous value.
		/// </summary>
		private void SelectCertificate(System.Windows.Forms.ListView listView, CertificateEntry entry) {
			listView.SelectedItems.Clear();
			listView.Focus();
			// The loop does not stop at the first match, so when several rows share a subject the
			// last one ends as selectedEntry.
			foreach (System.Windows.Forms.ListViewItem item in listView.Items) {
				CertificateEntry itemEntry = (CertificateEntry)item.Tag;
				if (!CertificateTextHelper.EqualsCaseSensitive(entry.GetSubject(), itemEntry.GetSubject())) {
					continue;
				}
				item.Selected = true;
				item.Focused = true;
				this.selectedEntry = itemEntry;
				this.clearButton.Enabled = this.okButton.Enabled = true;
			}
		}

		/// <summary>
		/// Branches on sender. pfxOpenButton is wired here, so for PFX a browse is followed by an
		/// open and listing. Any sender not matched above, such as pemBrowseButton, falls through
		/// to the PEM branch.
		/// </summary>
		private void browseButton_Click(object sender, System.EventArgs e) {
			// Picking a new path clears the password box through pfxFileTextBox_TextChanged, so a
			// new file is first opened with an empty password; if that throws, the password prompt
			// takes over.
			if (sender == this.pfxOpenButton) {
				if (BrowseForFile(this.pfxFileTextBox, "PFX Files (*.pfx;*.p12)|*.pfx;*.p12")) {
					try {
						OpenStore((int)nsoftware.AlsaTro.CertStoreTypes.cstPFXFile, this.pfxFileTextBox.Text, this.pfxPasswordTextBox.Text);
						ListCertificates(this.pfxCertificateList);
					} catch (System.Exception) {
						PromptForPfxPassword();
					}
				}
				return;
			}
			if (sender == this.publicKeyBrowseButton) {
				BrowseForFile(this.publicKeyFileTextBox, "Certificate Files (*.cer;*.der)|*.cer;*.der");
				return;
			}
			if (sender == this.sshBrowseButton) {
				BrowseForFile(this.sshKeyFileTextBox, "SSH Public Key Files (*)|*");
				return;
			}
			if (sender == this.ppkBrowseButton) {
				BrowseForFile(this.ppkFileTextBox, "PuTTY Private Key Files (*.ppk)|*.ppk");
				return;
			}
			if (sender == this.keyFileBrowseButton) {
				BrowseForFile(this.keyFilePathTextBox, "All Files (*.*)|*.*|PFX Files (*.pfx;*.p12)|*.pfx;*.p12|PuTTY Private Key Files (*.ppk)|*.ppk|Private Key Files (*.pem;*.priv)|*.pem;*.priv", false);
				return;
			}
			if (this.privateKeysOnly) {
				BrowseForFile(this.pemFileTextBox, "Private Key Files (*.pem;*.priv)|*.pem;*.priv");
			} 
			else 
			{
				BrowseForFile(this.pemFileTextBox, "Public Key Files (*.pem;*.pub)|*.pem;*.pub|Private Key Files (*.priv)|*.priv");
			}
		}

		/// <summary>
		/// Repeats the prompt until a password opens and lists the file or the user cancels;
		/// failures are swallowed and simply ask again. Only a successful password is copied back
		/// into the PFX password box.
		/// </summary>
		private void PromptForPfxPassword() {
			PasswordDialog dialog = new PasswordDialog();
			bool opened = false;
			while (!opened) {
				try {
					if (System.Windows.Forms.DialogResult.OK == dialog.ShowDialog(this)) {
						OpenStore((int)nsoftware.AlsaTro.CertStoreTypes.cstPFXFile, this.pfxFileTextBox.Text, dialog.GetPassword());
						ListCertificates(this.pfxCertificateList);
						opened = true;
					} else {
						break;
					}
				} catch {
					opened = false;
				}
			}
			if (opened) this.pfxPasswordTextBox.Text = dialog.GetPassword();
			dialog.Dispose();
		}

		private bool BrowseForFile(System.Windows.Forms.TextBox textBox, string filter) {
			return BrowseForFile(textBox, filter, true);
		}

		/// <summary>
		/// Returns true only when the user confirms a file, after writing its path to the box; that
		/// write fires the box's TextChanged handler. With setFilter false the shared dialog keeps
		/// whatever Filter it last had.
		/// </summary>
		private bool BrowseForFile(System.Windows.Forms.TextBox textBox, string filter, bool setFilter) {
			// Every filter gets an all-files choice appended; for example "PuTTY Private Key Files
			// (*.ppk)|*.ppk" becomes two choices, the second being All Files (*.*).
			if (setFilter) this.openFileDialog.Filter = filter + "|All Files (*.*)|*.*";
			if (this.openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK) {
				textBox.Text = this.openFileDialog.FileName;
				return true;
			}
			return false;
		}

		/// <summary>
		/// The path is written first because pemFileTextBox_TextChanged wipes the password and key
		/// boxes; those are filled afterwards. Decoded public data, when not empty, is appended to
		/// the key text after a line break.
		/// </summary>
		private void ShowPemKey(CertificateEntry entry) {
			this.pemFileTextBox.Text = CertificateTextHelper.DecodeUtf8(entry.GetStore());
			this.pemPasswordTextBox.Text = entry.GetStorePassword();
			this.pemKeyTextBox.Text = entry.GetKeyText();
			string publicKey = CertificateTextHelper.DecodeUtf8(entry.GetEncoded());
			if (publicKey.Length > 0) {
				this.pemKeyTextBox.Text += "\r\n" + publicKey;
			}
			this.selectedEntry = entry;
			this.clearButton.Enabled = this.okButton.Enabled = true;
		}

		/// <summary>
		/// Same order and layout as ShowPemKey, using the PPK boxes and ppkFileTextBox_TextChanged.
		/// </summary>
		private void ShowPpkKey(CertificateEntry entry) {
			this.ppkFileTextBox.Text = CertificateTextHelper.DecodeUtf8(entry.GetStore());
			this.ppkPasswordTextBox.Text = entry.GetStorePassword();
			this.ppkKeyTextBox.Text = entry.GetKeyText();
			string publicKey = CertificateTextHelper.DecodeUtf8(entry.GetEncoded());
			if (publicKey.Length > 0) {
				this.ppkKeyTextBox.Text += "\r\n" + publicKey;
			}
			this.selectedEntry = entry;
			this.clearButton.Enabled = this.okButton.Enabled = true;
		}

		/// <summary>
		/// The path is written first because keyFilePathTextBox_TextChanged wipes the password,
		/// format and data boxes. The format box is filled only for PFX, PEM and PPK store types
		/// and stays empty for others.
		/// </summary>
		private void ShowKeyFile(CertificateEntry entry) {
			int storeType = entry.GetStoreType();
			this.keyFilePathTextBox.Text = CertificateTextHelper.DecodeUtf8(entry.GetStore());
			this.keyFilePasswordTextBox.Text = entry.GetStorePassword();
			// A PFX entry shows certificate details instead of key text, with the raw expiration
			// string rather than the short date used in the lists.
			if (storeType == (int)nsoftware.AlsaTro.CertStoreTypes.cstPFXFile) {
				this.keyDataTextBox.Text = string.Format("Certificate Details: \r\n  Subject: {0}\r\n  Issuer: {1}\r\n  Exp Date: {2}\r\n\r\nNote: If your PFX file contains multiple certificates use the PFX tab to select the desired certificate.",
				                             entry.GetSubject(), entry.GetIssuer(), entry.GetExpirationDate());
			} else {
				this.keyDataTextBox.Text = entry.GetKeyText();
				string publicKey = CertificateTextHelper.DecodeUtf8(entry.GetEncoded());
				if (publicKey.Length > 0) {
					this.keyDataTextBox.Text += "\r\n" + publicKey;
				}
			}
			if (storeType == (int)nsoftware.AlsaTro.CertStoreTypes.cstPFXFile) {
				this.keyFormatTextBox.Text = "PFX";
			} else if (storeType == (int)nsoftware.AlsaTro.CertStoreTypes.cstPEMKeyFile) {
				this.keyFormatTextBox.Text = "PEM";
			} else if (storeType == (int)nsoftware.AlsaTro.CertStoreTypes.cstPPKFile) {
				this.keyFormatTextBox.Text = "PPK";
			}
			this.selectedEntry = entry;
			this.clearButton.Enabled = this.okButton.Enabled = true;
		}

		/// <summary>
		/// Each Open button builds a CertificateEntry from its own tab's boxes and shows it; any
		/// exception from loading or parsing is reported in a message box and leaves the previous
		/// selection in place.
		/// </summary>
		private void openButton_Click(object sender, System.EventArgs e) {
			try {
				if (sender == this.pemOpenButton) {
					ShowPemKey(new CertificateEntry((int)nsoftware.AlsaTro.CertStoreTypes.cstPEMKeyFile, this.pemFileTextBox.Text, this.pemPasswordTextBox.Text, "*"));
					return;
				}
				if (sender == this.ppkOpenButton) {
					ShowPpkKey(new CertificateEntry((int)nsoftware.AlsaTro.CertStoreTypes.cstPPKFile, this.ppkFileTextBox.Text, this.ppkPasswordTextBox.Text, "*"));
					return;
				}
				if (sender == this.publicKeyOpenButton) {
					ShowPublicKey(new CertificateEntry(this.publicKeyFileTextBox.Text));
					return;
				}
				if (sender == this.sshOpenButton) {
					ShowSshPublicKey(new CertificateEntry((int)nsoftware.AlsaTro.CertStoreTypes.cstSSHPublicKeyFile, this.sshKeyFileTextBox.Text, "", "*"));
					return;
				}
				if (sender == this.keyFileOpenButton) {
					ShowKeyFile(new CertificateEntry((int)nsoftware.AlsaTro.CertStoreTypes.cstAuto, this.keyFilePathTextBox.Text, this.keyFilePasswordTextBox.Text, "*"));
				}
			} catch (System.Exception ex) {
				System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Opening File", 
				                                     System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
			}
		}

		/// <summary>
		/// After a successful logon, impersonation starts and the user stores reload under the new
		/// account. Any failure, including one during reloading, undoes impersonation before the
		/// error is shown.
		/// </summary>
		private void changeUserButton_Click(object sender, System.EventArgs e) {
			try {
				LogonForm logonForm = new LogonForm();
				logonForm.ApplyLocalization(this.Resources);
				if (logonForm.ShowDialog(this) == System.Windows.Forms.DialogResult.OK) {
					impersonator.ImpersonateUser(logonForm.GetUsername(), logonForm.GetPassword());
					LoadUserStores();
				}
			} catch (System.Exception ex) {
				impersonator.UndoImpersonation();
				System.Windows.Forms.MessageBox.Show(this, ex.Message, "Failed User Change", 
				                                     System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
			}
		}

		/// <summary>
		/// Unmasks or masks only the PFX password box; the other password boxes stay masked.
		/// </summary>
		private void showPasswordCheckBox_CheckedChanged(object sender, System.EventArgs e) {
			if (sender == this.showPasswordCheckBox) {
				this.pfxPasswordTextBox.UseSystemPasswordChar = !this.showPasswordCheckBox.Checked;
			}
		}

		/// <summary>
		/// A new path makes earlier key data stale, so each path box clears its own password and
		/// key display; ShowPemKey, ShowPpkKey, ShowKeyFile and the PFX branch of SelectedEntry
		/// depend on this by writing the path first.
		/// </summary>
		private void ppkFileTextBox_TextChanged(object sender, System.EventArgs e) {
			this.ppkPasswordTextBox.ResetText();
			this.ppkKeyTextBox.ResetText();
		}

		private void pemFileTextBox_TextChanged(object sender, System.EventArgs e) {
			this.pemPasswordTextBox.ResetText();
			this.pemKeyTextBox.ResetText();
		}

		private void pfxFileTextBox_TextChanged(object sender, System.EventArgs e) {
			this.pfxPasswordTextBox.ResetText();
			this.pfxCertificateList.Items.Clear();
		}

		private void keyFilePathTextBox_TextChanged(object sender, System.EventArgs e) {
			this.keyFilePasswordTextBox.ResetText();
			this.keyFormatTextBox.ResetText();
			this.keyDataTextBox.ResetText();
		}

		/// <summary>
		/// Passed to LogonForm.ApplyLocalization by changeUserButton_Click.
		/// </summary>
		public System.Resources.ResourceManager Resources {
			get {
				return this.resourceManager;
			}
		}
		/// <summary>
		/// Runs when the Modified flag flips, so the text is parsed when the user first changes it
		/// after ShowPublicKey last reset the flag. Empty text clears the selection; otherwise the
		/// text, as UTF-8 bytes, becomes a new entry.
		/// </summary>
		private void publicKeyDataTextBox_ModifiedChanged(object sender, System.EventArgs e) {
			if (this.publicKeyDataTextBox.Modified) {
				try {
					string keyData = this.publicKeyDataTextBox.Text;
					if (keyData.Length == 0) {
						ShowPublicKey(null);
					} else {
						ShowPublicKey(new CertificateEntry(CertificateTextHelper.EncodeUtf8(keyData)));
					}
				} catch (System.Exception ex) {
					System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Parsing Public Key Data", 
					                                     System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				}
			}
		}

		/// <summary>
		/// Kind 8 is loaded from a file, so its path and decoded data are shown. Other kinds hold
		/// the pasted data in GetStore, and the file box is cleared.
		/// </summary>
		private void ShowPublicKey(CertificateEntry entry) {
			if (entry != null) {
				if (entry.GetStoreType() == (int)nsoftware.AlsaTro.CertStoreTypes.cstPublicKeyFile) {
					this.publicKeyFileTextBox.Text = CertificateTextHelper.DecodeUtf8(entry.GetStore());
					this.publicKeyDataTextBox.Text = CertificateTextHelper.DecodeUtf8(entry.GetEncoded());
				} else {
					this.publicKeyFileTextBox.Text = "";
					this.publicKeyDataTextBox.Text = CertificateTextHelper.DecodeUtf8(entry.GetStore());
				}
				this.clearButton.Enabled = this.okButton.Enabled = true;
			} else {
				this.clearButton.Enabled = this.okButton.Enabled = false;
			}
			// Resetting Modified after the form writes the box keeps this form's own text from
			// being parsed again as user input.
			this.publicKeyDataTextBox.Modified = false;
			this.selectedEntry = entry;
		}

		/// <summary>
		/// Works like the public key handler, but pasted text becomes an SSH public key blob entry
		/// with an empty password.
		/// </summary>
		private void sshKeyDataTextBox_ModifiedChanged(object sender, System.EventArgs e) {
			if (this.sshKeyDataTextBox.Modified) {
				try {
					string keyData = this.sshKeyDataTextBox.Text;
					if (keyData.Length == 0) {
						ShowSshPublicKey(null);
					} else {
						ShowSshPublicKey(new CertificateEntry((int)nsoftware.AlsaTro.CertStoreTypes.cstSSHPublicKeyBlob, CertificateTextHelper.EncodeUtf8(keyData), "", "*"));
					}
				} catch (System.Exception ex) {
					System.Windows.Forms.MessageBox.Show(this, ex.Message, "Error Parsing SSH Public Key Data", 
					                                     System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				}
			}
		}

		/// <summary>
		/// The box is rewritten with the entry's decoded data, so pasted text is replaced by what
		/// the entry returns from GetEncoded.
		/// </summary>
		private void ShowSshPublicKey(CertificateEntry entry) {
			if (entry != null) {
				this.sshKeyDataTextBox.Text = CertificateTextHelper.DecodeUtf8(entry.GetEncoded());
				this.clearButton.Enabled = this.okButton.Enabled = true;
			} else {
				this.clearButton.Enabled = this.okButton.Enabled = false;
			}
			// Cleared so the form's own write does not count as a user edit and the next real edit
			// raises ModifiedChanged again.
			this.sshKeyDataTextBox.Modified = false;
			this.selectedEntry = entry;
		}

		/// <summary>
		/// Static initializers run before any static method is used, so placing this after
		/// FormatExpirationDate is harmless.
		/// </summary>
		private static System.IFormatProvider invariantCulture = System.Globalization.CultureInfo.InvariantCulture;
	}
}
