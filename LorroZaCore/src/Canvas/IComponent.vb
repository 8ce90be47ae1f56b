Namespace Canvas
	
	''' <summary>
	''' Defines the data collection interface for a canvas component. A canvas
	''' component implementing this interface exposes its attributes and
	''' DynamicPropertyList.
	''' </summary>
	Public Interface IComponent

		''' <summary>
		''' The component's attributes. This property can be read and replaced.
		''' </summary>
		Property Attributes As Attributes

		''' <summary>
		''' The component's dynamic property list. This property can be read and replaced.
		''' </summary>
		Property Dynamics As DynamicPropertyList

	End Interface

End Namespace
