Imports System.Security.Principal
Imports Pelvera.Hyper_V.SELLETOAnalyser
Imports Pelvera.Hyper_V.BusinessComponents
Imports Pelvera.Hyper_V.Common
Imports Pelvera.Hyper_V.DomainSelection
Imports Pelvera.Hyper_V.InventoryCollector
Imports Pelvera.Hyper_V.Reporting

Partial Public Class pgDomainSelection
  Inherits System.Windows.Controls.Page

End Class
