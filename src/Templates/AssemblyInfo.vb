Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices

' General information about the assembly of project %ProjectName%, taken from the VB6 project.
' VB6 help file: %HelpFile%

<Assembly: AssemblyTitle(%Title%)>
<Assembly: AssemblyDescription(%Description%)>
<Assembly: AssemblyCompany(%Company%)>
<Assembly: AssemblyProduct(%Product%)>
<Assembly: AssemblyCopyright(%Copyright%)>
<Assembly: AssemblyTrademark(%Trademark%)>

<Assembly: ComVisible(%ComVisible%)>

' The GUID of the type library if this project is exposed to COM
<Assembly: Guid(%Guid%)>

<Assembly: AssemblyVersion(%Version%)>
<Assembly: AssemblyFileVersion(%Version%)>
