Imports System.Runtime.CompilerServices

' The share picker (a.ISIwn) is Friend; its tests reach it.
<Assembly: InternalsVisibleTo("NorbeVo.Tests")>
