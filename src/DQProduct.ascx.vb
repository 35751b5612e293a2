' Shows a two-level product picker: product lines are loaded once during Init on the first
' request, and the product list is re-queried for whichever line is selected. Answer reads the
' selected product's ID; setting it looks up that product's line, selects the line, reloads the
' products for it and only then selects the product. DataType reports Integer, so EnterData stores
' this answer through the integer column and parameter.
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data

Public Class DQProduct
    Inherits System.Web.UI.UserControl
    Implements IUIBuildingBlock

    Protected WithEvents productLine As System.Web.UI.WebControls.DropDownList
    Protected WithEvents product As System.Web.UI.WebControls.DropDownList
    Protected WithEvents dqQuestion As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' Loading here, before view state is restored, lets the bound items be saved in view
        ' state; on postbacks LoadProductLines does nothing and the lists come back from view
        ' state.
        LoadProductLines()
    End Sub
#End Region

    Private Sub LoadProductLines()
        If Not Page.IsPostBack Then
            Dim dataReader As SqlClient.SqlDataReader

            dataReader = _
                SqlHelper.ExecuteReader(ConfigurationSettings.AppSettings("connectionString"), CommandType.Text, _
                "SELECT ProductLineID, Name FROM ProductLines ORDER BY Name")

            productLine.DataSource = dataReader
            productLine.DataBind()

            dataReader.Close()

            ' A change event never fires on the first request, so the handler is called directly
            ' to fill products for the line selected by default after binding.
            productLine_SelectedIndexChanged(productLine, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Each call re-queries and rebinds, replacing every product item with those whose
    ''' ProductLineID matches the selected line's value.
    ''' </summary>
    Private Sub productLine_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles productLine.SelectedIndexChanged
        Dim dataReader As SqlClient.SqlDataReader

        Dim params(0) As SqlClient.SqlParameter
        params(0) = New SqlClient.SqlParameter("@ProductLineID", productLine.SelectedItem.Value)

        dataReader = _
            SqlHelper.ExecuteReader(ConfigurationSettings.AppSettings("connectionString"), CommandType.Text, _
            "SELECT ProductID, Name FROM Products WHERE ProductLineID = @ProductLineID ORDER BY Name", params)

        product.DataSource = dataReader
        product.DataBind()

        dataReader.Close()
    End Sub


#Region " IUIBuildingBlock methods "

    Public Property Answer() As Object Implements IUIBuildingBlock.Answer
        Get
            ' Returns the item value bound from ProductID, as a string, even though DataType
            ' reports Integer.
            Return product.SelectedItem.Value
        End Get
        Set(ByVal Value As Object)
            '1. Get the product line ID for the specified product
            Dim productLineID As Integer
            Dim params(0) As SqlClient.SqlParameter
            params(0) = New SqlClient.SqlParameter("@ProductID", Value)
            ' ExecuteScalar gives the first column of the first row, the product's line ID.
            productLineID = Convert.ToInt32(SqlHelper.ExecuteScalar(ConfigurationSettings.AppSettings("connectionString"), CommandType.Text, _
                    "SELECT ProductLineID FROM Products WHERE ProductID = @ProductID", params))

            ' The ID is turned back into a string because the line items' values were bound as
            ' text.
            productLine.SelectedIndex = productLine.Items.IndexOf(productLine.Items.FindByValue(CStr(productLineID)))
            ' The products must be reloaded for the newly selected line before the product can be
            ' found among them.
            productLine_SelectedIndexChanged(productLine, EventArgs.Empty)

            ' This has to run after the reload, because rebinding replaces the product items and
            ' would drop an earlier selection.
            product.Items.FindByValue(Value).Selected = True
        End Set
    End Property

    Public ReadOnly Property DataType() As DQDataTypes Implements IUIBuildingBlock.DataType
        Get
            ' With Integer here, EnterData loads IntegerAnswer into Answer and saves it through
            ' @IntegerAnswer.
            Return DQDataTypes.Integer
        End Get
    End Property

    Public Property QuestionText() As String Implements IUIBuildingBlock.QuestionText
        Get
            Return dqQuestion.Text
        End Get
        Set(ByVal Value As String)
            dqQuestion.Text = Value
        End Set
    End Property

#End Region

End Class
