''' <summary>
''' Free-text question. The answer is whatever is in the text box, and it is stored in the
''' StringAnswer column.
''' </summary>
Public Class DQStringQuestion
    Inherits System.Web.UI.UserControl
    Implements IUIBuildingBlock

    Protected WithEvents dqQuestion As System.Web.UI.WebControls.Label
    Protected WithEvents dqAnswer As System.Web.UI.WebControls.TextBox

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

#Region " IUIBuildingBlock methods "

    Public ReadOnly Property DataType() As DQDataTypes Implements IUIBuildingBlock.DataType
        Get
            Return DQDataTypes.String
        End Get
    End Property

    Public Property Answer() As Object Implements IUIBuildingBlock.Answer
        Get
            Return dqAnswer.Text
        End Get
        Set(ByVal Value As Object)
            ' EnterData loads this value through ToString, so a null in the database shows up as
            ' an empty box.
            dqAnswer.Text = CType(Value, String)
        End Set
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
