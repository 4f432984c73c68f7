' Registration dialog: the user types a code, and btnRegister_Click checks it with IBANChecker. On
' success it writes an encrypted 100-byte record to REG_FILE and closes with OK. Cancel closes
' with Cancel and writes nothing. A context menu on the code box enables its edit commands from
' the box's current state and sends each one to a TextBox helper routine. inpMain is on only while
' the code box has focus. A resize handler picks one of two button layouts from the form width.
Imports System.IO
Imports System.Text
Imports CALConvert.[Const]

Public Class frmRegister

    ''' <summary>
    ''' Backing field read by the File property.
    ''' </summary>
    Private m_File As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub cmuRegCode_Popup(ByVal sender As Object, _
                            ByVal e As System.EventArgs) _
                            Handles cmuRegCode.Popup
        'Enables or disables the Undo, cut, copy, paste, clear, and select all options on the pop-up menu based on
        'the contents of the TextBox control.
        cmuRegCodeUndo.Enabled = TextBoxCanUndo()
        ' Cut, Copy and Clear all need selected text, so Copy and Clear reuse Cut's enabled state.
        cmuRegCodeCut.Enabled = tbxRegCode.SelectionLength > 0
        cmuRegCodeCopy.Enabled = cmuRegCodeCut.Enabled
        ' Paste depends on IsDataAvailable rather than on the text box contents.
        cmuRegCodePaste.Enabled = IsDataAvailable
        cmuRegCodeClear.Enabled = cmuRegCodeCut.Enabled
        cmuRegCodeSelectAll.Enabled = tbxRegCode.TextLength > 0

    End Sub

    Private Sub cmuRegCodeUndo_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles cmuRegCodeUndo.Click
        'Undoes the last entry into the TextBox control.
        TextBoxUndo()

    End Sub

    Private Sub cmuRegCodeCut_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles cmuRegCodeCut.Click
        'Cuts text in the TextBox control.
        TextBoxCut()

    End Sub

    Private Sub cmuRegCodeCopy_Click(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles cmuRegCodeCopy.Click
        'Copies text in the TextBox control.
        TextBoxCopy()

    End Sub

    Private Sub cmuRegCodePaste_Click(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) _
                                Handles cmuRegCodePaste.Click
        'Pastes text into the TextBox control.
        TextBoxPaste()

    End Sub

    Private Sub cmuRegCodeClear_Click(ByVal sender As System.Object, _
                                 ByVal e As System.EventArgs) _
                                Handles cmuRegCodeClear.Click
        'Clears text from the TextBox control.
        TextBoxClear()

    End Sub

    Private Sub cmuRegCodeSelectAll_Click(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) _
                            Handles cmuRegCodeSelectAll.Click
        'Selects all text in the TextBox control.
        tbxRegCode.SelectAll()

    End Sub

    Private Sub frmRegister_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tbxRegCode.Focus()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmRegister_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Turns inpMain off as LostFocus does, which covers a close that happens while the code
        ' box still has focus.
        inpMain.Enabled = False
    End Sub

    Private Sub tbxRegCode_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxRegCode.GotFocus
        inpMain.Enabled = True
    End Sub

    Private Sub tbxRegCode_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxRegCode.LostFocus
        inpMain.Enabled = False
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        ' Starts the help viewer with HELP_FILE plus an anchor appended after '#'.
        CreateProcess.Call("peghelp.exe", [Const].HELP_FILE & "#buy_calconvert")
    End Sub

    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click

        Dim regCheck As New CALConvert.IBANChecker

        ' The code is checked before any file is touched, so an invalid code shows the message,
        ' returns, and leaves REG_FILE as it was.
        If (Not regCheck.IsValid(tbxRegCode.Text)) Then

            Dim message As String
            message = "Invalid registration code!" + ControlChars.Lf + ControlChars.Lf + _
                "Possible reasons: The code is invalid; " + _
                "Entered 0 (zero) instead of letter o; Entered o instead of 0 (zero)." + ControlChars.Lf + ControlChars.Lf + _
                "Please contact support@vendor.example if your require assistance."

            MsgBox(message, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' FileMode.Create replaces any existing registration file.
        Dim fileOutput As FileStream = New FileStream(REG_FILE, FileMode.Create)
        Dim binWriter As BinaryWriter = New BinaryWriter(fileOutput)

        ' Bounds 0 to 99 give 100 bytes, which are five 20-byte slots.
        Dim outputBuffer(99) As Byte
        outputBuffer.Initialize()
        Dim regCode As String = tbxRegCode.Text
        ' After the dashes are removed, the code needs at least 20 ASCII characters, or Array.Copy
        ' throws. Only the first 20 characters are stored. For example, a 24-character code with 4
        ' dashes yields 20 bytes, copied to offsets 0, 20, 40, 60 and 80.
        regCode = regCode.Replace("-", "")

        For index As Integer = 0 To 4
            Array.Copy(Encoding.ASCII.GetBytes(regCode), 0, outputBuffer, index * 20, 20)
        Next

        Dim fileLength As Long
        ' Despite its name, this holds the current time in ticks.
        fileLength = System.DateTime.Now.Ticks

        ' The 8 tick bytes overwrite the start of the first slot. Slots two to five keep the whole
        ' code, and bytes 8 to 19 still hold code characters 9 to 20.
        Array.Copy(BitConverter.GetBytes(fileLength), 0, outputBuffer, 0, 8)

        ' The whole 100-byte buffer is encrypted as one block. The writer is closed before its
        ' underlying stream.
        binWriter.Write(RC4Crypto.EncryptBytes(outputBuffer))

        binWriter.Close()
        fileOutput.Close()

        ' OK tells the caller the registration file was written.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub


    ReadOnly Property File() As String
        Get
            Return m_File
        End Get
    End Property

    Private Sub frmRegister_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Skips layout while pnlLine has not been created.
        If (Me.pnlLine Is Nothing) Then
            Return
        End If
        ' Returns early when the width is unchanged, so the buttons are moved only on a real width
        ' change.
        If (Me.pnlLine.Width = Me.Width) Then
            Return
        End If
        Me.pnlLine.Width = Me.Width
        ' At width 320 the buttons form a column at x=240, 24 px apart. Any other width puts them
        ' in a row at y=160, 68 px apart.
        If (Me.Width = 320) Then
            Me.btnCancel.Location = New System.Drawing.Point(240, 36)
            Me.btnHelp.Location = New System.Drawing.Point(240, 60)
            Me.btnRegister.Location = New System.Drawing.Point(240, 84)
        Else
            Me.btnCancel.Location = New System.Drawing.Point(36, 160)
            Me.btnHelp.Location = New System.Drawing.Point(104, 160)
            Me.btnRegister.Location = New System.Drawing.Point(172, 160)
        End If
    End Sub
End Class
