Namespace CommonMessage

''' <summary>
''' Error message keys, each holding its own name as a string, typed Object.
''' </summary>
Public Module MCommonMessage
	Public ERR_REQUIRED As Object = "ERR_REQUIRED" '必須項目
	Public ERR_NOT_EXIST As Object = "ERR_NOT_EXIST" '存在しない
	Public ERR_ALREADY_EXIST As Object = "ERR_ALREADY_EXIST" '既に存在する
	Public ERR_DUPLICATED As Object = "ERR_DUPLICATED" '重複している
	Public ERR_EXCLUDE As Object = "ERR_EXCLUDE" '除外されている
	Public ERR_REFERRED As Object = "ERR_REFERRED" '参照されている
	''' <summary>
	''' The last two keys, for invalid combo and date values, follow the same pattern.
	''' </summary>
	Public ERR_COMBO_INVALID_VALUE As Object = "ERR_COMBO_INVALID_VALUE"
	Public ERR_DATE_INVALID_VALUE As Object = "ERR_DATE_INVALID_VALUE"
End Module

End Namespace
