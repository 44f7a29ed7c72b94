' Required-field config; ToValidator builds a RequiredFieldValidator and configures it from this
' object.
Namespace Config

    Public Class cRequiredFieldValidator
        Inherits cValidatorBase

        Public Overrides Function ToValidator() As ValidatorBase
            Dim newValidator As New RequiredFieldValidator
            newValidator.ApplyConfig(Me)
            Return newValidator
        End Function

    End Class

End Namespace
