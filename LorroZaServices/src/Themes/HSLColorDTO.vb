' Defines the data contract for a color with hue, saturation, lightness and alpha.
Imports System.Runtime.Serialization

Namespace Themes
#Region " HSLColorDTO "

	''' <summary>Stores a color in HSLA format.</summary>
	<DataContract(Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class HSLColorDTO

#Region " Properties "

		''' <summary>
		''' The Order values fix the serialized sequence as H, S, L, then A.
		''' </summary>
		<DataMember(Order:=1)> _
		Public Property H As Integer

		<DataMember(Order:=2)> _
		Public Property S As Integer

		<DataMember(Order:=3)> _
		Public Property L As Integer

		''' <summary>
		''' Alpha is a Single, unlike the three Integer components.
		''' </summary>
		<DataMember(Order:=4)> _
		Public Property A As Single

#End Region

	End Class

#End Region

End Namespace
