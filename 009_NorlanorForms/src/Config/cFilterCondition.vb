' Filter condition config, written under the FilterCondition element name.
Namespace Config
    Public Class cFilterCondition
        Inherits cCondition

    End Class
End Namespace
