#Region " Imports statements "

Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data

#End Region

''' <summary>
''' Answers the dynamic questions for the customer given by the ID query string parameter.
''' </summary>
Public Class EnterData
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' The controls are built in Init on every request so they exist before view state and
        ' posted values load. Otherwise the user's entries would be lost and Save would find no
        ' controls.
        BuildDynamicUI()
    End Sub

#End Region

    ' The following three module-level variables will be used on each PostBack
    Private CustomerID, CustomerTypeID As Integer
    ''' <summary>
    ''' These fields do not survive between requests. BuildDynamicUI refills them every time.
    ''' </summary>
    Private Name As String

    Private Sub BuildDynamicUI()
        '************* STEP 1: Build the UI *****************************

        ' ************** Step 1. A. Get the CustomerID querystring parameter *********
        CustomerID = Convert.ToInt32(Request.QueryString("ID"))


        ' ************** Step 1. B. Load basic customer information ****************

        ' Get the CustomerID, Name, and CustomerType based on the CustomerID querystring parameter
        Dim dataReader As SqlDataReader

        Dim params(0) As SqlParameter
        ' A missing ID converts to 0, which then fails the lookup below. A non-numeric ID throws
        ' FormatException.
        params(0) = New SqlParameter("@CustomerID", CustomerID)

        dataReader = _
            SqlHelper.ExecuteReader(ConfigurationSettings.AppSettings("connectionString"), CommandType.StoredProcedure, _
            "dq_GetCustomerInformation", params)

        If dataReader.Read Then
            ' Store the CustomerTypeID and name in the module-level variables
            CustomerTypeID = Convert.ToInt32(dataReader("CustomerTypeID"))
            Name = dataReader("Name").ToString()
        Else
            ' An unknown customer ends the request here, before any question controls are created.
            dataReader.Close()
            Throw New ArgumentException("No customer with CustomerID " & CustomerID & " was found in the database!")
        End If
        dataReader.Close()

        ' ************** Step 1. C. Load and dynamically instantiate the appropriate UI building blocks ****************

        ' First, get the appropriate UI building blocks (dynamic questions)
        ReDim params(0)
        params(0) = New SqlParameter("@CustomerTypeID", CustomerTypeID)

        dataReader = _
            SqlHelper.ExecuteReader(ConfigurationSettings.AppSettings("connectionString"), CommandType.StoredProcedure, _
            "dq_GetDynamicQuestionsForCustomerType", params)

        ' Now, loop through the DataReader, creating each user control and adding it to the Controls collection
        Dim uc As UserControl
        ' Each control ID is "dq" plus the question ID, e.g. dq17. LoadDynamicAnswers finds
        ' controls by this name, and Save strips the first two characters to get the question ID
        ' back.
        While dataReader.Read()
            ' The path is the buildingBlockPath setting followed by ControlSrc. Every loaded
            ' control must implement IUIBuildingBlock, or the cast that follows throws.
            uc = LoadControl(ResolveUrl(ConfigurationSettings.AppSettings("buildingBlockPath") & dataReader("ControlSrc")))

            ' Set the texts
            CType(uc, IUIBuildingBlock).QuestionText = dataReader("QuestionText")

            ' Set the unique ID
            uc.ID = "dq" & dataReader("DynamicQuestionID")

            ' Add the control to the Controls collection
            dynamicControls.Controls.Add(uc)

            ' Add a break after the user control
            dynamicControls.Controls.Add(New LiteralControl("<br /><br />"))
        End While
        dataReader.Close()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Answers are loaded only on the first request. On postback the user's edits come back
        ' through posted data instead.
        If Not Page.IsPostBack Then
            '************* STEP 2: Initialize the UI values **************

            ' Display the Customer's name
            customerName.Text = Name

            ' Update the dynamic building blocks for the current customer
            LoadDynamicAnswers()
        End If
    End Sub

    Private Sub LoadDynamicAnswers()
        Dim dataReader As SqlDataReader

        Dim params(0) As SqlParameter
        params(0) = New SqlParameter("@CustomerID", CustomerID)

        dataReader = _
            SqlHelper.ExecuteReader(ConfigurationSettings.AppSettings("connectionString"), CommandType.StoredProcedure, _
            "dq_GetDynamicAnswersForCustomer", params)

        ' Loop through the DataReader
        While dataReader.Read()
            ' Get the current state
            Dim state As IUIBuildingBlock
            ' Answers whose question has no control on this page are skipped.
            state = CType(dynamicControls.FindControl("dq" & dataReader("DynamicQuestionID")), IUIBuildingBlock)

            If Not state Is Nothing Then
                Select Case state.DataType
                    Case DQDataTypes.String
                        ' ToString turns a database null into empty text.
                        state.Answer = dataReader("StringAnswer").ToString
                    Case DQDataTypes.Integer
                        ' The Convert calls for the other types throw on DBNull, so a stored
                        ' answer must have a value in the column that matches its type.
                        state.Answer = Convert.ToInt32(dataReader("IntegerAnswer"))
                    Case DQDataTypes.Double
                        state.Answer = Convert.ToDouble(dataReader("DoubleAnswer"))
                    Case DQDataTypes.Date
                        state.Answer = Convert.ToDateTime(dataReader("DateAnswer"))
                    Case DQDataTypes.Currency
                        state.Answer = Convert.ToDecimal(dataReader("CurrencyAnswer"))
                    Case DQDataTypes.Boolean
                        state.Answer = Convert.ToBoolean(dataReader("BooleanAnswer"))
                End Select
            End If
        End While
        dataReader.Close()
    End Sub

    Protected WithEvents dynamicControls As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents btnSaveValues As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents customerName As System.Web.UI.WebControls.Literal

    Private Sub btnSaveValues_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveValues.Click
        ' Nothing is saved while any validator on the page fails.
        If Not Page.IsValid Then Exit Sub

        ' Save back the data entered by the user into the database.
        ' Loop through Controls collection and call appropriate method for each UI Building Block.

        ' Create a series of parameters for use in the data layer

        Dim paramStringAnswer As New SqlParameter("@StringAnswer", SqlDbType.NText)
        Dim paramIntegerAnswer As New SqlParameter("@IntegerAnswer", SqlDbType.Int)
        Dim paramDoubleAnswer As New SqlParameter("@DoubleAnswer", SqlDbType.Decimal)
        Dim paramDateAnswer As New SqlParameter("@DateAnswer", SqlDbType.DateTime)
        Dim paramCurrencyAnswer As New SqlParameter("@CurrencyAnswer", SqlDbType.Money)
        Dim paramBooleanAnswer As New SqlParameter("@BooleanAnswer", SqlDbType.Bit)

        ' The LiteralControl line breaks sit in the same collection, and the type check skips
        ' them.
        For Each c As Control In dynamicControls.Controls
            ' See if the current Control object is one of the dynamic user controls
            If TypeOf c Is IUIBuildingBlock Then
                ' *** We have one of the dynamic UI controls ***

                ' Clear out the values in the parameters object
                paramStringAnswer.Value = DBNull.Value
                ' The six parameter objects are reused for every control, so all of them are reset
                ' each time. Only the column matching the control's DataType gets a value; the
                ' rest are sent as null.
                paramIntegerAnswer.Value = DBNull.Value
                paramDoubleAnswer.Value = DBNull.Value
                paramDateAnswer.Value = DBNull.Value
                paramCurrencyAnswer.Value = DBNull.Value
                paramBooleanAnswer.Value = DBNull.Value

                ' Update the appropriate parameter object
                Dim uiState As IUIBuildingBlock = CType(c, IUIBuildingBlock)
                Select Case uiState.DataType
                    Case DQDataTypes.String
                        paramStringAnswer.Value = uiState.Answer
                    Case DQDataTypes.Integer
                        paramIntegerAnswer.Value = uiState.Answer
                    Case DQDataTypes.Double
                        paramDoubleAnswer.Value = uiState.Answer
                    Case DQDataTypes.Date
                        paramDateAnswer.Value = uiState.Answer
                    Case DQDataTypes.Currency
                        paramCurrencyAnswer.Value = uiState.Answer
                    Case DQDataTypes.Boolean
                        paramBooleanAnswer.Value = uiState.Answer
                End Select

                ' Get the DynamicQuestionID from the UserControl's ID proeprty
                Dim dynamicQuestionID As Integer = Convert.ToInt32(c.ID.Substring(2))

                ' Save the record information to the database
                Dim params(7) As SqlParameter
                ' The ID dq17 saves question 17 for the customer read from the query string in
                ' Init.
                params(0) = New SqlParameter("@CustomerID", CustomerID)
                params(1) = New SqlParameter("@DynamicQuestionID", dynamicQuestionID)
                params(2) = paramStringAnswer
                params(3) = paramIntegerAnswer
                params(4) = paramDoubleAnswer
                params(5) = paramDateAnswer
                params(6) = paramCurrencyAnswer
                params(7) = paramBooleanAnswer
                SqlHelper.ExecuteReader(ConfigurationSettings.AppSettings("connectionString"), CommandType.StoredProcedure, _
                    "dq_AddDynamicAnswer", params).Close()
            End If
        Next

        ' This runs only after every save succeeds. If a save throws, the redirect is skipped, but
        ' the answers saved before it stay stored.
        Response.Redirect("Default.aspx")
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Leaves without saving anything entered on this page.
        Response.Redirect("Default.aspx")
    End Sub
End Class
