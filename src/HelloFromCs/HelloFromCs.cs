using System;
using System.Windows.Forms;

namespace Far.Net
{
	// Sample plugin example
	public class HelloFromCs : FarNetPlugin
	{
		public HelloFromCs() {
			// Flag set before registration so the item appears in the plugins menu.
			bForPluginsMenu = true;
			sName = "Hello from C#, ###!";
		}

		// Name of this plugin, according to the name template
		public override string Name
		{
			// Placeholder "###" in sName is replaced with the current Windows user name on each
			// read, so the menu title follows whoever runs the host.
			get { return sName.Replace("###", Environment.UserName); }
		}

		// Open the specified file, or unknown thing
		public override void OnOpenItem(object anItem, int From)
		{
			// From is shown as a raw number identifying where the call came from.
			oFar.Msg(Name, "C#.NET (" + From + ")");

			// get long name versions of the current item
			MessageBox.Show("Name=" + oFar.Panel.Current.Name + "\nAltName=" + oFar.Panel.Current.AlternateName + "\nLongName=" + GetLongName(oFar.Panel.Current), "GetLongName Test", MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		public override void RegisterPrefixes()
		{
		}

		public override void UnRegisterPrefixes()
		{
		}
	}
}
