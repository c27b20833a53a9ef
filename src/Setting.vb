Namespace Setting

    Public Module Common
        Public Const EntityName As String = "Entity"
        Public Const EntityNameParent As String = "People"
        Public Const EntityDescription As String = "Fornitori"
    End Module

    Public Module Archive
        ''' <summary>Connection string of the library's archive, set by the host at start.</summary>
        Public StringConnection As String
    End Module

End Namespace
