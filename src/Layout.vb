Imports System.IO

''' <summary>
''' Where frmMain places the display, the category box, the units view and the keypad. A layout is
''' plain text, one item a line, fields split by "|"; lines starting with "#" are comments:
''' display|x|y|width|height|back colour|fore colour|font name|font size
''' category|x|y|width|height|font name|font size
''' units|x|y|width|height|font name|font size
''' keys|font name|font size                       (the font of the buttons that follow)
''' button|x|y|width|height|caption|function[|shift caption|shift function]
''' The default layout is the embedded resource CALConvert.Default.ccl, in the same format.
''' </summary>
Public Class Layout

    Public Class Item
        Public Bounds As Rectangle
        Public BackColor As Color = Color.White
        Public ForeColor As Color = Color.Black
        Public Font As Font
    End Class

    Public ReadOnly Display As New Item
    Public ReadOnly Category As New Item
    Public ReadOnly UnitsView As New Item
    Public ReadOnly Buttons As New ButtonCollection

    Public Sub UseDefault()
        Read(New StreamReader(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("CALConvert.Default.ccl")))
    End Sub

    ''' <summary>
    ''' Reads the layout file named in Options.LayoutFile.
    ''' </summary>
    Public Sub Load()
        Read(New StreamReader(Options.LayoutFile))
    End Sub

    Private Sub Read(ByVal reader As StreamReader)
        Dim keysFont As Font = Nothing
        Dim line As String = reader.ReadLine()
        Do While line IsNot Nothing
            Dim f() As String = line.Trim().Split("|"c)
            Select Case f(0).ToLower()
                Case "display"
                    Display.Bounds = Bounds(f)
                    Display.BackColor = Color.FromName(f(5))
                    Display.ForeColor = Color.FromName(f(6))
                    Display.Font = NewFont(f(7), f(8), FontStyle.Regular)
                Case "category"
                    Category.Bounds = Bounds(f)
                    Category.Font = NewFont(f(5), f(6), FontStyle.Regular)
                Case "units"
                    UnitsView.Bounds = Bounds(f)
                    UnitsView.Font = NewFont(f(5), f(6), FontStyle.Regular)
                Case "keys"
                    keysFont = NewFont(f(1), f(2), FontStyle.Bold)
                Case "button"
                    Dim shiftCaption As String = "", shiftFunction As String = ""
                    If f.Length > 8 Then
                        shiftCaption = f(7)
                        shiftFunction = f(8)
                    End If
                    Buttons.Add(New Button(Bounds(f), keysFont, f(5), f(6), shiftCaption, shiftFunction))
            End Select
            line = reader.ReadLine()
        Loop
        reader.Close()
    End Sub

    Private Shared Function Bounds(ByVal f() As String) As Rectangle
        Return New Rectangle(Integer.Parse(f(1)), Integer.Parse(f(2)), Integer.Parse(f(3)), Integer.Parse(f(4)))
    End Function

    Private Shared Function NewFont(ByVal name As String, ByVal size As String, ByVal style As FontStyle) As Font
        Return New Font(name, Single.Parse(size, NFI), style)
    End Function

End Class
