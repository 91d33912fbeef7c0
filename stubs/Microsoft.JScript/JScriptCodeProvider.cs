// Stand-in for Microsoft.JScript's JScriptCodeProvider: JScript .NET is not available here, so
// every compile answers with one error that says so.
using System;
using System.CodeDom;
using System.CodeDom.Compiler;

namespace Microsoft.JScript
{
	/// <summary>
	/// Unlike Microsoft.JScript's JScriptCodeProvider, which derives from CodeDomProvider, this
	/// stub has no base class, so it cannot be passed where a CodeDomProvider is expected.
	/// </summary>
	public class JScriptCodeProvider
	{
		public ICodeCompiler CreateCompiler()
		{
			return new Compiler();
		}

		public CompilerResults CompileAssemblyFromFile(CompilerParameters options, params string[] fileNames)
		{
			return CreateCompiler().CompileAssemblyFromFileBatch(options, fileNames);
		}

		private class Compiler : ICodeCompiler
		{
			private CompilerResults Fail(CompilerParameters options, string fileName)
			{
				CompilerResults results = new CompilerResults(options.TempFiles);
				results.Errors.Add(new CompilerError(fileName, 0, 0, "JS0000", "JScript .NET is not available here"));
				return results;
			}

			public CompilerResults CompileAssemblyFromFile(CompilerParameters options, string fileName) { return Fail(options, fileName); }
			public CompilerResults CompileAssemblyFromFileBatch(CompilerParameters options, string[] fileNames) { return Fail(options, string.Join(" ", fileNames)); }
			public CompilerResults CompileAssemblyFromSource(CompilerParameters options, string source) { return Fail(options, ""); }
			public CompilerResults CompileAssemblyFromSourceBatch(CompilerParameters options, string[] sources) { return Fail(options, ""); }
			public CompilerResults CompileAssemblyFromDom(CompilerParameters options, CodeCompileUnit compilationUnit) { return Fail(options, ""); }
			public CompilerResults CompileAssemblyFromDomBatch(CompilerParameters options, CodeCompileUnit[] compilationUnits) { return Fail(options, ""); }
		}
	}
}
