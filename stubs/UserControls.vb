' Stand-ins for the larger program's shared menu and footer user controls; this page never sets them.
Public Class UserControl_Menu
    Inherits System.Web.UI.UserControl
End Class

Public Class UserControl_Footer
    Inherits System.Web.UI.UserControl
End Class
