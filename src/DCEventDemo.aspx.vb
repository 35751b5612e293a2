''' <summary>
''' Demo of handling an event on a control created in code.
''' </summary>
Public Class DCEventDemo
    Inherits System.Web.UI.Page

    Protected WithEvents ph As System.Web.UI.WebControls.PlaceHolder

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' The button is recreated and wired on every request, postbacks included. Otherwise the Click
    ''' event would have no control to fire on.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Create an instance of the Button Web control
        Dim btn As New System.Web.UI.WebControls.Button

        'Add the newly created Button to the PlaceHolder
        ph.Controls.Add(btn)

        If Not Page.IsPostBack Then
            ' The button is added before its text is set, so the text is saved in view state and
            ' restored on postback.
            btn.Text = "Click Me"
        End If

        'Create the event handler for the button
        AddHandler btn.Click, AddressOf ButtonClickEventHandler
    End Sub

    Private Sub ButtonClickEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Response.Write("The button has been clicked!")
    End Sub

End Class
