''' <summary>
''' The screen used to add or edit a category.
''' </summary>
Public Class frmCategory
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Load replaces this default, based on whether a name was passed in.
	''' </summary>
	Private m_ActionType As Action = Action.[New]
	''' <summary>
	''' Must be set through Categories before OK is clicked.
	''' </summary>
	Private m_Categories As Categories
	Private m_strOriginalName As String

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
	''' Handles clicking on the OK button.
	''' </summary>
	Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
		' OrElse keeps OriginalName, which stays Nothing for a new category, from being read. A
		' rename that changes only letter case skips the duplicate check, so the category does not
		' clash with itself.
		If (Me.ActionType = Action.[New]) OrElse _
		 ((Me.ActionType = Action.Edit) AndAlso (Not (Me.tbxName.Text.ToUpper = Me.OriginalName.ToUpper))) Then
			If Me.m_Categories.IndexOf(Me.tbxName.Text) <> -1 Then
				MsgBox("Category with the name '" & Me.tbxName.Text & "' already exists.", MsgBoxStyle.Exclamation, [Const].APP_NAME)
				Exit Sub
			End If
		End If

		If Me.ActionType = Action.Edit Then
			' Rename first, then look the entry up by its new name; the old name may no longer be
			' found.
			Me.m_Categories(Me.m_Categories.IndexOf(Me.OriginalName)).Name = Me.tbxName.Text
			Me.m_Categories(Me.m_Categories.IndexOf(Me.tbxName.Text)).Information = Me.tbxInformation.Text
		Else
			Me.m_Categories.Add(New Category(Me.tbxName.Text, Me.tbxInformation.Text))
		End If

		' Sorting after every add or rename keeps the list in order.
		Me.m_Categories.Sort()
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	''' <summary>
	''' Handles clicking on the Cancel button.
	''' </summary>
	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		Me.DialogResult = DialogResult.Cancel
		Me.Close()
	End Sub

	''' <summary>
	''' The categories involved.
	''' </summary>
	Public Property Categories() As Categories
		Get
			Return Me.m_Categories
		End Get
		Set(ByVal Value As Categories)
			Me.m_Categories = Value
		End Set
	End Property

	''' <summary>
	''' Configure the page on load.
	''' </summary>
	Private Sub frmCategory_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Set at load so these limits of 20 and 225 replace the designer's 30 and 255.
		Me.tbxName.MaxLength = Category.NAME_LENGTH_MAX
		Me.tbxInformation.MaxLength = Category.INFO_LENGTH_MAX

		' The caller fills tbxName before showing the form to edit, so an empty name means a new
		' category and a prefilled one means editing.
		If Not (Me.tbxName.Text = "") Then
			' We are editing an existing category.
			Me.m_ActionType = Action.Edit
			Me.m_strOriginalName = Me.tbxName.Text
			Me.lblTitle.Text = "Edit " & Me.lblTitle.Text
		Else
			' We are adding a new entry.
			Me.m_ActionType = Action.[New]
			Me.lblTitle.Text = "New " & Me.lblTitle.Text
			' OK stays off until a name is typed; TextChanged turns it back on.
			Me.btnOK.Enabled = False
		End If

		Me.tbxName.Focus()
		Me.inpMain.Enabled = True
	End Sub

	''' <summary>
	''' What type of action?
	''' </summary>
	Public ReadOnly Property ActionType() As Action
		Get
			Return Me.m_ActionType
		End Get
	End Property

	''' <summary>
	''' Handle changes to the name text, mainly to determine if they can click OK or not.
	''' </summary>
	Private Sub tbxName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbxName.TextChanged
		' Any non-empty text enables OK, including spaces only.
		Me.btnOK.Enabled = (Me.tbxName.TextLength > 0)
	End Sub

	''' <summary>
	''' The original name, which is what is being edited.
	''' </summary>
	Public ReadOnly Property OriginalName() As String
		Get
			Return Me.m_strOriginalName
		End Get
	End Property

	''' <summary>
	''' Show the input panel.
	''' </summary>
	Private Sub tbxName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxName.GotFocus, tbxInformation.GotFocus
		Me.inpMain.Enabled = True
	End Sub

	''' <summary>
	''' Hide the input panel.
	''' </summary>
	Private Sub frmCategory_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		Me.inpMain.Enabled = False
	End Sub

	''' <summary>
	''' The types of action that can be passed to this screen.
	''' </summary>
	Public Enum Action
		[New] = 0
		Edit = 1
	End Enum

End Class
