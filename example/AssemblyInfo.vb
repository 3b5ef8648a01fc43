' The example DTM's assembly attributes; the business layer reads company and title for the user data folder and the trace lines.
<Assembly: System.Reflection.AssemblyCompany("Example Devices")>
<Assembly: System.Reflection.AssemblyTitle("Example Device DTM")>
<Assembly: System.Reflection.AssemblyVersion("1.0.0.0")>
