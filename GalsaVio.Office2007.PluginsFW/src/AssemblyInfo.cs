using System.Reflection;
using System.Runtime.CompilerServices;

// Information about this assembly is defined by the following
// attributes. 
//
// change them to the information which is associated with the assembly
// you compile.

[assembly: AssemblyTrademark("")]
[assembly: AssemblyCulture("")]

// The assembly version has following format :
//
// Major.Minor.Build.Revision
//
// You can specify all values by your own or you can build default build and revision
// numbers with the '*' character (the default):

[assembly: AssemblyVersion("2.5.1.0")]

// The following attributes specify the key for the sign of your assembly. See the
// .NET Framework documentation for more information about signing.
// This is not required, if you don't want signing let these attributes like they're.

#if DEBUG
[assembly: AssemblyDelaySign(true)]
[assembly: AssemblyConfiguration("DEBUG")]
[assembly: AssemblyKeyFile(@"C_Prj/ASStrongName.snk")]
#else
[assembly: AssemblyDelaySign(false)]
[assembly: AssemblyConfiguration("RELEASE")]
[assembly: AssemblyKeyFile(@"ASStrongName.snk")]
#endif

[assembly: AssemblyDescription(".NetPlugins 4 Office12")]
[assembly: AssemblyFileVersion("2.6.6.4")]
[assembly: AssemblyCompany("")]
[assembly: AssemblyProduct("Office2007.PluginsFW")]
[assembly: AssemblyInformationalVersion("2.6.6 - Build 4 | .Net Release")]
[assembly: AssemblyCopyright("Copyright © 2007 Contoso")]

[assembly: AssemblyTitle("Office2007.PluginsFW")]
