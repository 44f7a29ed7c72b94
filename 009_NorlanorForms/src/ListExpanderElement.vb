''' <summary>
''' Text element that shows a minus sign when expanded and a plus sign when collapsed, with the sign
''' set only by IsExpanded and not by the bound data. It holds no resources of its own, so Dispose
''' and Finalize simply forward to the base class cleanup.
''' </summary>
Public Class ListExpanderElement
  Inherits TextElementBase

#Region " Member Variables "
  Private m_isExpanded As Boolean

#End Region

#Region " Public Properties "
#Region " IsExpanded "
  Public Property IsExpanded() As Boolean
    Get
      Return Me.m_isExpanded
    End Get
    Set(ByVal Value As Boolean)
      Me.m_isExpanded = Value
    End Set
  End Property
#End Region
#End Region

#Region " Public Methods "
#Region " Finalize "
  Protected Overrides Sub Finalize()
    Try
      Dispose(False)
    Catch ex As Exception
      Throw New Exception("Error in TreeIndicatorElement.Finalize - See Inner Exception for details.", ex)

    End Try
  End Sub
#End Region
#Region " Dispose "
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing Then
      End If
    Catch ex As Exception
      If disposing Then
        Throw New Exception("Error in TreeIndicatorElement.Dispose - See Inner Exception for details.", ex)
      Else
        Throw ex
      End If
    Finally
      MyBase.Dispose(disposing)

      If disposing Then
        GC.SuppressFinalize(Me)
      End If
    End Try
  End Sub
#End Region
#End Region

#Region " Friend Methods "
#Region " GetTextFromData "
  ''' <summary>
  ''' The data source is ignored; only the expanded flag chooses the sign.
  ''' </summary>
  Friend Overrides Function GetTextFromData(ByVal dataSource As Object) As String
    If m_isExpanded Then
      Return "-"
    End If

    Return "+"
  End Function
#End Region
#End Region

#Region " Internal Methods "
#Region " ApplyConfig "
  ''' <summary>
  ''' There are no settings of its own, so configuration is handled entirely by the base class.
  ''' </summary>
  Friend Overloads Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cListExpanderElement)
    MyBase.ApplyConfig(config)
  End Sub
#End Region
#End Region

End Class
