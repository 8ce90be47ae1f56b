Imports System.IO
Imports System.Xml.Linq
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Settings

Namespace Queries
	''' <summary>
	''' Maps column and filter ids to CSS classes and loads functions, operators and auto-values
	''' from Query.cfg.xml.
	''' </summary>
	Public NotInheritable Class QueryConfiguration
		Private Const CONFIG_FILE As String = "Query.cfg.xml"
        Private Const DEFAULT_CLASS_ID As String = "default" 'class for columns / operators with no id specified
        Private Const DATE_CLASS_ID As String = "date" 'class for date columns / operators
        Private Const LIST_CLASS_ID As String = "list" 'class for list operators
        Private Const NUMERIC_CLASS_ID As String = "numeric" 'class for numeric columns
        Private Shared ReadOnly Columns As New Dictionary(Of String, String) 'key = id (or type name for fallback); value = class
        Private Shared ReadOnly Filters As New Dictionary(Of String, String) 'key = id (or type name for fallback); value = class
		Private Shared _init As Boolean = False
        Private Shared ReadOnly _initLock As New Object
		Private Shared ReadOnly NumericTypes As System.Type() = New System.Type() {GetType(Decimal), GetType(Int32), GetType(Int64)}

		Private Sub New()
		End Sub

		''' <summary>
		''' Loads at most once per process. If InitConfig throws, _init stays False, so the next
		''' call tries again.
		''' </summary>
		Public Shared Sub Init()
			SyncLock _initLock
				If Not _init Then
					InitConfig()
					_init = True
				End If
			End SyncLock
		End Sub

		''' <summary>
		''' Gets the css class to apply to column elements
		''' </summary>
		Friend Shared Function GetColumnClass(ByVal id As String, ByVal type As Type) As String
			' An explicit id wins over the type. An unknown id throws KeyNotFoundException. When
			' id is blank, type must not be Nothing.
			If Not String.IsNullOrWhiteSpace(id) Then
				Return Columns(id)
			ElseIf type.Equals(GetType(DateTime)) Then
				Return Columns(DATE_CLASS_ID)
            ElseIf NumericTypes.Contains(type) Then
                Return Columns(NUMERIC_CLASS_ID)
            Else
                Return Columns(DEFAULT_CLASS_ID)
            End If
		End Function

		''' <summary>
		''' Gets the css class to apply to filter elements
		''' </summary>
		Friend Shared Function GetFilterClass(ByVal id As String, ByVal type As Type, ByVal ops As OperatorFlags) As String
			If Not String.IsNullOrWhiteSpace(id) Then
				Return Filters(id)
			ElseIf ops And OperatorFlags.ListOps Then
                Return Filters(LIST_CLASS_ID)
            ElseIf type.Equals(GetType(DateTime)) Then
                Return Filters(DATE_CLASS_ID)
            Else
                Return Filters(DEFAULT_CLASS_ID)
            End If
        End Function

		Private Shared Sub InitConfig()

			Dim x As XElement = LoadConfig.Root

			'Columns
			For Each e As XElement In x.Elements(XName.Get("columns")).Elements(XName.Get("class"))
				' A repeated id overwrites the earlier entry, so the last class element wins.
				Columns(e.@id) = e.@name
			Next

			'Filters
			For Each e As XElement In x.Elements(XName.Get("filters")).Elements(XName.Get("class"))
				Filters(e.@id) = e.@name
			Next

			'Functions
			QueryFunction.InitFunctions(x.Elements(XName.Get("functions")).First)

			'Operators
			OperatorInfo.InitOperators(x.Elements(XName.Get("operators")).First)

			'Auto-Values
			AutoValueInfo.InitAutoValues(x.Elements(XName.Get("autoValues")).First)

		End Sub

		Private Shared Function LoadConfig() As XDocument

			'check for external config
			If IsExternalEnabled() Then

				Dim cfgPath As String = Path.Combine(Application.ConfigPath, CONFIG_FILE)

				' GetFullPath resolves a relative path against the process's current directory.
				If Not Path.IsPathRooted(cfgPath) Then
					'make absolute
					cfgPath = Path.GetFullPath(cfgPath)
				End If

				' If the external file is missing, loading falls back to the embedded
				' configuration without raising an error.
				If File.Exists(cfgPath) Then
					Return XDocument.Load(cfgPath)
				End If

			End If 'external enabled

			'load embedded config
			Return Application.LoadDocument(CONFIG_FILE)

		End Function

        Private Shared Function IsExternalEnabled() As Boolean

            Const SETTING_KEY As String = "Query.Configuration.External"
            ' Defaults to False, so the embedded configuration is used unless the setting is
            ' present and true.
            Return AppSettings.GetBoolean(SETTING_KEY, False)

        End Function

    End Class

End Namespace
