// Asks for the password of a PFX file that did not open with the password typed on the PFX tab.
namespace WebSocketClient {
  using System.Drawing;
  using System.Windows.Forms;

  internal sealed class PasswordDialog : Form {
    private Label passwordLabel;
    private TextBox passwordTextBox;
    private Button okButton;
    private Button cancelButton;

    public PasswordDialog() {
      InitializeComponent();
    }
    public string GetPassword() {
      return passwordTextBox.Text;
    }
    private void InitializeComponent() {
      passwordLabel = new Label();
      passwordTextBox = new TextBox();
      okButton = new Button();
      cancelButton = new Button();
      this.SuspendLayout();
      passwordLabel.AutoSize = true;
      passwordLabel.Location = new Point(12, 15);
      passwordLabel.Text = "The file did not open. Enter its password:";
      passwordTextBox.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
      passwordTextBox.Location = new Point(12, 36);
      passwordTextBox.Size = new Size(290, 20);
      passwordTextBox.UseSystemPasswordChar = true;
      passwordTextBox.TabIndex = 0;
      okButton.DialogResult = DialogResult.OK;
      okButton.Location = new Point(146, 66);
      okButton.Size = new Size(75, 23);
      okButton.TabIndex = 1;
      okButton.Text = "OK";
      cancelButton.DialogResult = DialogResult.Cancel;
      cancelButton.Location = new Point(227, 66);
      cancelButton.Size = new Size(75, 23);
      cancelButton.TabIndex = 2;
      cancelButton.Text = "Cancel";
      AcceptButton = okButton;
      CancelButton = cancelButton;
      ClientSize = new Size(314, 101);
      this.Controls.Add(passwordLabel);
      this.Controls.Add(passwordTextBox);
      this.Controls.Add(okButton);
      this.Controls.Add(cancelButton);
      FormBorderStyle = FormBorderStyle.FixedDialog;
      StartPosition = FormStartPosition.CenterParent;
      this.Text = "PFX Password";
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }
}
