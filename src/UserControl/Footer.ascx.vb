''' <summary>
''' Code-behind for the footer control; it adds nothing to UserControl.
''' </summary>
Public Class UserControl_Footer
    Inherits System.Web.UI.UserControl
End Class
