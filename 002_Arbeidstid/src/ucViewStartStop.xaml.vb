' Code-behind for a user control that only initializes its XAML components.
Partial Public Class ucViewStartStop
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
