' Code-behind for an about control that only loads its XAML layout.
Imports System.Windows.Controls

Partial Public Class About
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
