Imports LorroZa.Client.Shared

Namespace FeatureSets
	''' <summary>
	''' A Feature Set module that prevent a feature set from being started
	''' unless the user is a member of the administrators group.
	''' </summary>
	Public Class AdministratorsOnly
		Inherits Web.UI.FeatureSets.Modules.FeatureSetModule

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		'''   Raises the Feature Set "Started" event after the feature set has been started.
		''' </summary>
		''' <param name="args">Arguments that can be used to alter the engine's behavior.</param>
		''' <remarks>
		'''   <paramref name="args" /> can be used to prevent the feature set from being
		'''   created, or to cause the feature set to be cancelled.
		'''   <para>
		'''     The feature set should not be assumed to be created successfully until the <see cref="Load" /> method.
		'''   </para>
		''' </remarks>
		Public Overrides Sub OnStart(ByVal args As Web.UI.FeatureSets.Modules.FeatureSetEngineEventArgs)
			' The base handler runs before the role check, so it runs even when the check then
			' throws.
			MyBase.OnStart(args)

			' Rejects a missing user, a disabled user, and a user holding neither "Administrators"
			' nor "System Administrators". Either role alone is enough.
			If ClientEnvironment.User Is Nothing OrElse ClientEnvironment.User.IsDisabled OrElse _
			    (Not ClientEnvironment.User.Roles.Contains("Administrators") AndAlso Not ClientEnvironment.User.Roles.Contains("System Administrators")) Then
				' Throwing here stops the feature set from starting for this user.
				RuleViolationManager.Throw("Only administrators may perform this operation.")
			End If
		End Sub
	End Class
End Namespace
