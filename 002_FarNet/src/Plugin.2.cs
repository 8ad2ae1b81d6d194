namespace Far.Net
{
	using System;
	using Far = SHPCE.Net;
	#region Plugin
	/// <summary>
	/// Description of a plugin
	/// </summary>
	public class Plugin : MarshalByRefObject
	{
		private string name;
		private object instance = null;

		public Plugin(string name, object instance)
		{
			this.name = name;
			this.instance = instance;
		}

		public override string ToString()
		{
			return this.name;
		}

		public string Name
		{
			get { return this.name; }
		}

		public object Instance
		{
			get{ return this.instance; }
		}
	}
	#endregion
}
