namespace Far.Net
{
	using System;
	using System.Text;
	using Far = SHPCE.Net;
	using System.IO;
	using System.Runtime.InteropServices;
	using System.Windows.Forms;
	using System.Runtime.Remoting;
	using System.Runtime.Remoting.Lifetime;

	/// <summary>
	/// Базовый плагин
	/// </summary>
	public abstract partial class FarNetPlugin : MarshalByRefObject
	{
		#region внутренний API

		/// <summary>
		/// GetLongPathName returns the length copied without the terminator, or the buffer size it
		/// needs (terminator included) when the buffer is too small, or 0 on failure.
		/// </summary>
		[DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
		private static extern int GetLongPathName(string ShortPath, StringBuilder LongPathBuffer, int BufferLen);

		/// <summary>
		/// Каталог, из которого был загружен плагин
		/// </summary>
		protected string myDir = String.Empty;

		#endregion
		#region внешний API

		#region Регистрация плагина
		/// <summary>
		/// Востановление плагина
		/// </summary>
		public virtual void RestoreSetup() { }
		#endregion

		#region Поведение

		/// <summary>
		/// Возвращает длинное имя
		/// </summary>
		/// <param name="PanelItem"></param>
		/// <returns></returns>
		protected string GetLongName(Far.IFile PanelItem)
		{
			// Prefer the 8.3 alternate name and use Name only when there is none.
			string ShortName = PanelItem.AlternateName;
			if (ShortName == string.Empty) ShortName = PanelItem.Name;
			// A relative name resolves against the process current directory. When neither a
			// folder nor a file exists there, the result is an empty string and the API is not
			// called.
			if (!new DirectoryInfo(ShortName).Exists && !new FileInfo(ShortName).Exists) return string.Empty;
			int BufferSize = 1024;
			StringBuilder LongPathBuffer = new StringBuilder(BufferSize);
			int x = GetLongPathName(ShortName, LongPathBuffer, BufferSize);
			// A zero return means the API call failed, not that the name was empty.
			if (x == 0) throw new Exception("Error while calling GetLongPathName for [" + ShortName + "]");
			// Grow the buffer and retry. For example, a 1500-character path first returns 1501, so
			// capacity becomes 1501 and the second call fills it.
			if (x > BufferSize)
			{
				BufferSize = x;
				LongPathBuffer.Capacity = BufferSize;
				x = GetLongPathName(ShortName, LongPathBuffer, BufferSize);
			}
			return LongPathBuffer.ToString();
		}

		//Устанавливает соединение с FAR-ом
		public object Far
		{
			get { return this.oFar.Far; }
			set
			{
				// A null or DBNull value disconnects the plugin. The menu entry is unregistered
				// (any error doing so is ignored), and then the prefixes are.
				if (value == null || value == System.DBNull.Value)
				{
					if (this.oFar == null) return;
					if (this.Menu_Item != null)
					{
						try { oFar.UnregisterPluginsMenuItem(this.Menu_Item); }
						catch { }
					}
					this.Menu_Item = null;
					this.UnRegisterPrefixes();
					this.oFar.Far = null;
					return;
				}
				else
				{
					try
					{
						// Each connect builds a new wrapper. If that fails, oFar stays null and
						// neither RestoreSetup nor any registration runs.
						this.oFar = new Far.IFar();
						this.oFar.Far = value;
					}
					catch (Exception e)
					{
						MessageBox.Show(e.Message, "Error in NET-Plug", MessageBoxButtons.OK, MessageBoxIcon.Error);
						this.oFar = null;
						return;
					}
					// RestoreSetup runs first, so it can set bForPluginsMenu and the name the menu
					// entry takes.
					this.RestoreSetup();
					if (bForPluginsMenu)
					{
						try
						{
							Menu_Item = oFar.CreatePluginsMenuItem();
							Menu_Item.Name = this.Name;
							// The host's open event is routed to the overridable OnOpenItem.
							Menu_Item.OnOpen = new Far.HandlerWithTwoArg(new Far.PluginsMenuItemOnOpenDelegate(OnOpenItem));
							oFar.RegisterPluginsMenuItem(this.Menu_Item);
						}
						catch (Exception e) { MessageBox.Show(e.Message, "Init line in plugins menu", MessageBoxButtons.OK, MessageBoxIcon.Error); }
					}
					// This runs even when building the menu entry failed, because that failure is
					// caught above.
					RegisterPrefixes();
				}
			}
		}

		/// <summary>
		/// Каталог, из которого был загружен плагин
		/// </summary>
		public string LoadedFromDirectory
		{
			get { return myDir; }
			set { myDir = value; }
		}
		#endregion
		#endregion
	}
}
