Namespace Config
    ''' <summary>
    ''' Selectable condition
    ''' </summary>
    Public Class cSelectableCondition
        Inherits Config.cCondition
    End Class
End Namespace
