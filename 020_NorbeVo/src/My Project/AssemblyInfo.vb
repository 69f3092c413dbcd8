Imports System.Runtime.CompilerServices

' The share picker (NorbeVo.frmEnterpriseWithShare) is Friend; its tests reach it.
<Assembly: InternalsVisibleTo("NorbeVo.Tests")>
