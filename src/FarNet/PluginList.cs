/*
 * Collects Plugin entries found while scanning assemblies, and can be enumerated directly. The
 * enumerator walks the live _plugins list by index, with no snapshot. AddAllFromType turns a
 * qualifying type into a created plugin, and Merge appends another list's entries and keeps
 * duplicates.
 */
using System;
using System.Collections;
using System.Windows.Forms;

namespace Far.Net
{
    public partial class PluginList : MarshalByRefObject , IEnumerable
    {
    	public ArrayList _plugins=new ArrayList();
    	private string PluginClassName="Far.Net.FarNetPlugin";
    	private Exception err=null;
    	private ArrayList errors=new ArrayList();
    	
    	public PluginList(){}
    	
    	public ArrayList Plugins
    	{
    		get
    		{
    			return _plugins;
    		}
    	}
    	
    	#region IEnumerable Implementation

    	public IEnumerator GetEnumerator()
    	{
    		return new PluginListEnumerator(this);
    	}
    	#endregion
    	
    	
    	public void Add(Plugin plugin)
    	{
    		_plugins.Add(plugin);
    	}
    	
    	public void Merge(PluginList pluginList)
    	{
    		foreach(Plugin plug in pluginList.Plugins)
    			_plugins.Add(plug);
    	}
    	
    	/// <summary>
    	/// Keeps only types whose direct base type has the full name Far.Net.FarNetPlugin. The
    	/// match is by name rather than type identity, so a class deriving from another plugin
    	/// class is skipped.
    	/// </summary>
    	public void AddAllFromType(Type type)
    	{
    		//Далее отбор реализованных пользовательских классов
		if(type.BaseType!=null && type.BaseType.FullName==PluginClassName)
		{
			object instance = null;
			// Create instance of plugin
			try
			{
				// Requires a public parameterless constructor; on failure a message is shown and
				// the type is skipped.
				instance=Activator.CreateInstance(type);
			}
			catch( Exception E)
			{
				MessageBox.Show(E.Message,"Loading FarNetPlugins error",MessageBoxButtons.OK ,MessageBoxIcon.Error);
				return;
			}
			// The simple type name is used, so plugin classes with the same name in different
			// namespaces get the same name.
			string pluginName = type.Name;
			// Add plugin to list
				_plugins.Add(new Plugin(pluginName, instance));
			
			
		}    			
    	}
    	
    	public int Count
    	{
    		get
    		{
    			return Plugins.Count;
    		}
    	}
    	
    	public Exception LastError
    	{
    		get
    		{
    			return this.err;
    		}
    	}
    	public ArrayList Errors
    	{
    		get
    		{
    			return errors;
    		}
    	}    
    }
}
