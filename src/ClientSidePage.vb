#Region " Imports "

Imports Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

#End Region

#Region " ClientSidePage - base Page class for all dynamic client-side functionality "

''' <summary>
''' Base page that emits client-side script. Each helper registers its script under a key, and
''' ASP.NET keeps only the first registration for a key.
''' </summary>
Public Class ClientSidePage
    Inherits System.Web.UI.Page


#Region " Popup methods "

    Public Sub DisplayAlert(ByVal message As String)
        ' A new GUID key on every call lets several alerts render on one page. A fixed key would
        ' keep only the first one.
        RegisterClientScriptBlock(Guid.NewGuid().ToString(), "<script language=""JavaScript"">" & GetAlertScript(message) & "</script>")
    End Sub

    Public Function GetAlertScript(ByVal message As String) As String
        ' Single quotes are escaped because the message sits inside a single-quoted JavaScript
        ' literal.
        Return "alert('" + message.Replace("'", "\'") + "');"
    End Function

#End Region

#Region " Focus methods "

    ''' <summary>
    ''' The function block and the startup call both use fixed keys. Only the first GiveFocus call
    ''' in a request sets the focus.
    ''' </summary>
    Public Sub GiveFocus(ByVal c As Control)
        ' Check to see if our client-side script is registered
        RegisterClientScriptBlock("CSP-focus-function", _
            "<script language=""JavaScript"">" & vbCrLf & _
            "function CSP_focus(id) { " & _
            " var o = document.getElementById(id); if (o != null) o.focus(); }" & vbCrLf & _
            "</script>")

        ' Output the code that sets the focus
        RegisterStartupScript("CSP-focus", _
            "<script language=""JavaScript"">CSP_focus('" & c.ClientID & _
            "');</script>")
    End Sub

#End Region

#Region " Display a popup window "

    Public Sub DisplayPopup(ByVal url As String, ByVal options As String)

        ' This is a startup script, so the window opens after the page loads. The GUID key allows
        ' several popups in one request.
        RegisterStartupScript(Guid.NewGuid().ToString(), _
            "<script language=""JavaScript"">" & GetPopupScript(url, options) & "</script>")

    End Sub

    Public Function GetPopupScript(ByVal url As String, ByVal options As String) As String
        Return ("var w = window.open(""" & url & """, null, """ & options & """);")
    End Function

#End Region

#Region " Functionality to close a popup window "

    ''' <summary>
    ''' The key is fixed, so the first call in a request decides whether the parent page gets
    ''' refreshed.
    ''' </summary>
    Public Sub CloseWindow(Optional ByVal refreshParent As Boolean = False)

        ' Register the necessary client-side script block that adds the popup functionality
        RegisterClientScriptBlock("CSP-close-popup", _
            "<script language=""JavaScript"">" & _
            GetCloseWindowScript(refreshParent) & "</script>")

    End Sub

    ''' <summary>
    ''' The function's own return variable is used as the buffer. The reload comes before self.close
    ''' so it runs while this window is still open.
    ''' </summary>
    Public Function GetCloseWindowScript(Optional ByVal refreshParent As Boolean = False) As String
        ' Does this window need to refresh the parent page when closed?
        If refreshParent Then GetCloseWindowScript &= "window.opener.location.reload();"

        ' Return the script that closes the current window
        Return (GetCloseWindowScript & "self.close();")
    End Function

#End Region

#Region " OnChange functionality - such as confirmation and ability to track changes "

    ''' <summary>
    ''' isDirty is a single global flag shared by every monitored control and every exit prompt on
    ''' the page.
    ''' </summary>
    Protected Sub RegisterOnchangeScript()

        ' Does the client-side script block exist?
        If Not IsClientScriptBlockRegistered("CSP-onchange-function") Then
            ' Register the script block
            RegisterClientScriptBlock("CSP-onchange-function", _
                "<script language=""JavaScript"">" & _
                "var isDirty= false;" & vbCrLf & _
                "function CSP_checkForChange(msg) {" & vbCrLf & _
                "  if (isDirty) return confirm(msg); else return true;" & vbCrLf & _
                "}" & vbCrLf & _
                "</script>")
        End If
    End Sub

    Public Sub MonitorChanges(ByVal c As WebControl)
        ' Make sure the necessary client-side code is register
        RegisterOnchangeScript()

        ' If the control is a checkbox, add code to onclick event
        ' Otherwise, if it is a textbox or textarea, write it to
        ' the onchange or onclick event, as appropriate
        If TypeOf c Is CheckBox Or TypeOf c Is CheckBoxList Or TypeOf c Is RadioButtonList Then
            ' Check boxes and button lists are flagged on click, and other controls on change.
            ' Either assignment replaces any handler already set on that event.
            c.Attributes("onclick") = "isDirty = true;"
        Else
            c.Attributes("onchange") = "isDirty = true;"
        End If
    End Sub

    ''' <summary>
    ''' A false result from confirm cancels the click. On a check box this overwrites the onclick
    ''' set by MonitorChanges, so whichever call comes last wins.
    ''' </summary>
    Public Sub ConfirmOnExit(ByVal c As WebControl, ByVal message As String)
        ' Make sure the necessary client-side code is registered
        RegisterOnchangeScript()

        ' We just need to add the confirmOnExit script to the onclick event
        c.Attributes("onclick") = "return CSP_checkForChange('" + message.Replace("'", "\'") + "');"
    End Sub

    ''' <summary>
    ''' The block is registered once per page, so the saved value and resetDDLIndex always refer to
    ''' the first list passed in. The handler returns when the user cancels, so that the AutoPostBack
    ''' script ASP.NET appends after it (behind a ";") runs only when the user confirms.
    ''' </summary>
    Public Sub ConfirmOnChange(ByVal ddl As DropDownList, ByVal message As String)
        ' Register the client-side script block - this needs to be done only once
        If Not IsStartupScriptRegistered("CSP-ddl-onchange") Then
            RegisterStartupScript("CSP-ddl-onchange", _
                "<script language=""JavaScript"">" & _
                "var CSP_savedDDLID = document.getElementById('" + ddl.ClientID + "').value;" & vbCrLf & _
                "function resetDDLIndex() {" & vbCrLf & _
                "   document.getElementById('" + ddl.ClientID + "').value = CSP_savedDDLID;" & vbCrLf & _
                "}" & vbCrLf & _
                "</script>")
        End If

        ' Add the client-side script to the onchange event
        ddl.Attributes("onchange") = "if (!confirm('" + message.Replace("'", "\'") + "')) { resetDDLIndex(); return; }"
    End Sub

#End Region

End Class

#End Region
