/*
 * Provides Windows user impersonation and two modal Windows Forms dialogs: one for entering a
 * username and password, one for viewing and editing free-form text. UserImpersonator logs a user
 * on through the Win32 LogonUser call and impersonates the returned token. It holds the
 * impersonation context and token handle until UndoImpersonation reverts the context and closes
 * the handle, and its finalizer runs the same undo. The dialogs expose their text boxes through
 * getter methods and report OK or Cancel through the buttons' DialogResult values.
 */
namespace WebSocketClient {
  using System.Runtime.InteropServices;
  using System.Security.Principal;
  using System.Windows.Forms;
  using System.Drawing;
  using System;
  using System.Resources;
  using System.Text;

  internal sealed class UserImpersonator {
    private WindowsImpersonationContext impersonationContext;

    [DllImport("kernel32.dll", EntryPoint = "CloseHandle", CharSet = CharSet.Auto)]
    internal static extern bool CloseHandle(nint handle);

    [DllImport("advapi32.dll", EntryPoint = "LogonUser", SetLastError = true)]
    public static extern bool LogonUser(string user, string domain, string password, int logonType, int logonProvider, out nint token);
    ~UserImpersonator() {
      UndoImpersonation();
    }
    internal void ImpersonateUser(string user, string password) {
      // Any earlier impersonation is reverted and its token closed first, so one instance holds at
      // most one token at a time.
      UndoImpersonation();
      string domain = "";
      int separatorIndex = user.IndexOf("\\");

      bool noDomain = separatorIndex <= -1;
      if(!noDomain) {
        domain = user.Substring(0, separatorIndex);
        user = user.Substring(separatorIndex + 1);
      }
      LogonUser(user, domain, password, 3, 0, out tokenHandle);
      // Failure is judged by the token still being zero after the call, and then a
      // CSystemException is thrown before any impersonation starts.
      noDomain = !(tokenHandle == System.IntPtr.Zero);
      if(!noDomain) {
        throw new nsoftware.Sys.Internal.Public.CSystemException();
      }
      this.impersonationContext = System.Security.Principal.WindowsIdentity.Impersonate(tokenHandle);
    }
    internal void UndoImpersonation() {
      bool skip = this.impersonationContext == null;
      if(!skip) {
        this.impersonationContext.Undo();
      }
      this.impersonationContext = null;
      skip = !(tokenHandle != System.IntPtr.Zero);
      if(!skip) {
        CloseHandle(tokenHandle);
      }
      tokenHandle = System.IntPtr.Zero;
    }
    private nint tokenHandle = System.IntPtr.Zero;
    public UserImpersonator() {
    }
  }

  internal class DataEntryForm : Form {
    private Button okButton;
    private Button cancelButton;
    private TextBox dataTextBox;
    /// <summary>
    /// The initial text is placed after InitializeComponent has created the text box.
    /// </summary>
    public DataEntryForm(string text) {
      this.InitializeComponent();
      SetEnteredText(text);
    }
    private void InitializeComponent() {
      dataTextBox = new TextBox();
      okButton = new Button();
      this.cancelButton = new Button();
      this.SuspendLayout();
      dataTextBox.Anchor = ((AnchorStyles) ((((AnchorStyles.Top | AnchorStyles.Bottom)
        | AnchorStyles.Left)
        | AnchorStyles.Right)));
      dataTextBox.Location = new Point(12, 12);
      dataTextBox.Multiline = true;
      dataTextBox.Name = "dataTextBox";
      dataTextBox.ScrollBars = ScrollBars.Both;
      dataTextBox.Size = new Size(518, 286);
      dataTextBox.TabIndex = 0;
      okButton.Anchor = ((AnchorStyles) ((AnchorStyles.Bottom | AnchorStyles.Right)));
      okButton.DialogResult = DialogResult.OK;
      okButton.Location = new Point(374, 304);
      okButton.Name = "okButton";
      okButton.Size = new Size(75, 23);
      okButton.TabIndex = 1;
      okButton.Text = "Ok";
      this.cancelButton.Anchor = ((AnchorStyles) ((AnchorStyles.Bottom | AnchorStyles.Right)));
      this.cancelButton.DialogResult = DialogResult.Cancel;
      this.cancelButton.Location = new Point(455, 304);
      this.cancelButton.Name = "cancelButton";
      this.cancelButton.Size = new Size(75, 23);
      this.cancelButton.TabIndex = 2;
      this.cancelButton.Text = "Cancel";
      ClientSize = new Size(542, 339);
      this.Controls.Add(this.cancelButton);
      this.Controls.Add(okButton);
      this.Controls.Add(dataTextBox);
      this.Name = "DataEntryForm";
      this.Text = "Enter Data";
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    public string GetEnteredText() {
      return dataTextBox.Text;
    }
    public void SetEnteredText(string text) {
      dataTextBox.Text = text;
    }
  }

  internal sealed class LogonForm : Form {
    private Label usernameLabel;
    private TextBox usernameTextBox;
    private TextBox passwordTextBox;
    private Button okButton;
    private Button cancelButton;
    private Label passwordLabel;
    public string GetUsername() {
      return this.usernameTextBox.Text;
    }
    public string GetPassword() {
      return this.passwordTextBox.Text;
    }
    /// <summary>
    /// A null manager leaves the built-in English captions in place.
    /// </summary>
    public void ApplyLocalization(ResourceManager resources) {
      if(resources != null) {
        this.Text = resources.GetString("Logon_Title");
        this.usernameLabel.Text = resources.GetString("Username");
        passwordLabel.Text = resources.GetString("Password");
        okButton.Text = resources.GetString("OK");
        cancelButton.Text = resources.GetString("Cancel");
      }
    }
    public LogonForm() {
      InitializeComponent();
    }
    private void InitializeComponent() {
      this.usernameLabel = new Label();
      passwordLabel = new Label();
      this.usernameTextBox = new TextBox();
      this.passwordTextBox = new TextBox();
      okButton = new Button();
      cancelButton = new Button();
      this.SuspendLayout();
      this.usernameLabel.AutoSize = true;
      this.usernameLabel.Location = new Point(12, 15);
      this.usernameLabel.Name = "usernameLabel";
      this.usernameLabel.Size = new Size(58, 13);
      this.usernameLabel.TabIndex = 0;
      this.usernameLabel.Text = "Username:";
      passwordLabel.AutoSize = true;
      passwordLabel.Location = new Point(12, 41);
      passwordLabel.Name = "passwordLabel";
      passwordLabel.Size = new Size(56, 13);
      passwordLabel.TabIndex = 1;
      passwordLabel.Text = "Password:";
      this.usernameTextBox.Anchor = ((AnchorStyles) (((AnchorStyles.Top | AnchorStyles.Left) | AnchorStyles.Right)));
      this.usernameTextBox.Location = new Point(76, 12);
      this.usernameTextBox.Name = "usernameTextBox";
      this.usernameTextBox.Size = new Size(226, 20);
      this.usernameTextBox.TabIndex = 0;
      this.passwordTextBox.Anchor = ((AnchorStyles) (((AnchorStyles.Top | AnchorStyles.Left) | AnchorStyles.Right)));
      this.passwordTextBox.Location = new Point(76, 38);
      this.passwordTextBox.Name = "passwordTextBox";
      this.passwordTextBox.PasswordChar = '*';
      this.passwordTextBox.Size = new Size(226, 20);
      this.passwordTextBox.TabIndex = 1;
      okButton.Anchor = ((AnchorStyles) ((AnchorStyles.Top | AnchorStyles.Right)));
      okButton.DialogResult = DialogResult.OK;
      okButton.Location = new Point(146, 64);
      okButton.Name = "okButton";
      okButton.Size = new Size(75, 23);
      okButton.TabIndex = 3;
      okButton.Text = "OK";
      cancelButton.Anchor = ((AnchorStyles) ((AnchorStyles.Top | AnchorStyles.Right)));
      cancelButton.DialogResult = DialogResult.Cancel;
      cancelButton.Location = new Point(227, 64);
      cancelButton.Name = "cancelButton";
      cancelButton.Size = new Size(75, 23);
      cancelButton.TabIndex = 4;
      cancelButton.Text = "Cancel";
      AcceptButton = okButton;
      CancelButton = cancelButton;
      ClientSize = new Size(314, 99);
      this.Controls.Add(cancelButton);
      this.Controls.Add(okButton);
      this.Controls.Add(this.passwordTextBox);
      this.Controls.Add(this.usernameTextBox);
      this.Controls.Add(passwordLabel);
      this.Controls.Add(this.usernameLabel);
      FormBorderStyle = FormBorderStyle.FixedDialog;
      this.Name = "UserSelectorForm";
      StartPosition = FormStartPosition.CenterParent;
      this.Text = "Enter a Username and Password";
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }
}
