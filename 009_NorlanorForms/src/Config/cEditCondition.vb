' Subclasses cCondition without adding any members; only its distinct type sets it apart.
Namespace Config
    ''' <summary>
    ''' Edit condition
    ''' </summary>
    Public Class cEditCondition
        Inherits Config.cCondition

#Region " Constructor "

        Public Sub New()

        End Sub

#End Region

    End Class
End Namespace
