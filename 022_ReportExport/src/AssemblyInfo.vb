' The tests run the runner's steps behind its licence check.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ReportExport.Tests")>
