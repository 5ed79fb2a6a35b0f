' Runs one queued model-changing action inside Revit's API context through an external event.
' SendCommand stores the action and its arguments on one shared handler and raises the event;
' Revit later calls Execute, which runs the action and records any exception text for LastError.
' Init must run first, because both SendCommand overloads and LastError use the shared handler.
Imports Autodesk.Revit.UI

Public Class RevitCommandManager
    Implements IExternalEventHandler
    ''' <summary>
    ''' Only one handler exists, so a second SendCommand before Execute runs replaces the pending
    ''' action and arguments.
    ''' </summary>
    Private Shared m_RevitHandler As RevitCommandManager
    Private Shared m_RevitExEvent As ExternalEvent
    Private mIModelUpdata As IModelUpdata
    Private mTag() As Object
    Private _LastError As String
    Public Shared Sub Init()
        If m_RevitHandler Is Nothing Then
            m_RevitHandler = New RevitCommandManager
            m_RevitExEvent = ExternalEvent.Create(m_RevitHandler)
        End If
    End Sub
    Public Shared ReadOnly Property LastError As String
        Get
            Return m_RevitHandler._LastError
        End Get
    End Property
    'Execute 方法
    Public Sub Execute(app As UIApplication) Implements IExternalEventHandler.Execute
        ' Cleared on each run, so LastError reflects only the latest action.
        _LastError = Nothing

        If mIModelUpdata Is Nothing Then Exit Sub
        If TypeOf mIModelUpdata Is IModelUpdata Then
            Try
                mIModelUpdata.ChangeModel(app, mTag)
            Catch ex As Exception
                ' Exceptions are kept as message plus stack trace rather than propagating into
                ' Revit.
                _LastError = ex.Message & ex.StackTrace
            End Try
        End If

    End Sub

    Public Shared Sub SendCommand(ByVal pIModelUpdata As IModelUpdata, ByVal ParamArray tag() As Object)
        m_RevitHandler.mIModelUpdata = pIModelUpdata
        m_RevitHandler.mTag = tag
        m_RevitExEvent.Raise()
    End Sub
    Private Class DoFuncClass
        Implements IModelUpdata
        Private mDoFunc As DoFunc
        Public Sub New(ByVal pdo As DoFunc)
            mDoFunc = pdo
        End Sub
        Public Sub ChangeModel(app As UIApplication, ParamArray args() As Object) Implements IModelUpdata.ChangeModel
            mDoFunc(app, args)
        End Sub
    End Class

    Public Delegate Sub DoFunc(app As UIApplication, args() As Object)

    Public Shared Sub SendCommand(ByVal pDoFunc As DoFunc, ByVal ParamArray tag() As Object)
        ' Wraps the delegate so Execute handles both overloads alike.
        m_RevitHandler.mIModelUpdata = New DoFuncClass(pDoFunc)
        m_RevitHandler.mTag = tag
        m_RevitExEvent.Raise()
    End Sub
    Public Function GetName() As String Implements IExternalEventHandler.GetName
        Return "RevitCommandHandler"
    End Function
End Class
