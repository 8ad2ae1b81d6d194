/*
 * Abstract base for plugins that can be used across application domains. The host assigns its
 * object to Far, which wraps it in an IFar, adds a plugins-menu entry wired to OnOpenItem when
 * bForPluginsMenu is set, and then calls RegisterPrefixes. Assigning null or DBNull removes that
 * entry again. Subclasses describe themselves through the protected fields, which the read-only
 * properties expose.
 */
using System;
using System.Runtime.Remoting.Lifetime;
using System.Windows.Forms;
using SHPCE.Net;


namespace Far.Net
{
	public abstract partial class FarNetPlugin : MarshalByRefObject
	{
		#region Fields

		public bool ForFar=true;
		protected IFar oFar=null;
		protected string sPrefix=String.Empty;
		protected string sDescription="Base-plugin";
		protected bool bForPanel=false;
		protected bool bForEditor=false;
		protected IPluginMenuItem Menu_Item=null;
		/// <summary>
		/// The Far setter reads this, so a subclass must set it, and sName, in its constructor
		/// before the host assigns Far.
		/// </summary>
		protected bool bForPluginsMenu=false;
		protected string sName="Empty .net-Plugin";
		protected string obj_Name=String.Empty;

		#endregion

		#region propeties
		public bool ShowInEditor {get{return bForEditor;}}
		public bool ShowInPanels {get{return bForPanel;}}
		public bool ShowInPlaginsMenu {get{return bForPluginsMenu;}}
		public virtual string Name {get{return this.sName;}}
		/// <summary>
		/// With obj_Name empty and sPrefix "edit" this gives "edit"; with both empty it gives
		/// sName.
		/// </summary>
		public virtual string ObjName {get {return (obj_Name!="" ? obj_Name:(sPrefix!=""?sPrefix:sName));}}
		public string  Description {get {return sDescription;}}
		public virtual string Prefix {get {return sPrefix;}}
		public virtual string UsedPrefixes {get {return sPrefix;}}
		#endregion

		#region methods
		public virtual void RegisterPrefixes() {}
		public virtual void UnRegisterPrefixes() {}
		#endregion

		#region constructors and destructor
		public FarNetPlugin()
		{
		}
		~FarNetPlugin()
		{
		}
		#endregion

		#region override MarshalByRefObject

		public override object InitializeLifetimeService()
		{
			ILease lease =(ILease)base.InitializeLifetimeService();
			// Lease settings can only be changed in the initial state. A new lease lasts 186 days,
			// each call extends it to 93 days, and a sponsor that renews by one hour is added.
			if (lease.CurrentState == LeaseState.Initial)
			{
				lease.InitialLeaseTime=TimeSpan.FromDays(186);
				lease.SponsorshipTimeout=TimeSpan.FromMinutes(31);
				lease.Register(new ClientSponsor(TimeSpan.FromHours(1)));
				lease.RenewOnCallTime=TimeSpan.FromDays(93);
				
			}
			return lease;
		}
		#endregion
		#region default event handlers
		public virtual void OnOpenItem(Object anItem,int From){}
		#endregion
	}
}
