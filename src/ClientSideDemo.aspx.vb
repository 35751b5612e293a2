''' <summary>
''' Example of ClientSidePage: calls each of its client-script helpers once. Opened with ?popup=1 it
''' is the popup that the page opens, and its button closes it and reloads the page that opened it.
''' </summary>
Public Class ClientSideDemo
    Inherits ClientSidePage

    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlColour As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkLeave As System.Web.UI.WebControls.HyperLink
    Protected WithEvents btnClose As System.Web.UI.WebControls.Button

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim isPopup As Boolean = Request.QueryString("popup") = "1"

        If Not Page.IsPostBack Then
            DisplayAlert("Welcome to the ClientSidePage example!")
            If Not isPopup Then DisplayPopup("ClientSideDemo.aspx?popup=1", "width=400,height=300")
        End If

        GiveFocus(txtName)
        MonitorChanges(txtName)
        ConfirmOnExit(lnkLeave, "You have changed the name. Leave anyway?")
        ConfirmOnChange(ddlColour, "Change the colour?")
        btnClose.Visible = isPopup
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        CloseWindow(True)
    End Sub

End Class
