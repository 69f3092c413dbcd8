<Assembly: System.Reflection.AssemblyTitle("ARKRpt70")>
