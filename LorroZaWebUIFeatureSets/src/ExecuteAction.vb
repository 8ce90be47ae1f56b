Imports LorroZa.Web.SydatraToolkit.Framework.Config
Imports LorroZa.Web.SydatraToolkit.Framework.Server
Imports Newtonsoft.Json
