' Defines the two options for what a double click opens: the entity or its properties.
Namespace ExplorerModel
	Public Enum DoubleClickMode
		OpenEntity
		OpenProperties
	End Enum

End Namespace
