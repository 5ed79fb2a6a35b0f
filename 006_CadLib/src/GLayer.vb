''' <summary>
''' Holds one layer's visibility, editing, scale-range, drawing-style and label settings as public
''' fields that callers read and set directly, and the constructor gives each new layer usable
''' defaults.
''' </summary>
Public Class GLayer
	Public G3E_FNO As Integer

	Public Name As String

	Public Visiable As Boolean

	Public Selected As Boolean

	Public Writeable As Boolean

	Public Captured As Boolean

	Public MaxScale As Integer

	Public MinScale As Integer

	Public DataNeeded As Boolean

	Public UseLayerStyle As Boolean

	Public GraphyPenWidth As Integer

	Public GraphyPenColor As Integer

	Public BrushPattern As Integer

	Public BrushForeColor As Integer

	Public BrushBackColor As Integer

	Public GraphyFont As String

	Public GraphySize As Integer

	Public GraphySymbol As Integer

	Public GraphyFontColor As Integer

	Public NeedLabel As Boolean

	Public LabelFont As String

	Public LabelSize As Integer

	Public LabelColor As Integer

	Public LabelField As Integer

	Public LabelPos As Integer

	Public LabelTrans As Integer

	Public LabelOverlap As Boolean

	Public LabelMinView As Integer

	''' <summary>
	''' Fields not assigned here (BrushForeColor, BrushBackColor, LabelPos and LabelTrans) keep the
	''' Integer default of 0.
	''' </summary>
	Public Sub New()
		Selected = True
		Visiable = True
		Writeable = True
		Captured = True
		' Using the Integer extremes means every integer scale falls within MinScale to MaxScale
		' until a caller narrows the range.
		MaxScale = Integer.MaxValue
		MinScale = Integer.MinValue
		DataNeeded = True
		UseLayerStyle = True
		GraphyPenColor = 8421504
		GraphyPenWidth = 1
		BrushPattern = 0
		' Font names start as empty strings rather than Nothing.
		GraphyFont = ""
		GraphySize = 12
		GraphySymbol = 74
		GraphyFontColor = 8421504
		NeedLabel = False
		LabelOverlap = False
		LabelColor = 16711680
		LabelField = 0
		LabelFont = ""
		LabelSize = 9
		LabelMinView = 1000
	End Sub
End Class
