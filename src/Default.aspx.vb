Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Start page listing all customers.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page
    Protected WithEvents dgCustomers As System.Web.UI.WebControls.DataGrid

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The grid is bound only once. On postback it rebuilds itself from view state.
        If Not Page.IsPostBack Then
            ' Get a DataReader of all of the customers
            Dim dataReader As SqlClient.SqlDataReader
            dataReader = _
                SqlHelper.ExecuteReader(ConfigurationSettings.AppSettings("connectionString"), CommandType.StoredProcedure, _
                "dq_GetAllCustomers")

            ' Bind the data from the DataReader to the DataGrid
            dgCustomers.DataSource = dataReader
            dgCustomers.DataBind()

            ' The reader holds its connection until closed. DataBind has already read every row by
            ' this point.
            dataReader.Close()
        End If
    End Sub

End Class
