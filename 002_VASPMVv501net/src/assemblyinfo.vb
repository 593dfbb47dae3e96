Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

<Assembly: AssemblyTitle("VASPMVv501net")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyProduct("ASPMONTHVIEW")> 
<Assembly: CLSCompliant(True)> 

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("D80A837B-C226-4FF1-8FDC-FA9B306D63FA")> 

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' You can specify all the values or you can default the Revision and Build Numbers 
' by using the '*' as shown below:

<Assembly: AssemblyVersion("5.1.2725.28869")> 
<Assembly: AssemblyFileVersion("5.1.2725.28869")> 
