' Contract for question controls: question text, an answer value, and its answer kind.
#Region " Imports statements "

Imports Microsoft.VisualBasic

#End Region

#Region " IUIBuildingBlock interface "

Public Interface IUIBuildingBlock
    ReadOnly Property DataType() As DQDataTypes
    Property QuestionText() As String
    Property Answer() As Object
End Interface

#End Region
