Imports System.Windows.Controls.Primitives

Namespace Classes
' Saves paths for both Dark and Light images for toolbar buttons. Feeds ImageURI with correct URI
Public Class ButtonData
    Private _ImageURI_Dark As Uri
    Private _ImageURI_Light As Uri
    Private _lightTheme As Boolean
    Private _buttonCaption As String

    Public ReadOnly Property ImageUri() As Uri
        Get
            Return If(_lightTheme, _ImageURI_Light, _ImageURI_Dark)
        End Get
    End Property

    Public ReadOnly Property ButtonCaption() As String
        Get
            Return _buttonCaption
        End Get
    End Property

    ''' <summary>
    ''' RelativeOrAbsolute lets relative image paths such as "images/play.light.48.png" be used as
    ''' given.
    ''' </summary>
    Public Sub New(ByVal light As Boolean, ByVal buttonCaption As String, ByVal lightImagePath As String, ByVal darkImagePath As String)
        _lightTheme = light
        _buttonCaption = buttonCaption
        _ImageURI_Dark = New Uri(darkImagePath, UriKind.RelativeOrAbsolute)
        _ImageURI_Light = New Uri(lightImagePath, UriKind.RelativeOrAbsolute)
    End Sub
End Class
End Namespace
