// Opens part 002's dialogs in turn and prints what was chosen or typed: the certificate selector on the user store, on a PFX file when one is given ("file.pfx password"), then the logon and data-entry dialogs.
using System;
using System.Windows.Forms;
using WebSocketClient;

namespace CertificateDialogsExample {
  /// <summary>
  /// The selector keeps its choice in a protected property, so a subclass reads and presets it.
  /// </summary>
  internal sealed class Selector : CertificateSelectorForm {
    internal CertificateEntry Choice {
      get { return SelectedEntry; }
      set { SelectedEntry = value; }
    }
  }

  internal static class Program {
    [STAThread]
    private static void Main(string[] args) {
      Application.EnableVisualStyles();
      using (Selector selector = new Selector()) {
        Report("User store", selector.ShowDialog(), selector.Choice);
      }
      if (args.Length > 0) {
        try {
          CertificateEntry pfx = new CertificateEntry(2, args[0], args.Length > 1 ? args[1] : "", "*");
          using (Selector selector = new Selector()) {
            selector.Choice = pfx;
            Report("PFX file", selector.ShowDialog(), selector.Choice);
          }
        } catch (Exception ex) {
          Console.WriteLine("PFX file: " + ex.Message);
        }
      }
      using (LogonForm logon = new LogonForm()) {
        DialogResult result = logon.ShowDialog();
        Console.WriteLine("Logon: " + result + ", user \"" + logon.GetUsername() + "\", password of " + logon.GetPassword().Length + " characters");
      }
      using (DataEntryForm dataEntry = new DataEntryForm("Type here")) {
        DialogResult result = dataEntry.ShowDialog();
        Console.WriteLine("Data entry: " + result + ", text \"" + dataEntry.GetEnteredText() + "\"");
      }
    }

    private static void Report(string source, DialogResult result, CertificateEntry entry) {
      if (result != DialogResult.OK || entry == null) {
        Console.WriteLine(source + ": " + result + ", nothing chosen");
        return;
      }
      Console.WriteLine(source + ": " + entry.GetSubject() + ", issued by " + entry.GetIssuer() + ", expires " + entry.GetExpirationDate() + ", thumbprint " + entry.GetThumbprint());
    }
  }
}
