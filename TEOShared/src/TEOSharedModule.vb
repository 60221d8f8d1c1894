Public Module TEOSharedModule

	''' <summary>
	''' CTimedRuleCondition.EmailToOrCCType values: 0 for To or CC, 1 for To only, 2 for CC only.
	''' </summary>
	Public Enum EmailToCCConditionType As Integer
		All = 0
		ToOnly = 1
		CCOnly = 2
	End Enum

End Module
