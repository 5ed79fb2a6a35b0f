''' <summary>
''' Class names (ShortClass in GuidPara.xml) whose entities the code fetches through GetEntity.
''' </summary>
Public Enum EntityClassNameEnum
    基础
    构造柱
    窗台
    过梁
    集水井
End Enum

''' <summary>
''' What FailureHandler does with an error: None leaves it to Revit's default handling.
''' </summary>
Public Enum TransactionFailureProcessing
    None
    Delete
    Cancel
End Enum

''' <summary>
''' A model change that RevitCommandManager runs later in Revit's API context.
''' </summary>
Public Interface IModelUpdata
    Sub ChangeModel(app As Autodesk.Revit.UI.UIApplication, ParamArray args() As Object)
End Interface
