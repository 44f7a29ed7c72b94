' A validator that fails when a value is absent: Nothing, an empty string, or anything the null
' helper treats as a logical null. Its message comes from the configured resource key. It falls
' back to the shared System.Required string when the key is empty or the lookup returns nothing.
Imports Norlanor
Imports Norlanor.Util

<Obsolete("RequiredFieldValidator has been deprecated. Use a CompareValidator object with a Operator=''3'' (not equals) and ValueToCompare=''[NULL]'' to validate.")> _
Public Class RequiredFieldValidator
    Inherits ValidatorBase

    Public Overrides ReadOnly Property ErrorMessage() As String
        Get
            Dim msg As String = Nothing
            If String.IsNullOrEmpty(MyBase.ErrorMessageRK) = False Then
                msg = CultureManager.GetString(Me.ErrorMessageRK)
            End If
            If msg Is Nothing Then
                msg = CultureManager.GetString("System.Required")
            End If
            Return msg
        End Get
    End Property
    Public Overrides Function Validate(ByVal value As Object, ByVal dataSource As Object) As Boolean

        Dim result As Boolean = True

        ' The checks run in order and any failure sets the result. A non-empty string still goes
        ' on to the logical-null check.
        If value Is Nothing Then
            result = False
        Else
            If TypeOf (value) Is String Then
                If String.IsNullOrEmpty(DirectCast(value, String)) Then result = False
            End If

            If NullUtil.IsLogicalNull(value) Then
                result = False
            End If
        End If

        Return result

    End Function

    Friend Sub ApplyConfig(ByVal config As Config.cRequiredFieldValidator)
        MyBase.ApplyConfig(config)
    End Sub

    Sub New()
        MyBase.New()

    End Sub
End Class
