''' <summary>
''' Design-time view of ASPMonthView. The control's Render reads the live request, so the designer
''' shows plain markup naming the control instead of calling it.
''' </summary>
Public Class ASPMonthViewDesigner
    Inherits System.Web.UI.Design.ControlDesigner

    Public Overrides Function GetDesignTimeHtml() As String
        Return "<div id=mv_vis ><div id=mv_pos >ASPMonthView [" & Component.Site.Name & "]</div></div>"
    End Function

End Class
