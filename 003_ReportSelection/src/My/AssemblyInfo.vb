' The wizards and dialogs are Friend; their tests reach them.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ReportSelection.Tests")>
