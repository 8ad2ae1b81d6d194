using System;
using System.Collections;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using Microsoft.JScript;
using Microsoft.JScript.Vsa;
using Convert = Microsoft.JScript.Convert;

/// <summary>
/// Scope that, when its Global_Code runs, imports a fixed set of .NET namespaces and the js4far
/// package into the engine it shares with its parent scope, so script code evaluated there can name
/// their types directly.
/// </summary>
[CompilerGlobalScopeAttribute]

public class ImportScope : GlobalScope
{
	public ImportScope(GlobalScope parent) : base(parent, parent.engine) {}

	public object Global_Code()
	{
		// Pushing this scope first makes the imports land in it; the pop at the end restores the
		// engine's scope stack to its earlier state.
		engine.PushScriptObject(this);
		Microsoft.JScript.Import.JScriptImport("System", engine);
		Microsoft.JScript.Import.JScriptImport("Microsoft.Vsa", engine);
		Microsoft.JScript.Import.JScriptImport("Microsoft.JScript", engine);
		Microsoft.JScript.Import.JScriptImport("System.Reflection", engine);
		Microsoft.JScript.Import.JScriptImport("System.Text.RegularExpressions", engine);
		Microsoft.JScript.Import.JScriptImport("System.Windows.Forms", engine);
		Microsoft.JScript.Import.JScriptImport("Microsoft.VisualBasic", engine);
		Microsoft.JScript.Import.JScriptImport("System.IO", engine);
		Microsoft.JScript.Import.JScriptImport("System.ComponentModel", engine);
		Microsoft.JScript.Import.JScriptImport("System.Drawing", engine);
		Microsoft.JScript.Package.JScriptPackage("js4far", engine);
		this.engine.PopScriptObject();
		return null;
	}
}
namespace js4far
{
	[Serializable]
	public class ScriptRunner
		: INeedEngine
	{
		/// <summary>
		/// Host object reached only by late binding; ShowError calls CreateObject on it, so it must
		/// expose that member at run time.
		/// </summary>
		public Object Far;
		private String source;

		/// <summary>
		/// Not serialized; after deserialization GetEngine builds a new engine on first use.
		/// </summary>
		[NonSerialized]
		private VsaEngine m_Engine;

		static ScriptRunner()
		{
		}

		private void __Init()
		{
		}

		public ScriptRunner(Object far, String codeOrFile)
		{
			this.__Init();
			// Set only after the whole file has been read, so a failure at any step leaves it
			// false.
			bool fileRead = false;
			Far = far;
			source = "";
			StreamReader readfile = null;
			try
			{
				try
				{
					readfile = File.OpenText(codeOrFile);
					source = readfile.ReadToEnd();
					fileRead = true;
				}
				catch (Exception e)
				{
					// A failure to open or read is converted to a script exception value and then
					// dropped, so the constructor never throws for a bad path.
					Try.JScriptExceptionValue(e, ((INeedEngine)this).GetEngine());
				}
			}
			finally
			{
				// A null reader converts to false, so Close runs only when the file was actually
				// opened.
				if (Convert.ToBoolean(readfile, true))
				{
						readfile.Close();
				}
			}
			if (!fileRead)
			{
				// Falls back to treating the argument as script text when the file cannot be
				// opened or read; a failed ReadToEnd leaves source empty, so this also replaces it.
				source = codeOrFile;
			}
		}

		[JSFunction(JSFunctionAttributeEnum.HasStackFrame)]
		public virtual void Execute()
		{
			// Pushes a frame with one Exception-typed local slot; the finally always pops it, so
			// the engine's scope stack stays balanced whether evaluation succeeds or throws.
			StackFrame.PushStackFrameForMethod(this, new JSLocalField[] {
				new JSLocalField("__rte:1", typeof(Exception).TypeHandle, 0)}, ((INeedEngine)this).GetEngine());
			Exception e = null;
			try
			{
				try
				{
					((StackFrame)((INeedEngine)this).GetEngine().ScriptObjectStackTop()).localVars[0] = e;
					// Evaluates the stored source against the frame now on top of the engine's
					// scope stack.
					Eval.JScriptEvaluate(source, ((INeedEngine)this).GetEngine());
					e = (Exception)((StackFrame)((INeedEngine)this).GetEngine().ScriptObjectStackTop()).localVars[0];
				}
				catch (Exception err)
				{
					e = err;
					// The error is shown through the host and not rethrown, so Execute returns
					// normally after a failing script.
					ShowError(e);
				}
				((StackFrame)((INeedEngine)this).GetEngine().ScriptObjectStackTop()).localVars[0] = e;
			}
			finally
			{
				((INeedEngine)this).GetEngine().PopScriptObject();
			}
		}

		private void ShowError(Exception error)
		{
			// Each CRLF-separated piece becomes one body line, so an exception text of three lines
			// produces three Add calls.
			String[] errorLines = new Regex("\r\n").Split(error.ToString());
			LateBinding createObject = new LateBinding("CreateObject", null);
			LateBinding Header = new LateBinding("Header", null);
			LateBinding LeftAligned = new LateBinding("LeftAligned", null);
			LateBinding Body = new LateBinding("Body", null);
			LateBinding addLine = new LateBinding("Add", null);
			LateBinding Buttons = new LateBinding("Buttons", null);
			LateBinding addButton = new LateBinding("Add", null);
			LateBinding Show = new LateBinding("Show", null);
			createObject.obj = Convert.ToObject(Far, ((INeedEngine)this).GetEngine());
			// Asks the host to create a "Message" object; its header, alignment, body, buttons and
			// Show are all reached through late-bound names.
			Object message = createObject.Call(new Object[] {
				"Message"}, false, false, ((INeedEngine)this).GetEngine());
			Header.obj = Convert.ToObject(message, ((INeedEngine)this).GetEngine());
			Header.SetValue("Error!");
			LeftAligned.obj = Convert.ToObject(message, ((INeedEngine)this).GetEngine());
			LeftAligned.SetValue(true);
			// The for-in enumerator yields array indices, not elements, hence the errorLines[i] lookup
			// below.
			IEnumerator lines = ForIn.JScriptGetEnumerator(Convert.ToForInObject(errorLines, ((INeedEngine)this).GetEngine()));
			while (lines.MoveNext())
			{
				Object i = lines.Current;
				Body.obj = Convert.ToObject(message, ((INeedEngine)this).GetEngine());
				// The Body value is fetched again on every pass before Add is called on it.
				addLine.obj = Convert.ToObject(Body.GetNonMissingValue(), ((INeedEngine)this).GetEngine());
				addLine.Call(new Object[] {
					errorLines[(int)Convert.Coerce2(i, TypeCode.Int32, false)]}, false, false, ((INeedEngine)this).GetEngine());
			}
			Buttons.obj = Convert.ToObject(message, ((INeedEngine)this).GetEngine());
			addButton.obj = Convert.ToObject(Buttons.GetNonMissingValue(), ((INeedEngine)this).GetEngine());
			addButton.Call(new Object[] {
				"Ob"}, false, false, ((INeedEngine)this).GetEngine());
			Show.obj = Convert.ToObject(message, ((INeedEngine)this).GetEngine());
			// Show is called only after every line and the single button have been added.
			Show.Call(new Object[0], false, false, ((INeedEngine)this).GetEngine());
		}

		VsaEngine INeedEngine.GetEngine()
		{
			// Creates the engine lazily on first request unless SetEngine already supplied one.
			if (m_Engine == null)
			{
				m_Engine = VsaEngine.CreateEngineWithType(typeof(ScriptRunner).TypeHandle);
			}
			return m_Engine;
		}

		void INeedEngine.SetEngine(VsaEngine engine)
		{
			// Replaces any engine already held, including one created lazily.
			m_Engine = engine;
		}
	}
}
