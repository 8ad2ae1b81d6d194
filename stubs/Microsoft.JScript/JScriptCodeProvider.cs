/*
 * Stand-in for JScript .NET's CodeDOM provider. No JScript .NET compiler can be had here, so its
 * compiler compiles nothing: every call returns CompilerResults holding one error that says so
 * and names the file.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;

namespace Microsoft.JScript
{
	public class JScriptCodeProvider : CodeDomProvider
	{
		public override ICodeCompiler CreateCompiler()
		{
			return new NoCompiler();
		}

		/// <summary>
		/// Throws here, unlike the JScript .NET provider, whose CreateGenerator returns a generator
		/// that writes JScript source.
		/// </summary>
		public override ICodeGenerator CreateGenerator()
		{
			throw new NotSupportedException("No JScript .NET code generator can be had here");
		}

		private class NoCompiler : ICodeCompiler
		{
			private static CompilerResults Refuse(CompilerParameters options, params string[] files)
			{
				CompilerResults results = new CompilerResults(options.TempFiles);
				foreach (string file in files)
					results.Errors.Add(new CompilerError(file, 0, 0, "JS0000", "No JScript .NET compiler can be had here: " + file + " is not compiled"));
				return results;
			}

			public CompilerResults CompileAssemblyFromFile(CompilerParameters options, string fileName) { return Refuse(options, fileName); }
			public CompilerResults CompileAssemblyFromFileBatch(CompilerParameters options, string[] fileNames) { return Refuse(options, fileNames); }
			public CompilerResults CompileAssemblyFromSource(CompilerParameters options, string source) { return Refuse(options, "(source)"); }
			public CompilerResults CompileAssemblyFromSourceBatch(CompilerParameters options, string[] sources) { return Refuse(options, "(sources)"); }
			public CompilerResults CompileAssemblyFromDom(CompilerParameters options, CodeCompileUnit compilationUnit) { return Refuse(options, "(CodeDOM)"); }
			public CompilerResults CompileAssemblyFromDomBatch(CompilerParameters options, CodeCompileUnit[] compilationUnits) { return Refuse(options, "(CodeDOM)"); }
		}
	}
}
