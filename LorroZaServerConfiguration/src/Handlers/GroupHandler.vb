Imports Sydatra.Data
Imports LorroZa.Core

Namespace Handlers
   ''' <summary>
   ''' Represents a service that imports Security Groups from the legacy database.
   ''' </summary>
   Friend NotInheritable Class GroupHandler
      Inherits ImportHandler

      Friend Sub New(task As ImportTask)
         MyBase.New(task)
      End Sub

      ''' <summary>
      ''' Provides any pre-import validation and initialization.
      ''' </summary>
      ''' <param name="root">The XElement of the import file that contains the configuration data.</param>
      Friend Overrides Sub PreImport(root As XElement)

         ' Only Identity rows with IdentityType 1 are checked.
         Dim cmd As String = "SELECT * FROM [dbo].[Identity] WHERE [IdentityType] = 1"
         PreImportCheck(cmd, "Found Groups.")
      End Sub
      ''' <summary>
      ''' Performs the importation of the configuration data.
      ''' </summary>
      ''' <param name="root">The XElement of the import file that contains the configuration data.</param>
      Friend Overrides Sub Import(root As XElement)

         Dim elements = root.<groups>.<grp>
         If Not elements.Any() Then Return

         AddInfo("Importing Groups ...")

         ' All groups are created in a single session.
         Using New DataSession()
            For Each element In elements
               AddGroup(element)
            Next
         End Using
      End Sub

      ''' <summary>
      ''' Adds the specified <see cref="LorroZa.Core.Security.Group"/> import data.
      ''' </summary>
      ''' <param name="e">The <see cref="XElement"/> that contains the import data.</param>
      Private Sub AddGroup(e As XElement)

         ' The name is read from an attribute, while the description comes from a child element.
         Dim name = e.@name
         Dim desc = GetString(e.<desc>)

         SetAction("Creating Group: {0} ...", name)

         Dim item As New Core.Security.Group(name, desc)
         ' No legacy id is registered for groups, unlike jobs, so later lookups cannot map an old
         ' group id to this record.
         item.Persist()
      End Sub
   End Class
End Namespace
