Public Class PropertyData
    Public propertyName As String = ""      '属性名
    Public oldPropertyName As String = ""   '原属性名
    Public propertyValue As String = ""     '属性值
    Public valueType As Integer = 0         '参数数据类型，(字符串0, 整数1, 小数2, 长度3, 面积4, 体积5, 角度6, 货币7), 默认为字符串0
    Public valueList() As String = Nothing  '属性值列表，限定属性值为列表中的数据
    Public unit As String = ""              '单位
    ''' <summary>
    ''' bExtend and bBelong both use 1 for instance and 2 for type parameters; only 0 differs.
    ''' </summary>
    Public bExtend As Integer = 0           '扩展标识(0 保留旧值, 1 实例参数, 2 类型参数), 默认为0
    Public bBelong As Integer = 0           '所属标识(0 专业公共, 1 实例参数, 2 类型参数), 默认为0
End Class
