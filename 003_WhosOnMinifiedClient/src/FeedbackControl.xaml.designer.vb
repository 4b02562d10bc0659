Partial Public Class FeedbackControl

    Friend WithEvents txtName As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtCompany As Global.System.Windows.Controls.TextBox

    Friend WithEvents txtEmail As Global.System.Windows.Controls.TextBox

    Friend WithEvents Rating As Global.System.Windows.Controls.Slider

    Friend WithEvents txtFeedback As Global.System.Windows.Controls.TextBox

    Friend WithEvents btnSend As Global.System.Windows.Controls.Button

    Friend WithEvents btnCancel As Global.System.Windows.Controls.Button
End Class
