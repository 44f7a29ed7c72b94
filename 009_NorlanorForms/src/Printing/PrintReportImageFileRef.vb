' Keeps a list of image file references used when printing reports, each pairing an image path
' with a local path, a length value and a stream. The collection wraps CollectionBase's untyped
' list with typed members and adds a lookup by path that ignores letter case. Add skips an entry
' the list already contains and returns that entry's existing index instead.
Imports System.IO

Namespace Printing


    Public Class PrintReportImageFileRefCollection
        Inherits System.Collections.CollectionBase


        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Scans the list in order and returns the first entry whose ImgFileNameAndPath equals the
        ''' key ignoring case, e.g. key C:\Img\A.PNG finds c:\img\a.png; a Nothing or empty key, or
        ''' no match, returns Nothing. Every stored entry needs a non-null ImgFileNameAndPath, since
        ''' ToLower is called on it.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal imgFileNameAndPath As String) As PrintReportImageFileRef
            Get
                Dim ret As PrintReportImageFileRef = Nothing
                Dim bFound As Boolean = False

                Dim aLoc As PrintReportImageFileRef

                If Not imgFileNameAndPath Is Nothing Then
                    If imgFileNameAndPath.Length > 0 Then


                        Try
                            For Each aLoc In MyBase.List
                                ' ret is overwritten on every pass, so bFound rather than ret
                                ' decides the result.
                                ret = aLoc
                                If ret.ImgFileNameAndPath.ToLower <> imgFileNameAndPath.ToLower Then
                                    'Nothing
                                Else
                                    bFound = True
                                    Exit For
                                End If
                            Next
                        Finally

                        End Try

                    End If
                End If

                If bFound = True Then
                    Return ret
                Else
                    Return Nothing

                End If

            End Get
        End Property


        ''' <summary>
        ''' Passes index straight to the underlying list, which throws ArgumentOutOfRangeException
        ''' outside 0 to Count - 1.
        ''' </summary>
        Default Public Property Item(ByVal index As Integer) As PrintReportImageFileRef
            Get
                Return CType(MyBase.List.Item(index), PrintReportImageFileRef)
            End Get
            Set(ByVal Value As PrintReportImageFileRef)
                MyBase.List.Item(index) = Value
            End Set
        End Property

        ''' <summary>
        ''' Contains uses Equals, which this class does not override, so only the same object counts
        ''' as a duplicate; two separate entries with the same path are both added.
        ''' </summary>
        Public Function Add(ByVal value As PrintReportImageFileRef) As Integer
            If Not MyBase.List.Contains(value) Then
                Return (MyBase.List.Add(value))
            Else
                Return MyBase.List.IndexOf(value)
            End If
        End Function

        Public Function IndexOf(ByVal value As PrintReportImageFileRef) As Integer
            Return (MyBase.List.IndexOf(value))
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal value As PrintReportImageFileRef)
            MyBase.List.Insert(index, value)
        End Sub

        Public Sub Remove(ByVal value As PrintReportImageFileRef)
            MyBase.List.Remove(value)
        End Sub

        Public Function Contains(ByVal value As PrintReportImageFileRef) As Boolean
            Return (MyBase.List.Contains(value))
        End Function

    End Class


    Public Class PrintReportImageFileRef

        Private _imgFileNameAndPath As String
        Private _imgLocalFileNameAndPath As String
        Private _imgFilePreZipLen As Long
        Private _imgStream As Stream

        Public Property ImgFileNameAndPath() As String
            Get
                Return _imgFileNameAndPath
            End Get
            Set(ByVal value As String)
                _imgFileNameAndPath = value
            End Set
        End Property

        Public Property ImgLocalFileNameAndPath() As String
            Get
                Return _imgLocalFileNameAndPath
            End Get
            Set(ByVal value As String)
                _imgLocalFileNameAndPath = value
            End Set
        End Property

        Public Property ImgFilePreZipLen() As Long
            Get
                Return _imgFilePreZipLen
            End Get
            Set(ByVal value As Long)
                _imgFilePreZipLen = value
            End Set
        End Property


        Public Property ImgStream() As Stream
            Get
                Return _imgStream
            End Get
            Set(ByVal value As Stream)
                _imgStream = value
            End Set
        End Property


        Public Sub New()


        End Sub
    End Class

End Namespace
