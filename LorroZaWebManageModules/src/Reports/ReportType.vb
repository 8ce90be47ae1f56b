' Distinguishes the two report kinds, Template and RuleScript, which take the enum values 0 and 1.
Namespace Reports
	Public Enum ReportType
		Template
		RuleScript
	End Enum
End Namespace
