' Wires cleanup and integration hooks at server startup. Init subscribes shared handlers to the
' PreDelete events of core types, so deleting a document type, entity, entity type, extension,
' column or group also removes the records that depend on it. It also hooks the license-update and
' session-unbind events, then installs the exporter factory that ViewState uses. The class holds
' no state of its own; its whole effect lives in the subscribed events and the factory delegate.
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Events
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Core.Explorer
Imports LorroZa.Core.Files
Imports LorroZa.Core.Reports
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Rules.Jobs

''' <summary>
''' Registers event handlers.
''' </summary>
Friend NotInheritable Class EventManager

    ''' <summary>
    ''' Private, so the class cannot be instantiated; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each call adds every handler again, so a repeated call would make each event invoke the same
    ''' cleanup more than once.
    ''' </summary>
    Friend Shared Sub Init()
        AddHandlers()
        InitFactories()
    End Sub

    Private Shared Sub AddHandlers()
        '   DocumentType subscriptions.
        AddHandler DocumentType.PreDelete, AddressOf SearchGroup.DeleteByDocType

        '   EntityBase event subscriptions.
        AddHandler EntityBase.PreDelete, AddressOf ExtensionDAO.PurgeData
        ' Handlers on one event run in the order they were added, so extension data is purged
        ' before entity events and entity files.
        AddHandler EntityBase.PreDelete, AddressOf EntityEvent.Purge
        AddHandler EntityBase.PreDelete, AddressOf Global.LorroZa.Core.Plugins.EntityFile.Purge

        '   EntityType event subscriptions.
        AddHandler EntityType.PreDelete, AddressOf DocumentTypeLink.DeleteByEntityType
        AddHandler EntityType.PreDelete, AddressOf Process.DeleteByEntityType
        AddHandler EntityType.PreDelete, AddressOf ReportTemplate.DeleteByEntityType
        AddHandler EntityType.PreDelete, AddressOf SearchGroup.DeleteByEntType

        '   Extension event subscriptions.
        AddHandler Extension.PreDelete, AddressOf ListDataForm.DeleteByExtension
        AddHandler Extension.PreDelete, AddressOf SearchGroupItem.DeleteByExtension

        '   ExtensionColumn event subscriptions.
        AddHandler ExtensionColumn.PreDelete, AddressOf SearchGroupItem.DeleteByColumn

        '   Group event subscriptions.
        AddHandler Group.PreDelete, AddressOf ACE.DeleteByIdentity

        '   Product event subscriptions.
        AddHandler Sydatra.Core.Licensing.Product.LicenseUpdated, AddressOf JobManager.LicenseUpdated

        '   SessionManager event subscriptions.
        AddHandler Sydatra.Data.SessionManager.UnBind, AddressOf ExtensionSession.Unbind
    End Sub

    Private Shared Sub InitFactories()
        '   ViewState factories.
        ViewState.ExporterFactory = AddressOf ViewExporter.CreateExporter
    End Sub

End Class
