' In a namespace of its own, so that Options in the program's code names modGlobal's property.
Namespace Settings

    ''' <summary>
    ''' The user's options, read from and written to CALConvert.config by Config and changed in
    ''' frmOptions.
    ''' </summary>
    Friend Class Options
        ''' <summary>
        ''' The layout file chosen in Options; "" means the default layout.
        ''' </summary>
        Public Property LayoutFile As String = ""
        Public Property DecimalPlaces As Integer = [Const].DEFAULT_DP
        Public Property ResultFormat As ResultFormat = ResultFormat.Normal
        Public Property AngleFormat As AngleFormat = AngleFormat.Degree
        Public Property CurrencyCat As String = ""
        Public Property Sort As UnitSortField = UnitSortField.Type
    End Class

End Namespace
