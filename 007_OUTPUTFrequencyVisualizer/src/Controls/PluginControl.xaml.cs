using System.Windows.Controls;
using System;
namespace OUTPUT___FrequencyVisualizer.Controls
{
	/// <summary>
	/// Provides a container for the sample plugin
	/// </summary>
	public partial class PluginControl : UserControl
	{
		#region Private members -----------------------------------------------
		private MAINInterface.TB.Projects.PluginManager.clsGuiInfo _guiInfo;
		#endregion ---------------------------------------------- Private members

		/// <summary>
		/// Creates and initializes a new instance of the PluginControl class
		/// </summary>
		public PluginControl()
		{
			// Required to initialize variables
			InitializeComponent();
			_guiInfo = new MAINInterface.TB.Projects.PluginManager.clsGuiInfo();

			// initialize gui info
			_guiInfo.FrameWorkElementSource = publishedGrid;
			_guiInfo.Parent = LayoutRoot;
			_guiInfo.Title = "Frequency Visualizer Object";
		}

		#region Properties -----------------------------------------------------
		/// <summary>
		/// Gets the nested control
		/// </summary>
		public PeriodePresenter NestedControl
		{
			get { return TargetControl; }
		}
		#endregion -------------------------------------------------- Properties
		/// <summary>
		/// Gets plugin Gui Info
		/// </summary>
		/// <returns></returns>
		public MAINInterface.TB.Projects.PluginManager.clsGuiInfo GetGuiInfo()
		{
			return _guiInfo;
		}
		/// <summary>
		/// Sets plugin Gui Info - non supported
		/// </summary>
		/// <param name="value"></param>
		public void SetGuiInfo(MAINInterface.TB.Projects.PluginManager.clsGuiInfo value)
		{
		}
	}
}
