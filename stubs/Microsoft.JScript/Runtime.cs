/*
 * Stand-in for the JScript .NET runtime (assembly Microsoft.JScript), which Mono lacks and no
 * registry serves. It holds only the members that js4far calls: a script runs in Jint, with the
 * public fields of the `this` object of the engine's top stack frame in scope by their names, and
 * late-bound calls go through reflection.
 */
using System;
using System.Collections;
using System.Reflection;
using Microsoft.JScript.Vsa;

namespace Microsoft.JScript
{
	public class ScriptObject
	{
		public VsaEngine engine;
	}

	public class GlobalScope : ScriptObject
	{
		public GlobalScope(GlobalScope parent, VsaEngine engine)
		{
			this.engine = engine;
		}
	}

	/// <summary>
	/// A method's frame: its `this` object and a slot for each local field.
	/// </summary>
	public class StackFrame : ScriptObject
	{
		public object thisObject;
		public object[] localVars;

		public static void PushStackFrameForMethod(object thisObj, JSLocalField[] fields, VsaEngine engine)
		{
			StackFrame frame = new StackFrame();
			frame.engine = engine;
			frame.thisObject = thisObj;
			frame.localVars = new object[fields.Length];
			engine.PushScriptObject(frame);
		}
	}

	public class JSLocalField
	{
		public JSLocalField(string name, RuntimeTypeHandle handle, int slotNumber) { }
	}

	public interface INeedEngine
	{
		VsaEngine GetEngine();
		void SetEngine(VsaEngine engine);
	}

	public enum JSFunctionAttributeEnum { HasStackFrame }

	[AttributeUsage(AttributeTargets.Method)]
	public class JSFunctionAttribute : Attribute
	{
		public JSFunctionAttribute(JSFunctionAttributeEnum attributes) { }
	}

	public sealed class Eval
	{
		/// <summary>
		/// Runs the source in Jint; a parse or run-time error is thrown to the caller.
		/// </summary>
		public static object JScriptEvaluate(object source, VsaEngine engine)
		{
			Jint.Engine jint = new Jint.Engine();
			StackFrame frame = engine.ScriptObjectStackTop() as StackFrame;
			if (frame != null && frame.thisObject != null)
				foreach (FieldInfo field in frame.thisObject.GetType().GetFields(BindingFlags.Public | BindingFlags.Instance))
					jint.SetValue(field.Name, field.GetValue(frame.thisObject));
			return jint.Evaluate(System.Convert.ToString(source)).ToObject();
		}
	}

	/// <summary>
	/// Calls, sets or gets the member of obj that has this name.
	/// </summary>
	public sealed class LateBinding
	{
		private string name;
		public object obj;

		public LateBinding(string name, object obj)
		{
			this.name = name;
			this.obj = obj;
		}

		public object Call(object[] arguments, bool construct, bool brackets, VsaEngine engine)
		{
			return obj.GetType().InvokeMember(name, BindingFlags.InvokeMethod | BindingFlags.Public | BindingFlags.Instance, null, obj, arguments);
		}

		public void SetValue(object value)
		{
			PropertyInfo property = obj.GetType().GetProperty(name);
			if (property != null) property.SetValue(obj, value, null);
			else obj.GetType().GetField(name).SetValue(obj, value);
		}

		public object GetNonMissingValue()
		{
			PropertyInfo property = obj.GetType().GetProperty(name);
			return property != null ? property.GetValue(obj, null) : obj.GetType().GetField(name).GetValue(obj);
		}
	}

	public sealed class ForIn
	{
		/// <summary>
		/// As JScript's for-in, an array yields its indices.
		/// </summary>
		public static IEnumerator JScriptGetEnumerator(object obj)
		{
			ArrayList keys = new ArrayList();
			Array array = obj as Array;
			if (array != null)
				for (int i = 0; i < array.Length; i++) keys.Add(i);
			return keys.GetEnumerator();
		}
	}

	public sealed class Convert
	{
		/// <summary>
		/// JScript's truth: null, false, 0, NaN and "" are false, anything else is true.
		/// </summary>
		public static bool ToBoolean(object value, bool explicitConversion)
		{
			if (value == null || value is DBNull) return false;
			if (value is bool) return (bool)value;
			if (value is string) return ((string)value).Length != 0;
			IConvertible number = value as IConvertible;
			if (number != null && number.GetTypeCode() >= TypeCode.SByte && number.GetTypeCode() <= TypeCode.Decimal)
			{
				double d = number.ToDouble(null);
				return d != 0 && !double.IsNaN(d);
			}
			return true;
		}

		public static object ToObject(object value, VsaEngine engine)
		{
			return value;
		}

		public static object ToForInObject(object value, VsaEngine engine)
		{
			return value;
		}

		public static object Coerce2(object value, TypeCode target, bool truncationPermitted)
		{
			return System.Convert.ChangeType(value, target);
		}
	}

	public sealed class Try
	{
		public static object JScriptExceptionValue(object e, VsaEngine engine)
		{
			return e;
		}
	}

	/// <summary>
	/// Import and Package are reached only from a global scope's code, which nothing runs here.
	/// </summary>
	public sealed class Import
	{
		public static void JScriptImport(string name, VsaEngine engine)
		{
			throw new NotSupportedException("This stand-in of Microsoft.JScript does not import " + name);
		}
	}

	public sealed class Package
	{
		public static void JScriptPackage(string name, VsaEngine engine)
		{
			throw new NotSupportedException("This stand-in of Microsoft.JScript does not declare package " + name);
		}
	}
}

namespace Microsoft.JScript.Vsa
{
	/// <summary>
	/// Keeps the stack of script objects (stack frames) of the scripts it runs.
	/// </summary>
	public class VsaEngine
	{
		private Stack scriptObjects = new Stack();

		public static VsaEngine CreateEngineWithType(RuntimeTypeHandle callingTypeHandle)
		{
			return new VsaEngine();
		}

		public void PushScriptObject(ScriptObject obj)
		{
			scriptObjects.Push(obj);
		}

		public ScriptObject PopScriptObject()
		{
			return (ScriptObject)scriptObjects.Pop();
		}

		public ScriptObject ScriptObjectStackTop()
		{
			return (ScriptObject)scriptObjects.Peek();
		}
	}
}
