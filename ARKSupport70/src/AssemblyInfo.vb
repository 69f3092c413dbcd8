<Assembly: System.Reflection.AssemblyTitle("ARKSupport70")>
