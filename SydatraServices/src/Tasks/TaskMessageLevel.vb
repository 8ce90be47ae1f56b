' Lists the severity levels a task message can carry.
Namespace Tasks

	Public Enum TaskMessageLevel
		INFO
		WARN
		[ERROR]
	End Enum

End Namespace
