''' <summary>
''' Library-wide values: the "no schema" GUID that GetCXEntitySG returns, and SysPath, the folder
''' of RevitLib.dll that holds Data\GuidPara.xml and the NewRFA\&lt;version&gt;\ family files.
''' </summary>
Public Module Module1
    Public Const g_DfGuid As String = "00000000-0000-0000-0000-000000000000"

    Public ReadOnly Property SysPath As String
        Get
            Return IO.Path.GetDirectoryName(GetType(Module1).Assembly.Location)
        End Get
    End Property
End Module
