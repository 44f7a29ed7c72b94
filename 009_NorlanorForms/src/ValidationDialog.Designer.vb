Partial Class ValidationDialog
    Inherits NorlanorDialogBase

End Class
