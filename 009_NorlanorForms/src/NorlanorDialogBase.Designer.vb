Partial Class NorlanorDialogBase
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RegisterControlEvents(Me, False)

            If Not m_bmpBuffer Is Nothing Then
                m_bmpBuffer.Dispose()
                m_bmpBuffer = Nothing
            End If
            If Not m_brBorder Is Nothing Then
                m_brBorder.Dispose()
                m_brBorder = Nothing
            End If
            If Not m_brBorderFrame Is Nothing Then
                m_brBorderFrame.Dispose()
                m_brBorderFrame = Nothing
            End If
            If Not m_brBorderHiLite Is Nothing Then
                m_brBorderHiLite.Dispose()
                m_brBorderHiLite = Nothing
            End If
            If Not m_brBorderShadow Is Nothing Then
                m_brBorderShadow.Dispose()
                m_brBorderShadow = Nothing
            End If
            If Not m_brInterior Is Nothing Then
                m_brInterior.Dispose()
                m_brInterior = Nothing
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
