''' <summary>
''' Module members are shared, so callers can use these constants unqualified.
''' </summary>
Public Module Constants

	''' <summary>
	''' Replace column 7 with that value if true
	''' </summary>
	Public Const COLUMN7_REPLACEMENT_TRUE As String = "ja"

	''' <summary>
	''' Replace column 7 with that value if false
	''' </summary>
	Public Const COLUMN7_REPLACEMENT_FALSE As String = ""
End Module
