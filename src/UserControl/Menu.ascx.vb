''' <summary>
''' Code-behind for the menu control; it adds nothing to UserControl.
''' </summary>
Public Class UserControl_Menu
    Inherits System.Web.UI.UserControl
End Class
