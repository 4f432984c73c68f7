''' <summary>
''' The toolbar's list of functions with their shortcut letters, over the main window; picking one
''' hides the list and raises FunctionList_clicked.
''' </summary>
Public Class ShortCutsListView
    Inherits Panel

    Public Event FunctionList_clicked(ByVal func As String)

    Public WithEvents lvwShortCuts As New ListView

    Public Sub New()
        Dock = DockStyle.Fill
        lvwShortCuts.Dock = DockStyle.Fill
        lvwShortCuts.View = View.Details
        lvwShortCuts.FullRowSelect = True
        lvwShortCuts.Activation = ItemActivation.OneClick
        lvwShortCuts.Columns.Add("Function", 150, HorizontalAlignment.Left)
        lvwShortCuts.Columns.Add("Shortcut", 80, HorizontalAlignment.Left)
        For i As Integer = 0 To frmMain.FUNTIONS.Length - 1 Step 2
            lvwShortCuts.Items.Add(New ListViewItem(New String() {frmMain.FUNTIONS(i), frmMain.FUNTIONS(i + 1)}))
        Next
        Controls.Add(lvwShortCuts)
    End Sub

    Private Sub lvwShortCuts_ItemActivate(ByVal sender As Object, ByVal e As EventArgs) Handles lvwShortCuts.ItemActivate
        Visible = False
        RaiseEvent FunctionList_clicked(lvwShortCuts.SelectedItems(0).Text)
    End Sub

End Class
