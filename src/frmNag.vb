''' <summary>
''' Shows the evaluation notice with an embedded image and message on load, and offers three
''' buttons: Help opens the help file at its buying section, Play closes the form, and Code shows
''' frmRegister modally. A DialogResult.OK from registration sets CALConvert.BFR to 888 and closes
''' this form.
''' </summary>
Public Class frmNag


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private Sub frmNag_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        'SPR#14 - Display image.
        Me.pbxIcon.Image = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("CALConvert.CALConvert.png"))
        Me.lblNag.Text = "This is the evalution version of " + CALConvert.Const.APP_NAME + ". In this version you cannot create new categories or units, and you cannot import categories. Please purchase the full version to use all the features. " + ControlChars.NewLine + ControlChars.NewLine + "For purchasing instructions tap Help button." + ControlChars.NewLine + ControlChars.NewLine + "To enter your registration code tap Code button."

    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        Me.inpMain.Enabled = False
        ' Disposes the bitmap created in frmNag_Load, so the image must not be used once closing
        ' starts.
        Me.pbxIcon.Image.Dispose()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        CreateProcess.Call("peghelp.exe", CALConvert.Const.HELP_FILE + "#buy_calconvert")


    End Sub


    Private Sub btnPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlay.Click
        Me.Close()

    End Sub

    Private Sub btnCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCode.Click

        Dim result As System.Windows.Forms.DialogResult

        'added this to register form
        Dim fRegister As New frmRegister
        ' While the dialog is open it carries this form's title and this form's title is blank;
        ' whatever title the dialog ends with is copied back here afterwards.
        fRegister.Text = Me.Text
        Me.Text = ""
        result = fRegister.ShowDialog()
        Me.Text = fRegister.Text
        fRegister.Dispose()

        If result = DialogResult.OK Then

            CALConvert.BFR = 888
            Me.Close()

        End If

    End Sub


End Class
