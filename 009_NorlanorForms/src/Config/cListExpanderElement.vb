#Region " Import(s) "

Imports System.Xml.Serialization
Imports Norlanor.Forms.Config

#End Region

Namespace Config
    ''' <summary>
    '''	Indicates that the class is a list expander element
    ''' </summary>
    Public Class cListExpanderElement
        Inherits cTextElementBase

#Region " Constructor "

        ''' <summary>
        '''	Creates an instance of the class
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Builds the runtime list expander element and copies this configuration into it through
        ''' ApplyConfig.
        ''' </summary>
        Public Overrides Function ToElement() As UIElementBase
            Dim ListExpanderElement As New ListExpanderElement

            ListExpanderElement.ApplyConfig(Me)

            Return ListExpanderElement
        End Function

#End Region

    End Class
End Namespace
