/*
 * Named holder for one created plugin object; as a MarshalByRefObject it reaches other domains as
 * a proxy.
 */
using System;

namespace Far.Net
{
    public class Plugin : MarshalByRefObject
    {
    	private string name;
    	private object instance = null;
    	public Plugin(string name, object instance)
    	{
    		this.name=name;
    		this.instance=instance;
    	}
    	public override string ToString()
    	{
    		return name;
    	}
    	public string Name
    	{
    		get{return name;}
    	}
    	public object Instance
    	{
    		get{return instance;}
    	}
    }
}
