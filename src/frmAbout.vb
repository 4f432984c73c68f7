Imports System.Reflection
''' <summary>
''' The about screen.
''' </summary>
Public Class frmAbout
	Inherits System.Windows.Forms.Form

	Private WithEvents lblWebsitelink As New AlignAndClickableLabel
	Private WithEvents lblEmailLink As New AlignAndClickableLabel

	''' <summary>
	''' Inits the page.
	''' </summary>
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

	''' <summary>
	''' Handles the loading of this page including configuring the links.
	''' </summary>
	Private Sub frmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' GetManifestResourceStream returns Nothing when no embedded resource has this exact name,
		' and the Bitmap constructor then fails, so renaming the PNG or the root namespace breaks
		' the about screen.
		Me.pbxIcon.Image = New System.Drawing.Bitmap( _
			 Assembly.GetExecutingAssembly.GetManifestResourceStream("CALConvert.CALConvert.png"))

		Dim strVersion As String = Assembly.GetExecutingAssembly.GetName.Version.ToString
		strVersion = strVersion.Substring(0, strVersion.Length - 2)

		Me.lblTitle.Text = [Const].APP_NAME & " v" & strVersion

		' Only the exact value 488 shows the full-version text; every other value shows the
		' evaluation text.
		If BFR = 488 Then
			Me.lblStatus.Text = "Full version"
		Else
			Me.lblStatus.Text = "Evaluation version"
		End If

		' Assigning a new instance to a WithEvents field moves the Click handlers onto it, so the
		' links stay clickable.
		Me.lblWebsitelink = New AlignAndClickableLabel
		With Me.lblWebsitelink
			' Sits 12 pixels under its caption, so the caption at (44, 152) puts the link at (44,
			' 164).
			.Bounds = New System.Drawing.Rectangle( _
			 Me.lblWebsite.Location.X, (Me.lblWebsite.Location.Y + 12), 170, 16)
			.Text = "http://www.jalledex.com"
			.Font = New System.Drawing.Font(Me.Font.Name, Me.Font.Size, Drawing.FontStyle.Underline)
			.ForeColor = System.Drawing.Color.Blue
			.BackColor = Me.BackColor
			.TextAlign = HorizontalAlignment.Left
			' Setting Parent adds the label to the form, and BringToFront keeps it above the
			' designer controls.
			.Parent = Me
			.BringToFront()
		End With

		Me.lblEmailLink = New AlignAndClickableLabel
		With Me.lblEmailLink
			.Bounds = New System.Drawing.Rectangle( _
			 Me.lblEmail.Location.X, (Me.lblEmail.Location.Y + 12), 170, 16)
			.Text = "support@jalledex.com"
			.Font = New System.Drawing.Font(Me.Font.Name, Me.Font.Size, Drawing.FontStyle.Underline)
			.ForeColor = System.Drawing.Color.Blue
			.BackColor = Me.BackColor
			.TextAlign = HorizontalAlignment.Left
			.Parent = Me
			.BringToFront()
		End With
	End Sub

	''' <summary>Handles clicking on the email link label.</summary>
	Private Sub lblEmailLink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblEmailLink.Click
		CreateProcess.Call("tmail.exe", "mailto:support@jalledex.com?subject=" & [Const].APP_NAME)
	End Sub

	''' <summary>Handles clicking on the page link label.</summary>
	Private Sub lblWebsitelink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblWebsitelink.Click
		CreateProcess.Call("iexplore.exe", "http://www.jalledex.com/")
	End Sub

	''' <summary>
	''' Hides the input panel and releases the icon bitmap that is created anew on each load.
	''' </summary>
	Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
		Me.inpMain.Enabled = False
		Me.pbxIcon.Image.Dispose()
	End Sub
End Class
