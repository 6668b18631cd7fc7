Namespace Global.ElnetoShared

    ''' <summary>The module only declares a variable of this class.</summary>
    Public Class CDataToFile
    End Class

End Namespace
