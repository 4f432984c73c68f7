' Edits the shared modGlobal.Options for the layout file, number format, decimal places and angle
' format. Load copies the options into the controls, the checkbox and format handlers enable or
' disable dependent controls, and Closing checks the layout file and writes the values back, so
' options change only when the form closes. The reset button only records the user's confirmation,
' which callers read through Reset.
Option Explicit On
Option Strict On

Public Class frmOptions
    Inherits System.Windows.Forms.Form

#Region " Declarations "

    ''' <summary>
    ''' Set only after the user confirms the reset prompt; nothing here restores categories, the
    ''' flag is only reported through Reset.
    ''' </summary>
    Dim m_reset As Boolean = False
    Dim m_dlgOpen As OpenFileDialog

#End Region

#Region " General procedures "

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Public Sub New(ByVal categories As CALConvert.Categories)
        Me.New()
    End Sub

    Private Sub btnReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReset.Click
        If MsgBox("All user created categories and changes to categories will be lost. Are you sure you want to restore default categories?", _
            MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        m_reset = True
    End Sub

    Public ReadOnly Property Reset() As Boolean
        Get
            Return m_reset
        End Get
    End Property

#End Region

#Region " Handles "

    ''' <summary>
    ''' inpMain is enabled only while the file name box has focus, and is disabled again on leaving
    ''' it and on closing.
    ''' </summary>
    Private Sub tbxFilename_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxFilename.GotFocus
        inpMain.Enabled = True
    End Sub

    Private Sub tbxFilename_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxFilename.LostFocus
        inpMain.Enabled = False
    End Sub

    Private Sub frmOptions_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If ckbUseLayoutFile.Checked Then
            ' The name box holds the file picked with the open dialog or typed. An empty file name
            ' passes. A missing file cancels the close and returns focus to the name box, so no
            ' option is saved.
            If Not tbxFilename.Text = "" AndAlso Not IO.File.Exists(tbxFilename.Text) Then
                MsgBox("Layout file '" & tbxFilename.Text & "' does not exist.", MsgBoxStyle.Critical)

                tbxFilename.SelectAll()
                tbxFilename.Focus()

                e.Cancel = True

                Exit Sub
            Else
                modGlobal.Options.LayoutFile = tbxFilename.Text
            End If
        End If

        ' The combo item order must match the enum values, since the selected index is cast
        ' directly; Load does the reverse.
        modGlobal.Options.ResultFormat = CType(cbxNumberFormat.SelectedIndex, modGlobal.ResultFormat)
        modGlobal.Options.DecimalPlaces = Convert.ToInt32(nudDecimalPlaces.Value)
        modGlobal.Options.AngleFormat = CType(cbxAngleFormat.SelectedIndex, modGlobal.AngleFormat)

        inpMain.Enabled = False
    End Sub

    Private Sub btnOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        ' The dialog is built once and kept, so the setup below runs only on the first click and
        ' later clicks reuse the same dialog.
        If m_dlgOpen Is Nothing Then
            m_dlgOpen = New OpenFileDialog

            If Not IO.Directory.Exists(modGlobal.[Const].MY_DOCUMENTS_APP_FOLDER) Then _
                IO.Directory.CreateDirectory(modGlobal.[Const].MY_DOCUMENTS_APP_FOLDER)

            m_dlgOpen.InitialDirectory = modGlobal.[Const].MY_DOCUMENTS_APP_FOLDER

            m_dlgOpen.Filter = "CALConvert Layout Files (*.ccl)|*.ccl|Text Files (*.txt)|*.txt|know types|*.ccl;*.txt"
            ' FilterIndex is 1-based, so 3 selects the combined *.ccl;*.txt entry.
            m_dlgOpen.FilterIndex = 3

            Dim inf As IO.FileInfo

            ' When the saved layout file still exists, browsing starts in its folder instead of
            ' the application folder.
            If Not modGlobal.Options.LayoutFile = "" AndAlso IO.File.Exists(modGlobal.Options.LayoutFile) Then
                inf = New IO.FileInfo(modGlobal.Options.LayoutFile)
                m_dlgOpen.InitialDirectory = inf.Directory.FullName
                inf = Nothing
            End If
        End If

        If m_dlgOpen.ShowDialog() = DialogResult.OK Then
            tbxFilename.Text = m_dlgOpen.FileName
        End If
    End Sub

    Private Sub frmOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Maximum is lowered from its default of 100 before Value is assigned below; a stored
        ' DecimalPlaces above 10 would make that assignment throw.
        nudDecimalPlaces.Maximum = 10

        ckbUseLayoutFile.Checked = Not modGlobal.Options.LayoutFile = ""
        If ckbUseLayoutFile.Checked Then tbxFilename.Text = modGlobal.Options.LayoutFile
        ' Setting Checked in code raises no CheckStateChanged here, so the layout controls are set now.
        ckbUseLayoutFile_CheckStateChanged(Nothing, Nothing)

        ' Assigning a different index raises SelectedIndexChanged, which sets the decimal places
        ' controls' enabled state.
        cbxNumberFormat.SelectedIndex = modGlobal.Options.ResultFormat
        nudDecimalPlaces.Value = modGlobal.Options.DecimalPlaces

        cbxAngleFormat.SelectedIndex = modGlobal.Options.AngleFormat
    End Sub

    Private Sub ckbUseLayoutFile_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ckbUseLayoutFile.CheckStateChanged
        ' The label and open button follow the box, so the file name can be edited or browsed only
        ' while a layout file is used.
        tbxFilename.Enabled = ckbUseLayoutFile.Checked

        lblLayout.Enabled = tbxFilename.Enabled
        btnOpen.Enabled = tbxFilename.Enabled
    End Sub

    Private Sub cbxNumberFormat_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxNumberFormat.SelectedIndexChanged
        ' Index 0 disables both the decimal places label and up-down; any other index, e.g. 1,
        ' enables them.
        lblDecimalPlaces.Enabled = Not (cbxNumberFormat.SelectedIndex = 0)
        nudDecimalPlaces.Enabled = lblDecimalPlaces.Enabled
    End Sub

#End Region

End Class
